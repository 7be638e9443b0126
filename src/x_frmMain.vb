' Shows a modal status form that handles the .dwg and .dxf extensions in turn. For each one it
' reads the current user's chosen ProgID and writes it as the default value of a
' clsAutoCADFileTypeHandlerDWG context-menu handler key under that ProgID in HKEY_CLASSES_ROOT.
' ShowMe sets AutoClose and opens the form, then the Shown handler runs the DWG check followed by
' the DXF check, each logging every step to RichTextBox1. Any missing value or key clears
' AutoClose. As a result, the form closes itself only when automated and both checks reach the
' write; otherwise it waits for cmdExit.
Option Explicit

Imports Microsoft.Win32

Public Class x_frmMain

    ''' <summary>
    ''' This starts as the value passed to ShowMe, and the checks can only clear it, never set it
    ''' back to True.
    ''' </summary>
    Public Property AutoClose As Boolean

    Private Sub VerifyDWGFileShellExtensionProgID()
        'IMPORTANT: MUST BE RUN AS ADMINISTRATOR
        Dim sProgID As String
        ' GetValue returns Nothing when the UserChoice key is absent, and returns the "" default
        ' when the key exists but has no ProgID value, so the two cases are reported separately
        ' below.
        sProgID = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.dwg\UserChoice", "ProgID", ""))
        If sProgID Is Nothing Then
            UpdateStatusBoxDWG("sProgID is nothing")
            AutoClose = False

        Else
            UpdateStatusBoxDWG("sProgID=" & sProgID)

            If sProgID.Length > 0 Then
                UpdateStatusBoxDWG("sProgID is not null")
                'find the new destination
                If DoesKeyExist(RegType.CLASSESROOT, sProgID) Then
                    UpdateStatusBoxDWG("HKEY_Classes_root/" & sProgID & " exists")
                    Dim regShellEx As RegistryKey = Registry.ClassesRoot.OpenSubKey(sProgID & "\shellex")
                    If regShellEx Is Nothing = False Then
                        UpdateStatusBoxDWG(regShellEx.ToString & " exists")
                        ' ContextMenuHandlers and the handler key are opened writable because
                        ' SetValue on the handler needs it, while shellex is opened read-only.
                        Dim regCMH As RegistryKey = regShellEx.OpenSubKey("ContextMenuHandlers", True)
                        If regCMH Is Nothing = False Then
                            UpdateStatusBoxDWG(regCMH.ToString & " exists")
                            Dim regHandler As RegistryKey = regCMH.OpenSubKey("clsAutoCADFileTypeHandlerDWG", True)
                            If regHandler Is Nothing = False Then
                                UpdateStatusBoxDWG(regHandler.ToString & " exists")
                                ' An empty name targets the key's default (unnamed) value, so the
                                ' handler key's default becomes the ProgID string itself.
                                regHandler.SetValue("", sProgID)
                                UpdateStatusBoxDWG("Setting the default value for " & regHandler.ToString & " to " & sProgID)
                                ' Keys are closed innermost first, and each is closed only on the
                                ' branch where it was opened, because a key that is Nothing has no
                                ' Close to call.
                                regHandler.Close()
                            Else
                                UpdateStatusBoxDWG(regCMH.ToString & "\clsAutoCADFileTypeHandlerDWG does not exist")
                                AutoClose = False
                            End If
                            regCMH.Close()
                        Else
                            UpdateStatusBoxDWG(regShellEx.ToString & "\ContextMenuHandlers does not exist")
                            AutoClose = False
                        End If
                        regShellEx.Close()
                    Else
                        UpdateStatusBoxDWG("HKEY_CLASSES_ROOT\" & sProgID & "\shellex does not exist")
                        AutoClose = False
                    End If
                Else
                    UpdateStatusBoxDWG("HKEY_Classes_root/" & sProgID & " does not exist")
                    AutoClose = False
                End If
            Else
                UpdateStatusBoxDWG("sProgID is zero length")
                AutoClose = False
            End If
        End If
    End Sub

    Private Sub VerifyDXFFileShellExtensionProgID()
        'IMPORTANT: MUST BE RUN AS ADMINISTRATOR
        Dim sProgID As String
        ' Follows the same steps as the DWG check, but reads the .dxf user choice and logs with
        ' the DXF prefix.
        sProgID = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.dxf\UserChoice", "ProgID", ""))
        If sProgID Is Nothing Then
            UpdateStatusBoxDXF("sProgID is nothing")
            AutoClose = False

        Else

            UpdateStatusBoxDXF("sProgID=" & sProgID)

            If sProgID.Length > 0 Then
                UpdateStatusBoxDXF("sProgID is not null")
                'find the new destination
                If DoesKeyExist(RegType.CLASSESROOT, sProgID) Then
                    UpdateStatusBoxDXF("HKEY_Classes_root/" & sProgID & " exists")
                    Dim regShellEx As RegistryKey = Registry.ClassesRoot.OpenSubKey(sProgID & "\shellex")
                    If regShellEx Is Nothing = False Then
                        UpdateStatusBoxDXF(regShellEx.ToString & " exists")
                        Dim regCMH As RegistryKey = regShellEx.OpenSubKey("ContextMenuHandlers", True)
                        If regCMH Is Nothing = False Then
                            UpdateStatusBoxDXF(regCMH.ToString & " exists")
                            ' The DXF ProgID is checked for a handler subkey with the same
                            ' clsAutoCADFileTypeHandlerDWG name that the DWG check uses.
                            Dim regHandler As RegistryKey = regCMH.OpenSubKey("clsAutoCADFileTypeHandlerDWG", True)
                            If regHandler Is Nothing = False Then
                                UpdateStatusBoxDXF(regHandler.ToString & " exists")
                                regHandler.SetValue("", sProgID)
                                UpdateStatusBoxDXF("Setting the default value for " & regHandler.ToString & " to " & sProgID)
                                regHandler.Close()
                            Else
                                UpdateStatusBoxDXF(regCMH.ToString & "\clsAutoCADFileTypeHandlerDWG does not exist")
                                AutoClose = False
                            End If
                            regCMH.Close()
                        Else
                            UpdateStatusBoxDXF(regShellEx.ToString & "\ContextMenuHandlers does not exist")
                            AutoClose = False
                        End If
                        regShellEx.Close()
                    Else
                        UpdateStatusBoxDXF("HKEY_CLASSES_ROOT\" & sProgID & "\shellex does not exist")
                        AutoClose = False
                    End If
                Else
                    UpdateStatusBoxDXF("HKEY_Classes_root/" & sProgID & " does not exist")
                    AutoClose = False
                End If
            Else
                UpdateStatusBoxDXF("sProgID is zero length")
                AutoClose = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' AutoClose must be set before ShowDialog because the Shown handler reads it while the dialog
    ''' is open, and ShowDialog blocks until the form closes.
    ''' </summary>
    Public Sub ShowMe(ByVal psAutomated As Boolean)
        AutoClose = psAutomated
        Me.ShowDialog()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub UpdateStatusBoxDWG(psString As String)
        ' The text is appended rather than replaced, so the box keeps the whole log as one
        ' vbCr-separated line per step, with the prefix telling DWG entries from DXF entries.
        RichTextBox1.Text = RichTextBox1.Text & vbCr & "DWG: " & psString

    End Sub

    Private Sub UpdateStatusBoxDXF(psString As String)
        RichTextBox1.Text = RichTextBox1.Text & vbCr & "DXF: " & psString
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Running the checks in Shown rather than Load means the form is already on screen when
        ' they start, and because the DWG check runs first, its lines come first in the log.
        VerifyDWGFileShellExtensionProgID()
        VerifyDXFFileShellExtensionProgID()
        ' This is True only if ShowMe was called with True and neither check hit a missing value
        ' or key; either kind of failure keeps the form open so the log can be read.
        If AutoClose = True Then
            Me.Close()
        End If
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        ' Closing ends ShowDialog, so ShowMe returns to its caller.
        Me.Close()
    End Sub


End Class
