Namespace My
    ''' <summary>
    ''' frmMain builds and reads its dates as month/day/year text, so the program runs with the
    ''' en-US culture.
    ''' </summary>
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        End Sub
    End Class
End Namespace
