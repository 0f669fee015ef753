Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JK_ImportVAT_FAVATO_CSV.Form1
        End Sub
    End Class
End Namespace
