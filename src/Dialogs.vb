''' <summary>
''' The options dialog: the cap, in GiB, on how much of each disk the scan counts (0 = none).
''' OK stores it in AppSettings; Cancel leaves it as it was.
''' </summary>
Friend NotInheritable Class OptionsDialog
    Inherits Form

    Private ReadOnly _capBox As New NumericUpDown With {.Maximum = Integer.MaxValue, .Dock = DockStyle.Top}
    Private WithEvents _okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly _cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Sub New()
        Text = "Options"
        DialogLayout.Apply(Me, _okButton, _cancelButton, New Size(300, 90))
        Controls.Add(_capBox)
        Controls.Add(New Label With {.Text = "GiB per disk (0 = all)", .Dock = DockStyle.Top})
        _capBox.Value = AppSettings.DiskCapGiB
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs) Handles _okButton.Click
        AppSettings.DiskCapGiB = CInt(_capBox.Value)
    End Sub

End Class

''' <summary>
''' Takes entries of one kind (Type), one per line, typed or pasted into its text box.
''' </summary>
Friend NotInheritable Class IncludeEntriesDialog
    Inherits Form

    Friend Type As Matcher.ImportMode

    Private ReadOnly _linesBox As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}
    Private ReadOnly _okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly _cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Sub New()
        DialogLayout.Apply(Me, _okButton, _cancelButton, New Size(400, 300))
        ' The text box takes Enter for new lines, so only the OK button accepts.
        AcceptButton = Nothing
        Controls.Add(_linesBox)
        _linesBox.BringToFront()
    End Sub

    Friend Function GetLinesTextBox() As TextBox
        Return _linesBox
    End Function

End Class

''' <summary>
''' Edits a list of names, one per line. EditedNames is the list being edited: it is shown on opening and
''' replaced on OK. DefaultNames holds the defaults, which the defaults button puts back in the box.
''' </summary>
Friend NotInheritable Class NameListDialog
    Inherits Form

    Friend ReadOnly DefaultNames As New List(Of String)
    Friend ReadOnly EditedNames As New List(Of String)

    Private ReadOnly _linesBox As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}
    Private WithEvents _defaultsButton As New Button With {.Text = "Defaults", .AutoSize = True}
    Private WithEvents _okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly _cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Sub New()
        DialogLayout.Apply(Me, _okButton, _cancelButton, New Size(400, 300))
        AcceptButton = Nothing
        _okButton.Parent.Controls.Add(_defaultsButton)
        Controls.Add(_linesBox)
        _linesBox.BringToFront()
    End Sub

    Private Sub OnShown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        _linesBox.Lines = EditedNames.ToArray()
    End Sub

    Private Sub OnDefaultsClick(ByVal sender As Object, ByVal e As EventArgs) Handles _defaultsButton.Click
        _linesBox.Lines = DefaultNames.ToArray()
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs) Handles _okButton.Click
        ' Blank lines are dropped and the rest trimmed.
        EditedNames.Clear()
        For Each line As String In _linesBox.Lines
            If line.Trim() <> String.Empty Then EditedNames.Add(line.Trim())
        Next
    End Sub

End Class

''' <summary>
''' The password box of ConfirmDialog, under its title.
''' </summary>
Friend NotInheritable Class PasswordPanel
    Inherits UserControl

    Private ReadOnly _titleLabel As New Label With {.AutoSize = True, .Dock = DockStyle.Top}
    Private ReadOnly _passwordBox As New TextBox With {.UseSystemPasswordChar = True, .Dock = DockStyle.Top}

    Sub New()
        Controls.Add(_passwordBox)
        Controls.Add(_titleLabel)
    End Sub

    Friend Property PassTextBoxTitle As String
        Get
            Return _titleLabel.Text
        End Get
        Set(ByVal value As String)
            _titleLabel.Text = value
        End Set
    End Property

End Class

''' <summary>
''' The frame the dialogs above share: a fixed dialog with OK and Cancel at the bottom right.
''' </summary>
Friend Module DialogLayout

    Friend Sub Apply(ByVal dialog As Form, ByVal okButton As Button, ByVal cancelButton As Button, ByVal size As Size)
        dialog.FormBorderStyle = FormBorderStyle.FixedDialog
        dialog.MaximizeBox = False
        dialog.MinimizeBox = False
        dialog.ShowInTaskbar = False
        dialog.StartPosition = FormStartPosition.CenterParent
        dialog.ClientSize = size
        dialog.AcceptButton = okButton
        dialog.CancelButton = cancelButton
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        buttons.Controls.Add(cancelButton)
        buttons.Controls.Add(okButton)
        dialog.Controls.Add(buttons)
    End Sub

End Module
