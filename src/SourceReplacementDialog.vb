''' <summary>
''' Shown when a source stops answering: names the source (LostSource) and takes the path of another
''' copy. Replacement is the opened replacement, or Nothing when the user gives up.
''' </summary>
Friend Class SourceReplacementDialog
    Inherits Form

    Friend LostSource As DiskImage
    Friend Replacement As DiskImage

    Private ReadOnly sourceLabel As New Label()
    Private ReadOnly pathBox As New TextBox()
    Private ReadOnly browseButton As New Button()
    Private ReadOnly useButton As New Button()
    Private ReadOnly skipSourceButton As New Button()

    Friend Sub New()
        Text = "Source not responding"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 120)

        sourceLabel.SetBounds(12, 12, 456, 36)
        pathBox.SetBounds(12, 52, 372, 23)
        browseButton.SetBounds(392, 51, 76, 25)
        browseButton.Text = "Browse..."
        useButton.SetBounds(312, 86, 76, 25)
        useButton.Text = "Use"
        skipSourceButton.SetBounds(392, 86, 76, 25)
        skipSourceButton.Text = "Skip"
        skipSourceButton.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {sourceLabel, pathBox, browseButton, useButton, skipSourceButton})
        AcceptButton = useButton
        CancelButton = skipSourceButton

        AddHandler browseButton.Click, AddressOf OnBrowse
        AddHandler useButton.Click, AddressOf OnAccept
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If LostSource IsNot Nothing Then
            sourceLabel.Text = String.Format("""{0}"" cannot be read any more. Where is another copy of it?", LostSource.Details)
            pathBox.Text = LostSource.GetSourcePath()
        End If
    End Sub

    Private Sub OnBrowse(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.FileName = pathBox.Text
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                pathBox.Text = dialog.FileName
            End If
        End Using
    End Sub

    Private Sub OnAccept(sender As Object, e As EventArgs)
        Replacement = FillPattern.OpenDiskImage(pathBox.Text, DiskImage.EntryType.None)
        If Replacement Is Nothing Then
            MessageBox.Show(Me, String.Format("""{0}"" cannot be opened.", pathBox.Text), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        DialogResult = DialogResult.OK
    End Sub

End Class
