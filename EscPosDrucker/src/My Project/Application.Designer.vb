Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.EscPosDrucker.Form1
        End Sub
    End Class
End Namespace
