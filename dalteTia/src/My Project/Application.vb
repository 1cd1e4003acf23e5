Namespace My

    ' The start: frmLocalSyncAlpha is the main form.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.dalteTia.frmLocalSyncAlpha
        End Sub

    End Class

End Namespace
