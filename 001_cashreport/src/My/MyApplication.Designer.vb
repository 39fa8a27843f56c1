Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.cash_report.Form1
        End Sub
    End Class
End Namespace
