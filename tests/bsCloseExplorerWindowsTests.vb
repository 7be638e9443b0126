Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Tests the window helpers against windows and processes this test process creates itself, so the
''' results do not depend on other windows on the machine.
''' </summary>
Public Class bsCloseExplorerWindowsTests

    ''' <summary>
    ''' Pumps this thread's window messages until pCondition holds, for at most ten seconds.
    ''' </summary>
    Private Shared Function WaitFor(pCondition As Func(Of Boolean)) As Boolean
        ' The ten-second limit makes a condition that never holds fail the test instead of hanging
        ' it.
        Dim timeout As Date = Now.AddSeconds(10)
        Do Until pCondition()
            If Now > timeout Then Return False
            ' Forms on this thread only act on Show and Close when their messages are pumped, so
            ' each check comes after a pump and a 50 ms pause.
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Shared Function OwnTitles() As ICollection(Of String)
        Return GetOpenWindowsFromPID(Process.GetCurrentProcess().Id).Values
    End Function

    <Fact>
    Public Sub ListsTheShownWindowsOfAProcess()
        Using shown As New Form With {.Text = "torleRex shown"}, hidden As New Form With {.Text = "torleRex hidden"}
            ' Reading Handle creates the hidden form's window without showing it, so the test
            ' proves that an existing but invisible window is left out of the list.
            Dim hHidden As IntPtr = hidden.Handle
            shown.Show()
            Assert.True(WaitFor(Function() OwnTitles().Contains("torleRex shown")))
            Assert.DoesNotContain("torleRex hidden", OwnTitles())
        End Using
    End Sub

    <Fact>
    Public Sub CloseWindowClosesTheWindowWithThatHandle()
        Dim bClosed As Boolean = False
        Using frm As New Form With {.Text = "torleRex close me"}
            AddHandler frm.FormClosed, Sub() bClosed = True
            frm.Show()
            Assert.True(WaitFor(Function() OwnTitles().Contains("torleRex close me")))
            CloseWindow(frm.Handle)
            Assert.True(WaitFor(Function() bClosed))
        End Using
    End Sub

    <Fact>
    Public Sub CloseAllExplorerWindowsIsTrueOnlyForAnExplorerWithNoWindow()
        Assert.False(CloseAllExplorerWindows())
        Dim sExplorer As String = Path.Combine(Path.GetTempPath(), "explorer")
        ' The copy of sleep runs as a process named explorer that has no window, and the argument
        ' 60 keeps it alive for sixty seconds.
        File.Copy("/bin/sleep", sExplorer, True)
        Using explorer = Process.Start(sExplorer, "60")
            Try
                Assert.True(WaitFor(Function() Process.GetProcessesByName("explorer").Length > 0))
                Assert.True(CloseAllExplorerWindows())
            Finally
                ' The kill sits in Finally so the fake explorer is stopped even when an assertion
                ' fails.
                explorer.Kill()
            End Try
        End Using
    End Sub

End Class
