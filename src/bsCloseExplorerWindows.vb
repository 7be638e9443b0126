' Finds the visible, titled top-level windows owned by processes named explorer, shows each
' window's title in a message box, then posts a close request to that window.
' GetOpenWindowsFromPID stores the target process id in a module field and runs EnumWindows. The
' enumWindowsInternal callback fills the module's shared dictionary, which is returned directly.
' Because that dictionary and the id live at module level, each call clears the previous results,
' and calls must not overlap. CloseAllExplorerWindows wraps the whole scan in a retry loop that
' gives up after 50 failed attempts.
Option Explicit

Imports System.Text
Imports System.Diagnostics
Imports System.Environment
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module bsCloseExplorerWindows

    'http://www.pinvoke.net/default.aspx/user32.findwindowex
    'http://stackoverflow.com/questions/1416616/c-sharp-window-titles-for-shell-folders-in-tray-icons-context-menu-what-are
    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

    Const WM_USER As Integer = &H400

    ''' <summary>
    ''' &amp;H10 is the Windows WM_CLOSE message, which asks a window to close as if its close
    ''' button had been clicked.
    ''' </summary>
    Private WM_CLOSE As UInteger = &H10
    ''' <summary>
    ''' This is read once when the module initializes, and the callback compares every enumerated
    ''' handle against it so the desktop shell window is never collected.
    ''' </summary>
    Private hShellWindow As IntPtr = GetShellWindow()
    ''' <summary>
    ''' GetOpenWindowsFromPID sets this before enumerating and the callback reads it, because
    ''' EnumWindows passes the callback only a handle and an integer.
    ''' </summary>
    Private currentProcessID As Integer
    Private dictWindows As New Dictionary(Of IntPtr, String)

    Private Declare Auto Function FindWindowEx Lib "user32" Alias _
        "FindWindowEx" (ByVal parentHandle As Integer, ByVal childAfter _
        As Integer, ByVal lclassName As String, ByVal windowTitle As String) As Integer

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function PostMessage(ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("USER32.DLL")>
    Private Function GetShellWindow() As IntPtr
    End Function

    <DllImport("USER32.DLL", CharSet:=CharSet.Auto)>
    Private Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("USER32.DLL")>
    Private Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, <Out()> ByRef lpdwProcessId As UInt32) As UInt32
    End Function

    <DllImport("USER32.DLL")>
    Private Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("USER32.DLL")>
    Private Function EnumWindows(ByVal enumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The returned object is the module's own dictionary, so a caller still holding it will see it
    ''' emptied and refilled by the next call.
    ''' </summary>
    Public Function GetOpenWindowsFromPID(ByVal processID As Int32) As IDictionary(Of IntPtr, String)
        dictWindows.Clear()
        currentProcessID = processID
        ' EnumWindows calls the callback synchronously once for each top-level window, so
        ' dictWindows is complete by the time this line returns.
        EnumWindows(New EnumWindowsProc(AddressOf enumWindowsInternal), 0)
        Return dictWindows
    End Function

    ''' <summary>
    ''' Every path returns True, so the enumeration always runs to the end and windows are only
    ''' skipped, never used to stop the scan.
    ''' </summary>
    Private Function enumWindowsInternal(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

        Dim processId As UInt32

        If hWnd = hShellWindow Then
            Return True
        End If

        If Not IsWindowVisible(hWnd) Then
            Return True
        End If

        Dim Length = GetWindowTextLength(hWnd)
        ' A visible window is still skipped if it has no title.
        If Length = 0 Then
            Return True
        End If

        GetWindowThreadProcessId(hWnd, processId)

        If processId <> currentProcessID Then
            Return True
        End If

        ' nMaxCount includes the terminating null, so a title of length 9 is read with a limit of
        ' 10 and arrives whole.
        Dim Title = New StringBuilder(Length)
        GetWindowText(hWnd, Title, Length + 1)

        dictWindows.Add(hWnd, Title.ToString())

        Return True

    End Function

    Public Sub CloseWindow(hWnd As IntPtr)

        Try
            ' PostMessage only queues the message and returns without waiting for the window to
            ' close, and its result is not checked.
            PostMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)

        Catch ex As Exception
            Console.WriteLine("{0} {1}", ex.Message, ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when some explorer process had no qualifying window; closing windows alone
    ''' leaves the result False.
    ''' </summary>
    Public Function CloseAllExplorerWindows() As Boolean
        Dim p As Process
        Dim bContinue As Boolean = True
        Dim bConverted As Boolean = False
        ' Each exception thrown during the scan uses up one of these 50 attempts, and at zero the
        ' loop ends with whatever bConverted holds at that point.
        Dim iCountDown As Integer = 50
        Dim bD As Boolean = False
        Do While bContinue = True

            Try
                For Each p In System.Diagnostics.Process.GetProcesses
                    ' ToLower makes the match case-insensitive, so "Explorer" and "EXPLORER" both
                    ' match, but a name such as "explorer2" does not.
                    If p.ProcessName.ToLower = "explorer" Then
                        Dim dictProcesses As Dictionary(Of IntPtr, String)
                        dictProcesses = GetOpenWindowsFromPID(p.Id)
                        ' An explorer process with no visible titled window is skipped, and only
                        ' that case makes the function return True.
                        If dictProcesses.Count < 1 Then
                            bConverted = True
                            Continue For
                        End If

                        For Each kvp As KeyValuePair(Of IntPtr, String) In dictProcesses
                            Dim sExplorerTitle As String = kvp.Value
                            ' MsgBox is modal, so each window is closed only after its title box
                            ' has been dismissed.
                            MsgBox(sExplorerTitle)
                            CloseWindow(kvp.Key)
                        Next

                    End If
                Next

                ' This is reached only when the whole scan finished without an exception. A scan
                ' that threw restarts from the first process, so windows already sent a close
                ' request can be shown and posted again.
                bContinue = False

            Catch ex As Exception
                iCountDown = iCountDown - 1
                If iCountDown = 0 Then
                    bContinue = False
                Else
                    ' bD is never reset, so the 200 ms pause and DoEvents happen only after the
                    ' first failure and later retries run back to back.
                    If bD = False Then
                        bD = True
                        Threading.Thread.Sleep(200)
                        My.Application.DoEvents()
                    End If
                End If

            End Try
        Loop

        Return bConverted

    End Function

End Module
