Namespace My
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            ' Uses the default instance of formMain, which VB creates on first access.
            Me.MainForm = Global.CardManager.formMain
        End Sub

    End Class
End Namespace
