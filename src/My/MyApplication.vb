Namespace My

    ' The compiler's Main runs My.Application, which shows Form1 as the main form.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SentryApplicationProgrammer.Form1
        End Sub
    End Class
End Namespace
