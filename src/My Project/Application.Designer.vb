Namespace My
    Partial Friend Class MyApplication
        ' Makes FirmwareUpdateForm the form that My.Application starts with.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.M8013_AUpdate.FirmwareUpdateForm
        End Sub
    End Class
End Namespace
