Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.garroVik.frmProgrammer
        End Sub
    End Class
End Namespace
