Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The first command-line argument names the database file the main window opens.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            If e.CommandLine.Count > 0 Then gdDatabaseFilename = e.CommandLine(0)
        End Sub

    End Class
End Namespace
