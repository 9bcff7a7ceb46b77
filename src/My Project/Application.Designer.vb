Namespace My

    Partial Friend Class MyApplication

        ' The default instance, because the modules write to Form1.txtLog.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DecGeneral.Form1
        End Sub

    End Class

End Namespace
