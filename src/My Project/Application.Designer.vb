Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RunSetupQueries.RunQuery
        End Sub
    End Class
End Namespace
