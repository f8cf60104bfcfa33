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
    Friend WithEvents ProgressTracker As ProgressLabel
    Friend WithEvents PrimaryProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents PrimaryLabel As System.Windows.Forms.Label
    Friend WithEvents SecondaryProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents SecondaryLabel As System.Windows.Forms.Label
    Friend WithEvents DetailSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents DatasetList As FileListPanel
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
    Friend WithEvents toolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents miTransfer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miTransferCancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miTransferDebugLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents miDestMountPointEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveImageDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents cmsPartition As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents miContainedDrives As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miChildrenDetails As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenImageDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmsDrive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents miPropertiesDrive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miEditDrive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miCloneDrive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsImage As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents miProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miBrowseImageVdev As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectImageDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents tlpCreateDestinationDirectory As CellTable
    Friend WithEvents lblCreateDestinationDirectory As System.Windows.Forms.Label
    Friend WithEvents pnlDestinationParameterAndGroup As System.Windows.Forms.Panel
    Friend WithEvents tlpDestinationParameterAndGroup As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents grpDestinationParameters As System.Windows.Forms.GroupBox
    Friend WithEvents tlpDestinationParameter As CellTable
    Friend WithEvents chkAllowDestinationOverwrite As System.Windows.Forms.CheckBox
    Friend WithEvents chkAllowDestinationErrased As System.Windows.Forms.CheckBox
    Friend WithEvents grpDestinationCipher As System.Windows.Forms.GroupBox
    Friend WithEvents grpDestinationContainer As System.Windows.Forms.GroupBox
    Friend WithEvents tlpContainer As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnSelectContainerFile As System.Windows.Forms.Button
    Friend WithEvents btnCreateContainerFile As System.Windows.Forms.Button
    Friend WithEvents lblContainer As System.Windows.Forms.Label
    Friend WithEvents grpDestinationHash As System.Windows.Forms.GroupBox
    Friend WithEvents tlpHash As CellTable
    Friend WithEvents lvHash As System.Windows.Forms.ListView
    Friend WithEvents FirstHashColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SecondHashColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnDestinationAddHash As System.Windows.Forms.Button
    Friend WithEvents btnDestinationRemoveHash As System.Windows.Forms.Button
    Friend WithEvents grpDestinationSiphonType As System.Windows.Forms.GroupBox
    Friend WithEvents cmbDestinationSiphonType As System.Windows.Forms.ComboBox
    Friend WithEvents grpDestinationApp As System.Windows.Forms.GroupBox
    Friend WithEvents tlpDestinationApp As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents chkDestinationUseUserThread As System.Windows.Forms.CheckBox
    Friend WithEvents btnCreateZpool As System.Windows.Forms.Button
    Friend WithEvents trbReservedSpace As System.Windows.Forms.ProgressBar
    Friend WithEvents lblReservedAmount As System.Windows.Forms.Label
    Friend WithEvents sp1 As System.Windows.Forms.Panel
    Friend WithEvents sp4 As System.Windows.Forms.Panel
    Friend WithEvents sp9 As System.Windows.Forms.Panel
    Friend WithEvents sp2 As System.Windows.Forms.Panel
    Friend WithEvents lblVirtualFactorMultiplyer As System.Windows.Forms.Label
    Friend WithEvents btnVirtualFactor As System.Windows.Forms.Button
    Friend WithEvents lblReadonlyEntries As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDirtyReadonlyAmount As System.Windows.Forms.Label
    Friend WithEvents sp5 As System.Windows.Forms.Panel
    Friend WithEvents cmbDestinationCipher As System.Windows.Forms.ComboBox

    Public Sub New()
        InitializeComponent()
        AddHandler btnDestinationAddHash.Click, Sub() ImportEntries(Matcher.ImportMode.File)
        ' The check images, in the order of Catalog.CheckStateValue.
        For Each state As VisualStyles.CheckBoxState In {VisualStyles.CheckBoxState.UncheckedNormal, VisualStyles.CheckBoxState.CheckedNormal, VisualStyles.CheckBoxState.MixedNormal}
            Dim image As New Bitmap(16, 16)
            Using g As Graphics = Graphics.FromImage(image)
                CheckBoxRenderer.DrawCheckBox(g, New Point(1, 1), state)
            End Using
            IconList.Images.Add(image)
        Next
    End Sub

    ''' <summary>
    ''' Restores the checked datasets: the options dialog gives the job, ExtractAll runs it on its
    ''' own thread, and the progress page follows it until it is finished.
    ''' </summary>
    Private Sub OnSaveClick(sender As Object, e As EventArgs) Handles SaveMenuItem.Click
        Using dlg As New RestoreOptionsDialog
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim job As ArchiveWriter.ExtractJob = dlg.Job
            For Each item As Catalog.ArchiveItem In Catalog.Archives
                If item.GetCheckState() <> Catalog.CheckStateValue.Unchecked Then
                    job.Items.Add(item)
                    job.TotalBytes += item.GetSize()
                End If
            Next
            job.ProgressReporter = New ProgressHelper.ProgressTracker(SaveMenuItem.Text, Catalog.PoolDisks)
            ArchiveWriter.CurrentJob = job
        End Using
        Call New Threading.Thread(AddressOf ArchiveWriter.ExtractAll) With {.IsBackground = True}.Start()
        ShowPage(AuditJob)
        UpdateTimer.Start()
    End Sub

    ''' <summary>
    ''' Opens the search, which checks or unchecks the files it finds; the window then shows the
    ''' new states and total.
    ''' </summary>
    Private Sub OnSearchClick(sender As Object, e As EventArgs) Handles SkipButton.Click
        Using dlg As New SearchForm
            dlg.ShowDialog(Me)
        End Using
        UpdateTotalSize()
        SyncCheckStates()
    End Sub

    Private Sub OnAbortRestoreClick(sender As Object, e As EventArgs) Handles AbortButton.Click
        ArchiveWriter.CurrentJob.CancelRequested = True
    End Sub

    ''' <summary>
    ''' Shows a message on the window's thread; the restore thread calls it through Invoke.
    ''' </summary>
    Friend ReadOnly ShowErrorMessage As Action(Of String) = Sub(text As String) MessageBox.Show(Me, text, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)

    ''' <summary>
    ''' Fills a tree node from an item: its name, the item in Tag and its check image. A node whose
    ''' item has children gets one empty child, so the tree shows it as expandable and
    ''' BeforeExpand builds the real children.
    ''' </summary>
    Private Sub FillTreeNode(ByVal node As TreeNode, ByVal item As Catalog.ArchiveItem)
        node.Text = item.GetDisplayName()
        node.Tag = item
        node.StateImageIndex = item.GetCheckState()
        node.Nodes.Clear()
        If item.GetChildItems().Any() Then node.Nodes.Add(New TreeNode())
    End Sub

    ''' <summary>
    ''' Shows one page of the window and hides the others.
    ''' </summary>
    Private Sub ShowPage(ByVal page As CellTable)
        For Each other As Control In New Control() {Job, SourceJob, AuditJob, tlpCreateDestinationDirectory, VerifyJob}
            other.Visible = other Is page
        Next
        page.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Brings the folder tree and the file checkboxes in line with the check states.
    ''' </summary>
    Private Sub SyncCheckStates()
        RefreshCheckImages()
    End Sub

    ''' <summary>
    ''' Saving is offered only while something is selected.
    ''' </summary>
    Private Sub UpdateSaveMenuItemEnabled()
        GetSaveMenuItem().Enabled = _totalBytes > 0
    End Sub

    Friend Function GetDatasetList() As FileListPanel
        Return DatasetList
    End Function

    Friend Function GetFolderTree() As System.Windows.Forms.TreeView
        Return FolderTree
    End Function

    Friend Function GetItemList() As System.Windows.Forms.ListView
        Return ItemList
    End Function

    Friend Function GetSecondaryLabel() As System.Windows.Forms.Label
        Return SecondaryLabel
    End Function

    Friend Function GetEtaLabel() As System.Windows.Forms.Label
        Return EtaLabel
    End Function

    Friend Function GetOverallProgress() As System.Windows.Forms.ProgressBar
        Return OverallProgress
    End Function

    Friend Function GetToolTip() As System.Windows.Forms.ToolTip
        Return ToolTip
    End Function

    Friend Function GetSpeedLabel() As System.Windows.Forms.Label
        Return SpeedLabel
    End Function

    Friend Function GetSearchProgress() As System.Windows.Forms.ProgressBar
        Return trbReservedSpace
    End Function

    Friend Function GetSearchRatioLabel() As System.Windows.Forms.Label
        Return lblReservedAmount
    End Function

    Friend Function GetFileProgress() As System.Windows.Forms.ProgressBar
        Return FileProgress
    End Function

    Friend Function GetTimeLabel() As System.Windows.Forms.Label
        Return TimeLabel
    End Function

    Friend Function GetPrimaryProgress() As System.Windows.Forms.ProgressBar
        Return PrimaryProgress
    End Function

    Friend Function GetNamingProgress() As System.Windows.Forms.ProgressBar
        Return lblReadonlyEntries
    End Function

    Friend Function GetNamingRatioLabel() As System.Windows.Forms.Label
        Return lblDirtyReadonlyAmount
    End Function

    Friend Function GetSecondaryProgress() As System.Windows.Forms.ProgressBar
        Return SecondaryProgress
    End Function

    Friend Function GetElapsedLabel() As System.Windows.Forms.Label
        Return ElapsedLabel
    End Function

    Friend Function GetSaveMenuItem() As System.Windows.Forms.ToolStripMenuItem
        Return SaveMenuItem
    End Function

    Friend Function GetCancelButton() As System.Windows.Forms.Button
        Return CancelActionButton
    End Function

    Friend Function GetContextMenu() As System.Windows.Forms.ContextMenuStrip
        Return MainContextMenu
    End Function

    Friend Function GetSaveDialog() As System.Windows.Forms.SaveFileDialog
        Return SaveDialog
    End Function

    Friend Function GetRetryButton() As System.Windows.Forms.Button
        Return RetryButton
    End Function

    Friend Function GetRateLabel() As System.Windows.Forms.Label
        Return RateLabel
    End Function

    Friend Function GetTotalLabel() As System.Windows.Forms.Label
        Return TotalLabel
    End Function

    Friend Function GetIncludeUnnamedCheckBox() As System.Windows.Forms.CheckBox
        Return chkAllowDestinationOverwrite
    End Function

    Friend Function GetIgnoreChecksumErrorsCheckBox() As System.Windows.Forms.CheckBox
        Return chkAllowDestinationErrased
    End Function

    Friend Function GetIncludeListView() As System.Windows.Forms.ListView
        Return lvHash
    End Function

    Friend Function GetCheckMenuItem() As System.Windows.Forms.ToolStripMenuItem
        Return miProperties
    End Function

    Friend Function GetUncheckMenuItem() As System.Windows.Forms.ToolStripMenuItem
        Return miBrowseImageVdev
    End Function

    ''' <summary>
    ''' Child nodes are rebuilt from the ArchiveItem in the node's Tag on every expand, so each
    ''' node's Tag must hold an ArchiveItem.
    ''' </summary>
    Private Sub OnFolderTreeBeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles FolderTree.BeforeExpand
        Dim item As Catalog.ArchiveItem = CType(e.Node.Tag, Catalog.ArchiveItem)
        ' Clearing first keeps repeated expansion from duplicating children and drops whatever
        ' nodes were there before.
        e.Node.Nodes.Clear()
        For Each child As Catalog.ArchiveItem In item.GetChildItems()
            Dim node As New System.Windows.Forms.TreeNode()
            FillTreeNode(node, child)
            e.Node.Nodes.Add(node)
        Next
    End Sub

    Private Sub OnUpdateTimerTick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        _transferManager.ShowTransferRate(DetailLabel, Nothing)
        ' All job fields below are read while holding the job's lock, so they match each other as
        ' long as the writer takes the same lock.
        SyncLock ArchiveWriter.CurrentJob
            With ArchiveWriter.CurrentJob
                Dim bar As System.Windows.Forms.ProgressBar = TotalProgress
                ' Double division keeps the fraction, for example 250 of 1000 bytes gives 0.25.
                ' A job with no bytes yet counts as 0.
                Dim fraction As Double = If(.TotalBytes = 0, 0, .ProgressBytes / .TotalBytes)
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
                .ProgressReporter.Report(.ProgressBytes, .TotalBytes, String.Empty)

                Dim target As System.Windows.Forms.Label = StatusText
                Dim newText As String = .Label
                If target.Text <> newText Then
                    target.Text = newText
                End If

                Dim mode As String = String.Empty
                ' Every ConflictPolicy value must have a case here, because any other value
                ' throws. A new policy needs its own text added.
                Select Case ArchiveWriter.CurrentJob.ExistingAction
                    Case RestoreOptionsDialog.ConflictPolicy.Overwrite
                        mode = StringTable.bea(2078635988)
                    Case RestoreOptionsDialog.ConflictPolicy.Skip
                        mode = StringTable.bea(2078635829)
                    Case RestoreOptionsDialog.ConflictPolicy.Rename
                        mode = StringTable.bea(2078635795)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException()
                End Select
                ' This joins the conflict text and the merge text into one mode string.
                mode &= StringTable.bea(2078635901)
                ' Every MergeMode value must have a case here, because any other value throws.
                Select Case ArchiveWriter.CurrentJob.Output
                    Case RestoreOptionsDialog.MergeMode.SeparateObjectSets
                        mode &= StringTable.bea(2078635860)
                    Case RestoreOptionsDialog.MergeMode.MergeObjectSets
                        mode &= StringTable.bea(2078635881)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException()
                End Select

                target = SummaryLabel
                ' The summary shows bytes copied, total bytes and the chosen modes in one line.
                newText = StringTable.bea(2078634162) & Formatter.FormatSize(.ProgressBytes) & StringTable.bea(2078608234) & Formatter.FormatSize(.TotalBytes) & StringTable.bea(2078619174) & mode
                If target.Text <> newText Then
                    target.Text = newText
                End If

                ' Stopping UpdateTimer inside this handler makes the finish steps run on only one
                ' tick.
                If .Finished Then
                    .ProgressReporter.Complete()
                    LogWriter.StopRefresh()
                    UpdateTimer.Stop()
                    ShowPage(SourceJob)
                    ' The form closes itself only when Utilities.CurrentState is nonzero.
                    ' Otherwise it stays open showing the final figures.
                    If Utilities.CurrentState <> Utilities.LoadState.Inactive Then
                        Close()
                    End If
                End If
            End With
        End SyncLock
    End Sub
End Class
