Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Brid_Rujukan_Con.FrmBr
        End Sub
    End Class
End Namespace
