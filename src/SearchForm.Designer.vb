<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SearchForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.ScopeGroup = New System.Windows.Forms.GroupBox()
        Me.MatchGroup = New System.Windows.Forms.GroupBox()
        Me.FilterGroup = New System.Windows.Forms.GroupBox()
        Me.ActionGroup = New System.Windows.Forms.GroupBox()
        Me.CancelDialogButton = New System.Windows.Forms.Button()
        Me.ScopeOptions = New CellTable()
        Me.ScopeCombo = New System.Windows.Forms.ComboBox()
        Me.NameText = New System.Windows.Forms.TextBox()
        Me.MatchOptions = New CellTable()
        Me.MatchCombo = New System.Windows.Forms.ComboBox()
        Me.MatchText = New System.Windows.Forms.TextBox()
        Me.PathModeCombo = New System.Windows.Forms.ComboBox()
        Me.FilterOptions = New CellTable()
        Me.FilterCombo = New System.Windows.Forms.ComboBox()
        Me.SizeCombo = New System.Windows.Forms.ComboBox()
        Me.ActionOptions = New CellTable()
        Me.ActionCombo = New System.Windows.Forms.ComboBox()
        Me.ButtonPanel = New CellTable()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.MainLayout.SuspendLayout()
        Me.ScopeGroup.SuspendLayout()
        Me.MatchGroup.SuspendLayout()
        Me.FilterGroup.SuspendLayout()
        Me.ActionGroup.SuspendLayout()
        Me.ScopeOptions.SuspendLayout()
        Me.MatchOptions.SuspendLayout()
        Me.FilterOptions.SuspendLayout()
        Me.ActionOptions.SuspendLayout()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainLayout
        '
        Me.MainLayout.ColumnCount = 1
        Me.MainLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainLayout.Controls.Add(Me.ScopeGroup, 0, 0)
        Me.MainLayout.Controls.Add(Me.MatchGroup, 0, 1)
        Me.MainLayout.Controls.Add(Me.FilterGroup, 0, 2)
        Me.MainLayout.Controls.Add(Me.ActionGroup, 0, 3)
        Me.MainLayout.Controls.Add(Me.ButtonPanel, 0, 4)
        Me.MainLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayout.Location = New System.Drawing.Point(0, 0)
        Me.MainLayout.Name = "MainLayout"
        Me.MainLayout.RowCount = 5
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.MainLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.MainLayout.Size = New System.Drawing.Size(501, 469)
        Me.MainLayout.TabIndex = 0
        '
        'ScopeGroup
        '
        Me.ScopeGroup.Controls.Add(Me.ScopeOptions)
        Me.ScopeGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ScopeGroup.Location = New System.Drawing.Point(3, 3)
        Me.ScopeGroup.Name = "ScopeGroup"
        Me.ScopeGroup.Size = New System.Drawing.Size(495, 75)
        Me.ScopeGroup.TabIndex = 0
        Me.ScopeGroup.TabStop = False
        Me.ScopeGroup.Text = "Select File Source:"
        '
        'MatchGroup
        '
        Me.MatchGroup.Controls.Add(Me.MatchOptions)
        Me.MatchGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MatchGroup.Location = New System.Drawing.Point(3, 84)
        Me.MatchGroup.Name = "MatchGroup"
        Me.MatchGroup.Size = New System.Drawing.Size(495, 116)
        Me.MatchGroup.TabIndex = 1
        Me.MatchGroup.TabStop = False
        Me.MatchGroup.Text = "With File Name:"
        '
        'FilterGroup
        '
        Me.FilterGroup.Controls.Add(Me.FilterOptions)
        Me.FilterGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilterGroup.Location = New System.Drawing.Point(3, 206)
        Me.FilterGroup.Name = "FilterGroup"
        Me.FilterGroup.Size = New System.Drawing.Size(495, 116)
        Me.FilterGroup.TabIndex = 2
        Me.FilterGroup.TabStop = False
        Me.FilterGroup.Text = "Of The Type:"
        '
        'ActionGroup
        '
        Me.ActionGroup.Controls.Add(Me.ActionOptions)
        Me.ActionGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ActionGroup.Location = New System.Drawing.Point(3, 328)
        Me.ActionGroup.Name = "ActionGroup"
        Me.ActionGroup.Size = New System.Drawing.Size(495, 75)
        Me.ActionGroup.TabIndex = 3
        Me.ActionGroup.TabStop = False
        Me.ActionGroup.Text = "With File Type:"
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Location = New System.Drawing.Point(321, 11)
        Me.CancelDialogButton.Margin = New System.Windows.Forms.Padding(10)
        Me.CancelDialogButton.Name = "CancelDialogButton"
        Me.CancelDialogButton.Size = New System.Drawing.Size(99, 35)
        Me.CancelDialogButton.TabIndex = 1
        Me.CancelDialogButton.Text = "Cancel"
        Me.CancelDialogButton.UseVisualStyleBackColor = True
        '
        'ScopeOptions
        '
        Me.ScopeOptions.ColumnCount = 1
        Me.ScopeOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ScopeOptions.Controls.Add(Me.ScopeCombo, 0, 0)
        Me.ScopeOptions.Controls.Add(Me.NameText, 0, 1)
        Me.ScopeOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ScopeOptions.Location = New System.Drawing.Point(3, 16)
        Me.ScopeOptions.Name = "ScopeOptions"
        Me.ScopeOptions.RowCount = 2
        Me.ScopeOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ScopeOptions.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.ScopeOptions.Size = New System.Drawing.Size(489, 56)
        Me.ScopeOptions.TabIndex = 0
        '
        'ScopeCombo
        '
        Me.ScopeCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ScopeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ScopeCombo.FormattingEnabled = True
        Me.ScopeCombo.Items.AddRange(New Object() {"Select folder...", "Select one file...", "Select one or more files...", "Select entire deleted file hierarchy...", "Select entire full-path hierarchy..."})
        Me.ScopeCombo.Location = New System.Drawing.Point(3, 4)
        Me.ScopeCombo.Name = "ScopeCombo"
        Me.ScopeCombo.Size = New System.Drawing.Size(483, 21)
        Me.ScopeCombo.TabIndex = 1
        '
        'NameText
        '
        Me.NameText.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NameText.Enabled = False
        Me.NameText.Location = New System.Drawing.Point(3, 33)
        Me.NameText.Name = "NameText"
        Me.NameText.Size = New System.Drawing.Size(483, 20)
        Me.NameText.TabIndex = 2
        '
        'MatchOptions
        '
        Me.MatchOptions.ColumnCount = 1
        Me.MatchOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MatchOptions.Controls.Add(Me.MatchCombo, 0, 0)
        Me.MatchOptions.Controls.Add(Me.MatchText, 0, 2)
        Me.MatchOptions.Controls.Add(Me.PathModeCombo, 0, 1)
        Me.MatchOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MatchOptions.Location = New System.Drawing.Point(3, 16)
        Me.MatchOptions.Name = "MatchOptions"
        Me.MatchOptions.RowCount = 3
        Me.MatchOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.MatchOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.MatchOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.MatchOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.MatchOptions.Size = New System.Drawing.Size(489, 97)
        Me.MatchOptions.TabIndex = 0
        '
        'MatchCombo
        '
        Me.MatchCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MatchCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MatchCombo.FormattingEnabled = True
        Me.MatchCombo.Items.AddRange(New Object() {"Must equal name...", "Must contain name...", "May use wildcards (* or ?)...", "May use file find patterns (? * ( )...", "May be a regular expression (* . ? () [] {} ^ $ \\ / | +)..."})
        Me.MatchCombo.Location = New System.Drawing.Point(3, 5)
        Me.MatchCombo.Name = "MatchCombo"
        Me.MatchCombo.Size = New System.Drawing.Size(483, 21)
        Me.MatchCombo.TabIndex = 0
        '
        'MatchText
        '
        Me.MatchText.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MatchText.Location = New System.Drawing.Point(3, 70)
        Me.MatchText.Name = "MatchText"
        Me.MatchText.Size = New System.Drawing.Size(483, 20)
        Me.MatchText.TabIndex = 1
        '
        'PathModeCombo
        '
        Me.PathModeCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PathModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PathModeCombo.FormattingEnabled = True
        Me.PathModeCombo.Items.AddRange(New Object() {StringTable.bea(2078632362), StringTable.bea(2078632338), StringTable.bea(2078632426), StringTable.bea(2078632392), StringTable.bea(2078632220)})
        Me.PathModeCombo.Location = New System.Drawing.Point(3, 37)
        Me.PathModeCombo.Name = "PathModeCombo"
        Me.PathModeCombo.Size = New System.Drawing.Size(483, 21)
        Me.PathModeCombo.TabIndex = 2
        '
        'FilterOptions
        '
        Me.FilterOptions.ColumnCount = 1
        Me.FilterOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FilterOptions.Controls.Add(Me.FilterCombo, 0, 0)
        Me.FilterOptions.Controls.Add(Me.SizeCombo, 0, 1)
        Me.FilterOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilterOptions.Location = New System.Drawing.Point(3, 16)
        Me.FilterOptions.Name = "FilterOptions"
        Me.FilterOptions.RowCount = 2
        Me.FilterOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.FilterOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.FilterOptions.Size = New System.Drawing.Size(489, 97)
        Me.FilterOptions.TabIndex = 0
        '
        'FilterCombo
        '
        Me.FilterCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilterCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FilterCombo.FormattingEnabled = True
        Me.FilterCombo.Items.AddRange(New Object() {StringTable.bea(2078632264), StringTable.bea(2078632618), StringTable.bea(2078632595)})
        Me.FilterCombo.Location = New System.Drawing.Point(3, 13)
        Me.FilterCombo.Name = "FilterCombo"
        Me.FilterCombo.Size = New System.Drawing.Size(483, 21)
        Me.FilterCombo.TabIndex = 0
        '
        'SizeCombo
        '
        Me.SizeCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SizeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SizeCombo.FormattingEnabled = True
        Me.SizeCombo.Items.AddRange(New Object() {StringTable.bea(2078632667), StringTable.bea(2078632642), StringTable.bea(2078632490), StringTable.bea(2078632470), StringTable.bea(2078632559)})
        Me.SizeCombo.Location = New System.Drawing.Point(3, 62)
        Me.SizeCombo.Name = "SizeCombo"
        Me.SizeCombo.Size = New System.Drawing.Size(483, 21)
        Me.SizeCombo.TabIndex = 1
        '
        'ActionOptions
        '
        Me.ActionOptions.ColumnCount = 1
        Me.ActionOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ActionOptions.Controls.Add(Me.ActionCombo, 0, 0)
        Me.ActionOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ActionOptions.Location = New System.Drawing.Point(3, 16)
        Me.ActionOptions.Name = "ActionOptions"
        Me.ActionOptions.RowCount = 1
        Me.ActionOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ActionOptions.Size = New System.Drawing.Size(489, 56)
        Me.ActionOptions.TabIndex = 0
        '
        'ActionCombo
        '
        Me.ActionCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActionCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ActionCombo.FormattingEnabled = True
        Me.ActionCombo.Items.AddRange(New Object() {"Either allocated or unallocated...", "Allocated only..."})
        Me.ActionCombo.Location = New System.Drawing.Point(3, 17)
        Me.ActionCombo.Name = "ActionCombo"
        Me.ActionCombo.Size = New System.Drawing.Size(483, 21)
        Me.ActionCombo.TabIndex = 0
        '
        'ButtonPanel
        '
        Me.ButtonPanel.AutoSize = True
        Me.ButtonPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonPanel.ColumnCount = 2
        Me.ButtonPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonPanel.Controls.Add(Me.OkButton, 0, 0)
        Me.ButtonPanel.Controls.Add(Me.CancelDialogButton, 1, 0)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonPanel.Location = New System.Drawing.Point(3, 409)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.RowCount = 1
        Me.ButtonPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonPanel.Size = New System.Drawing.Size(495, 57)
        Me.ButtonPanel.TabIndex = 4
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(74, 11)
        Me.OkButton.Margin = New System.Windows.Forms.Padding(10)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(99, 35)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'SearchForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(501, 469)
        Me.Controls.Add(Me.MainLayout)
        Me.Name = "SearchForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "File Selector"
        Me.MainLayout.ResumeLayout(False)
        Me.MainLayout.PerformLayout()
        Me.ScopeGroup.ResumeLayout(False)
        Me.MatchGroup.ResumeLayout(False)
        Me.FilterGroup.ResumeLayout(False)
        Me.ActionGroup.ResumeLayout(False)
        Me.ScopeOptions.ResumeLayout(False)
        Me.ScopeOptions.PerformLayout()
        Me.MatchOptions.ResumeLayout(False)
        Me.MatchOptions.PerformLayout()
        Me.FilterOptions.ResumeLayout(False)
        Me.ActionOptions.ResumeLayout(False)
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MainLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ScopeGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ScopeOptions As CellTable
    Friend WithEvents ScopeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents MatchGroup As System.Windows.Forms.GroupBox
    Friend WithEvents MatchOptions As CellTable
    Friend WithEvents MatchCombo As System.Windows.Forms.ComboBox
    Friend WithEvents MatchText As System.Windows.Forms.TextBox
    Friend WithEvents FilterGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FilterOptions As CellTable
    Friend WithEvents FilterCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ActionGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ActionOptions As CellTable
    Friend WithEvents ActionCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonPanel As CellTable
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelDialogButton As System.Windows.Forms.Button
    Friend WithEvents SizeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents NameText As System.Windows.Forms.TextBox
    Friend WithEvents PathModeCombo As System.Windows.Forms.ComboBox
End Class
