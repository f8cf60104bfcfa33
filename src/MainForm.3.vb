Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents Job As CellTable
    Friend WithEvents Session As CopySession
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents SourceJob As CellTable
    Friend WithEvents MainSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents FolderTree As System.Windows.Forms.TreeView
    Friend WithEvents ItemList As System.Windows.Forms.ListView
    Friend WithEvents IconList As System.Windows.Forms.ImageList
    Friend WithEvents TargetJob As CellTable
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents OverallProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents RefreshTimer As System.Windows.Forms.Timer
    Friend WithEvents FileProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents FileLabel As System.Windows.Forms.Label
    Friend WithEvents SizeLabel As System.Windows.Forms.Label
    Friend WithEvents SpeedLabel As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents PrimaryJob As CellTable
    Friend WithEvents PauseButton As System.Windows.Forms.Button
    Friend WithEvents FolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ProgressTracker As ProgressTracker
    Friend WithEvents PrimaryProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents PrimaryLabel As System.Windows.Forms.Label
    Friend WithEvents SecondaryProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents SecondaryLabel As System.Windows.Forms.Label
    Friend WithEvents DetailSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents FileListView As FileListPanel
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SizeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DateColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents PathColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents BackupJob As CellTable
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents CancelActionButton As System.Windows.Forms.Button
    Friend WithEvents MainContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OpenMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SelectColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ErrorColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents RetryButton As System.Windows.Forms.Button
    Friend WithEvents SkipButton As System.Windows.Forms.Button
    Friend WithEvents ProgressColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents TargetColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SelectAllMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeselectMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CountColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents TotalLabel As System.Windows.Forms.Label
    Friend WithEvents RateLabel As System.Windows.Forms.Label
    Friend WithEvents OptionsButton As System.Windows.Forms.Button
    Friend WithEvents EtaLabel As System.Windows.Forms.Label
    Friend WithEvents ElapsedLabel As System.Windows.Forms.Label
    Friend WithEvents MinimizeButton As System.Windows.Forms.Button
    Friend WithEvents DetailsButton As System.Windows.Forms.Button
    Friend WithEvents RecoveryJob As CellTable
    Friend WithEvents HelpActionButton As System.Windows.Forms.Button
    Friend WithEvents VerifyJob As CellTable
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents LogPage As System.Windows.Forms.TabPage
    Friend WithEvents SummaryPage As System.Windows.Forms.TabPage
    Friend WithEvents Reporter As StatusPanel
    Friend WithEvents AuditJob As CellTable
    Friend WithEvents SummaryLabel As System.Windows.Forms.Label
    Friend WithEvents DetailLabel As System.Windows.Forms.Label
    Friend WithEvents TotalProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents AbortButton As System.Windows.Forms.Button
    Friend WithEvents LogWriter As StatusPanel
    Friend WithEvents UpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents StatusText As System.Windows.Forms.Label
    Friend WithEvents FooterLabel As System.Windows.Forms.Label

    ''' <summary>
    ''' Child nodes are rebuilt from the ArchiveItem in the node's Tag on every expand, so each
    ''' node's Tag must hold an ArchiveItem.
    ''' </summary>
    Private Sub OnFolderTreeBeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles FolderTree.BeforeExpand
        Dim item As Catalog.ArchiveItem = CType(e.Node.Tag, Catalog.ArchiveItem)
        ' Clearing first keeps repeated expansion from duplicating children and drops whatever
        ' nodes were there before.
        e.Node.Nodes.Clear()
        For Each child As Catalog.ArchiveItem In item.cuc()
            Dim node As New System.Windows.Forms.TreeNode()
            bng(node, child)
            e.Node.Nodes.Add(node)
        Next
    End Sub

    Private Sub OnUpdateTimerTick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        _transferManager.dlm(DetailLabel, Nothing)
        ' All job fields below are read while holding the job's lock, so they match each other as
        ' long as the writer takes the same lock.
        SyncLock ArchiveWriter.CurrentJob
            With ArchiveWriter.CurrentJob
                Dim bar As System.Windows.Forms.ProgressBar = TotalProgress
                ' Double division keeps the fraction, for example 250 of 1000 bytes gives 0.25.
                Dim fraction As Double = .ProgressBytes / .TotalBytes
                Dim tip As System.Windows.Forms.ToolTip = ToolTip
                ' Scales the fraction into the bar's range, for example Minimum 0, Maximum 100 and
                ' 0.25 give 25. It is clamped below because ProgressBar.Value throws when set
                ' outside Minimum..Maximum, which happens if progress runs past the total.
                Dim value As Integer = CInt((bar.Maximum - bar.Minimum) * fraction + bar.Minimum)
                If value > bar.Maximum Then
                    value = bar.Maximum
                End If
                If value < bar.Minimum Then
                    value = bar.Minimum
                End If
                ' Assigning only on change avoids a redraw on every tick. The tooltip and labels
                ' below follow the same rule.
                If bar.Value <> value Then
                    bar.Value = value
                End If
                If tip IsNot Nothing Then
                    ' The tooltip shows the same fraction as a percentage.
                    Dim tipText As String = (fraction * 100).ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                    If tip.GetToolTip(bar) <> tipText Then
                        tip.SetToolTip(bar, tipText)
                    End If
                End If
                .Options.eng(.ProgressBytes, .TotalBytes, String.Empty)

                Dim target As System.Windows.Forms.Label = StatusText
                Dim newText As String = .Label
                If target.Text <> newText Then
                    target.Text = newText
                End If

                Dim mode As String = String.Empty
                ' Every ConflictPolicy value must have a case here, because any other value
                ' throws. A new policy needs its own text added.
                Select Case ArchiveWriter.CurrentJob.ExistingAction
                    Case FormTwoType.ConflictPolicy.Overwrite
                        mode = StringTable.bea(2078635988)
                    Case FormTwoType.ConflictPolicy.Skip
                        mode = StringTable.bea(2078635829)
                    Case FormTwoType.ConflictPolicy.Rename
                        mode = StringTable.bea(2078635795)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException()
                End Select
                ' This joins the conflict text and the merge text into one mode string.
                mode &= StringTable.bea(2078635901)
                ' Every MergeMode value must have a case here, because any other value throws.
                Select Case ArchiveWriter.CurrentJob.Output
                    Case FormTwoType.MergeMode.SeparateObjectSets
                        mode &= StringTable.bea(2078635860)
                    Case FormTwoType.MergeMode.MergeObjectSets
                        mode &= StringTable.bea(2078635881)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException()
                End Select

                target = SummaryLabel
                ' The summary shows bytes copied, total bytes and the chosen modes in one line.
                newText = StringTable.bea(2078634162) & Formatter.cmf(.ProgressBytes) & StringTable.bea(2078608234) & Formatter.cmf(.TotalBytes) & StringTable.bea(2078619174) & mode
                If target.Text <> newText Then
                    target.Text = newText
                End If

                ' Stopping UpdateTimer inside this handler makes the finish steps run on only one
                ' tick.
                If .Finished Then
                    .Options.enh()
                    LogWriter.StopRefresh()
                    UpdateTimer.Stop()
                    bnd(SourceJob)
                    ' The form closes itself only when Utilities.CurrentState is nonzero.
                    ' Otherwise it stays open showing the final figures.
                    If Utilities.CurrentState <> 0 Then
                        Close()
                    End If
                End If
            End With
        End SyncLock
    End Sub
End Class
