Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

' The tests show windows and share registry keys, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test and disposes it afterwards, so Dispose removes the
''' registry keys after every test.
''' </summary>
Public Class x_frmMainTests
    Implements IDisposable

    ''' <summary>
    ''' {0} takes the extension, so the per-user ProgID choice is written for .dwg and .dxf
    ''' separately.
    ''' </summary>
    Private Const UserChoice As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\{0}\UserChoice"

    ''' <summary>
    ''' Chooses psProgID for psExtension and writes its shellex keys, the handler key only when
    ''' pbHandler is set.
    ''' </summary>
    Private Shared Sub PrepareKeys(psExtension As String, psProgID As String, pbHandler As Boolean)
        Using userChoiceKey = Registry.CurrentUser.CreateSubKey(String.Format(UserChoice, psExtension))
            userChoiceKey.SetValue("ProgID", psProgID)
        End Using
        Using shellex = Registry.ClassesRoot.CreateSubKey(psProgID & "\shellex")
            ' ContextMenuHandlers is always created, so pbHandler False leaves only the handler
            ' subkey missing, which is the failure that FailedStepsKeepTheWindowOpenAndAreLogged
            ' expects.
            shellex.CreateSubKey("ContextMenuHandlers").Close()
            If pbHandler Then shellex.CreateSubKey("ContextMenuHandlers\clsAutoCADFileTypeHandlerDWG").Close()
        End Using
    End Sub

    Private Shared Function HandlerValue(psProgID As String) As Object
        Using handler = Registry.ClassesRoot.OpenSubKey(psProgID & "\shellex\ContextMenuHandlers\clsAutoCADFileTypeHandlerDWG")
            ' The empty name reads the key's default value, which the tests expect to equal the
            ' ProgID.
            Return handler.GetValue("")
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sExtension In {".dwg", ".dxf"}
            ' With False, DeleteSubKeyTree does not throw when the key is absent, so cleanup also
            ' works after tests that prepared only .dwg.
            Registry.CurrentUser.DeleteSubKeyTree(String.Format(UserChoice, sExtension), False)
            Registry.ClassesRoot.DeleteSubKeyTree("torlerextest" & sExtension, False)
        Next
    End Sub

    <Fact>
    Public Sub AutomatedShowMeSetsTheDwgAndDxfHandlersAndReturns()
        PrepareKeys(".dwg", "torlerextest.dwg", True)
        PrepareKeys(".dxf", "torlerextest.dxf", True)
        Dim bClosedByTest As Boolean = False
        ' A Windows Forms timer ticks through the message loop that ShowMe runs, so it can still
        ' close a form that does not return after ten seconds.
        Using frm As New x_frmMain, guard As New Timer With {.Interval = 10000}
            ' Ends a ShowMe that does not return by itself.
            AddHandler guard.Tick, Sub()
                                       bClosedByTest = True
                                       frm.Close()
                                   End Sub
            guard.Start()
            frm.ShowMe(True)
        End Using
        ' A False value shows that ShowMe returned by itself before the guard fired.
        Assert.False(bClosedByTest)
        Assert.Equal("torlerextest.dwg", HandlerValue("torlerextest.dwg"))
        Assert.Equal("torlerextest.dxf", HandlerValue("torlerextest.dxf"))
    End Sub

    <Fact>
    Public Sub FailedStepsKeepTheWindowOpenAndAreLogged()
        ' Only .dwg gets a ProgID and no handler key, so the DWG step fails on the missing key and
        ' the DXF step fails on an empty ProgID.
        PrepareKeys(".dwg", "torlerextest.dwg", False)
        Dim bAutoClose As Boolean = True
        Dim sLog As String = Nothing
        Using frm As New x_frmMain
            ' Runs after the form's own Shown handler.
            AddHandler frm.Shown, Sub()
                                      ' Read here while the form is still open; a failed step has
                                      ' to leave AutoClose False.
                                      bAutoClose = frm.AutoClose
                                      sLog = frm.RichTextBox1.Text
                                      frm.Close()
                                  End Sub
            frm.ShowMe(True)
        End Using
        Assert.False(bAutoClose)
        ' The comparison ignores case, so the registry path may appear in any letter case.
        Assert.Contains("DWG: HKEY_CLASSES_ROOT\torlerextest.dwg\shellex\ContextMenuHandlers\clsAutoCADFileTypeHandlerDWG does not exist", sLog, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("DXF: sProgID is zero length", sLog)
    End Sub

    <Fact>
    Public Sub ExitButtonClosesTheWindow()
        ' No Using here, because the exit button must close and dispose the form itself, and the
        ' assertion checks that.
        Dim frm As New x_frmMain
        frm.Show()
        frm.cmdExit.PerformClick()
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub AutomatedStartSetsTheHandlerAndExits()
        PrepareKeys(".dwg", "torlerextest.dwg", True)
        PrepareKeys(".dxf", "torlerextest.dxf", True)
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "torleRex.exe")
        ' The built program runs in its own mono process with /automated, so the test covers the
        ' real startup path, including its cancelled startup.
        Using program = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ /automated") With {.UseShellExecute = False})
            Dim bExited As Boolean = program.WaitForExit(30000)
            ' On timeout the process is killed first, so a hung program does not outlive the
            ' failed test.
            If Not bExited Then program.Kill()
            Assert.True(bExited)
        End Using
        Assert.Equal("torlerextest.dwg", HandlerValue("torlerextest.dwg"))
    End Sub

End Class
