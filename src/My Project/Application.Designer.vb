Namespace My
    'Windows Forms application framework: the compiler supplies Main, which creates Form1 as the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.One_DRADEVO_LANRINIX_Local.Form1
        End Sub
    End Class
End Namespace
