Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.API_Planner_MP.Form1
        End Sub
    End Class
End Namespace
