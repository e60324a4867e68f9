Namespace My
    ' The start: VB's application framework runs Form1 as the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.Camera.Form1()
        End Sub
    End Class
End Namespace
