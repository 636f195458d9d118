Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SQLExpr2014Upgrade.UpdateFormResponsive
        End Sub
    End Class
End Namespace
