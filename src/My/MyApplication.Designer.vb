Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GalmeRex.LoaderForm
        End Sub

    End Class

End Namespace
