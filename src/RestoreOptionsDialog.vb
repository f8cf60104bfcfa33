Imports System.IO

''' <summary>
''' The restore options: the destination folder, whether the checked entries share it, what happens
''' to a file that is already there, and what unreadable ranges are padded with. On OK the choices
''' are in Job, which ArchiveWriter reads as CurrentJob once the items are added.
''' </summary>
Friend NotInheritable Class RestoreOptionsDialog
    Inherits Form

    ''' <summary>
    ''' SeparateObjectSets gives each restored entry its own subfolder under the destination;
    ''' MergeObjectSets puts them all straight into it.
    ''' </summary>
    Friend Enum MergeMode
        SeparateObjectSets
        MergeObjectSets
    End Enum

    Friend Enum ConflictPolicy
        Skip
        Rename
        Overwrite
    End Enum

    ''' <summary>
    ''' How a file of the same name is checked under Skip, from the cheapest test to a full compare.
    ''' </summary>
    Friend Enum VerifyLevel
        NameOnly
        NameSize
        NameSizeTail
        All
    End Enum

    Friend Enum PaddingMode
        Zeros
        Damaged
    End Enum

    Friend ReadOnly Job As New ArchiveWriter.ExtractJob()

    Private ReadOnly _layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .AutoSize = True}
    Private ReadOnly _folderText As New TextBox With {.Dock = DockStyle.Fill}
    Private WithEvents _browseButton As New Button With {.Text = "...", .AutoSize = True}
    Private ReadOnly _outputCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _existingCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _verifyCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _failedCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _paddingCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private WithEvents _okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}
    Private ReadOnly _cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Sub New()
        Text = "Restore"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 230)
        AcceptButton = _okButton
        CancelButton = _cancelButton

        ' Each combo lists its enum's names in value order, so the selected index is the value.
        AddRow("Destination", _folderText)
        _layout.Controls.Add(_browseButton, 2, 0)
        AddRow("Output", _outputCombo, GetType(MergeMode), MergeMode.SeparateObjectSets)
        AddRow("Existing files", _existingCombo, GetType(ConflictPolicy), ConflictPolicy.Skip)
        AddRow("Verify", _verifyCombo, GetType(VerifyLevel), VerifyLevel.NameSize)
        AddRow("If verify fails", _failedCombo, GetType(ConflictPolicy), ConflictPolicy.Rename)
        AddRow("Padding", _paddingCombo, GetType(PaddingMode), PaddingMode.Zeros)

        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        buttons.Controls.Add(_cancelButton)
        buttons.Controls.Add(_okButton)
        Controls.Add(_layout)
        Controls.Add(buttons)

        AddHandler _folderText.TextChanged, Sub() _okButton.Enabled = _folderText.Text.Trim() <> String.Empty
    End Sub

    Private Sub AddRow(ByVal caption As String, ByVal field As Control, Optional ByVal values As Type = Nothing, Optional ByVal initial As Integer = 0)
        _layout.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, _layout.RowCount)
        _layout.Controls.Add(field, 1, _layout.RowCount)
        _layout.RowCount += 1
        If values IsNot Nothing Then
            CType(field, ComboBox).Items.AddRange([Enum].GetNames(values))
            CType(field, ComboBox).SelectedIndex = initial
        End If
    End Sub

    Private Sub OnBrowseClick(ByVal sender As Object, ByVal e As EventArgs) Handles _browseButton.Click
        Using dlg As New FolderBrowserDialog
            dlg.SelectedPath = _folderText.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then _folderText.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs) Handles _okButton.Click
        ' ArchiveWriter joins folder and names by plain concatenation, so the root ends with a
        ' separator.
        Dim root As String = Path.GetFullPath(_folderText.Text.Trim())
        If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar
        Job.DestinationRoot = root
        Job.Output = CType(_outputCombo.SelectedIndex, MergeMode)
        Job.ExistingAction = CType(_existingCombo.SelectedIndex, ConflictPolicy)
        Job.VerifyMode = CType(_verifyCombo.SelectedIndex, VerifyLevel)
        Job.FailedAction = CType(_failedCombo.SelectedIndex, ConflictPolicy)
        Job.PaddingStyle = CType(_paddingCombo.SelectedIndex, PaddingMode)
    End Sub

End Class
