Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GlobalHotkey.frmGlobHotkey
        End Sub
    End Class
End Namespace
