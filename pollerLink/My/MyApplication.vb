Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Sets the startup form; Global makes pollerLink resolve from the root namespace, not
            ' within My.
            MainForm = New Global.pollerLink.MainForm
        End Sub
    End Class
End Namespace
