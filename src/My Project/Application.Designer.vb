Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Starcomm.frmRALNEZOComm
        End Sub
    End Class
End Namespace
