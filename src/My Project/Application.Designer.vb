Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GartaNor.frm_PDF
        End Sub
    End Class
End Namespace
