Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            ' Hands frmMain's default instance to the framework as the window it starts with.
            Me.MainForm = Global.SQLServerSearchTool.frmMain
        End Sub

    End Class

End Namespace
