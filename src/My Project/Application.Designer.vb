Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.POSScannerInstall.POSScannerInstaller
        End Sub

        ' Under Mono a DoEvents after Application.Exit takes its quit message, and the message loop
        ' waits on for the main form it has disposed: while it runs, once idle with that form gone,
        ' it lets the form go and ends.
        Protected Overrides Sub OnRun()
            AddHandler Global.System.Windows.Forms.Application.Idle, AddressOf EndWithoutMainForm
            MyBase.OnRun()
            RemoveHandler Global.System.Windows.Forms.Application.Idle, AddressOf EndWithoutMainForm
        End Sub

        Private Sub EndWithoutMainForm(sender As Object, e As EventArgs)
            If Me.ApplicationContext.MainForm?.IsDisposed Then
                Me.ApplicationContext.MainForm = Nothing
                Global.System.Windows.Forms.Application.ExitThread()
            End If
        End Sub

    End Class

End Namespace
