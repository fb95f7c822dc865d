Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.POSScannerInstall.POSScannerInstaller
        End Sub

    End Class

End Namespace
