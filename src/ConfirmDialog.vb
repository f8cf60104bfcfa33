''' <summary>
''' Sets the dialog's window icon to the application icon when the form loads.
''' </summary>
Public NotInheritable Class ConfirmDialog

    Private Sub InputPasswordForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = Utilities.GetAppIcon()
    End Sub
End Class
