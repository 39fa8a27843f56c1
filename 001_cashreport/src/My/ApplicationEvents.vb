Namespace My

    Partial Friend Class MyApplication

        ' Sets the reporting going before the main form opens.
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            StartReporting()
        End Sub
    End Class
End Namespace
