Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.KeyboardWedge05.frmMain()
        End Sub
    End Class
End Namespace
