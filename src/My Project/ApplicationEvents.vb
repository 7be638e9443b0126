Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The start: shows x_frmMain (closing by itself with /automated), then closes Explorer's
        ''' windows and cancels the startup, so the program ends with no main form.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Dim frmMain As New x_frmMain
            frmMain.ShowMe(e.CommandLine.Contains("/automated"))
            CloseAllExplorerWindows()
            e.Cancel = True
        End Sub

    End Class

End Namespace
