Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JK_ImportVAT_CSV_Obnobex.Form1
        End Sub

    End Class

End Namespace
