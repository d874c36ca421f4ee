Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.FsMovMapServer.FSMovMapServer
        End Sub
    End Class
End Namespace
