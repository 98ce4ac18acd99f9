Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.FB_Router.FB_Router_Form
        End Sub
    End Class
End Namespace
