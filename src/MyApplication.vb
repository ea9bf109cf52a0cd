Namespace My
    ' The program starts with MainForm as its main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.UjbBridge.MainForm
        End Sub
    End Class
End Namespace
