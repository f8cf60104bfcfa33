Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Methods
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


    ' Update the checkbox state of this node and all child nodes
    Private Sub UpdateNodeCheckStates(ByVal treeNode As TreeNode)
        ' A node without a Tag is skipped together with its whole subtree.
        If treeNode.Tag Is Nothing Then Return
        Dim item As Catalog.ArchiveItem = CType(treeNode.Tag, Catalog.ArchiveItem)
        ' The state image index is the item's check state value, so the image list order must
        ' follow CheckStateValue.
        treeNode.StateImageIndex = item.GetCheckState()
        For Each childNode As TreeNode In treeNode.Nodes
            UpdateNodeCheckStates(childNode)
        Next
    End Sub

    Private Sub OnNodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FolderTree.NodeMouseClick
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF1tgSY", New Object() {Me, sender, e})
    End Sub

    Private Sub UpdateTotalSize()
        _totalBytes = 0

        For itemIndex As Integer = 0 To Catalog.Archives.Count - 1
            Dim item As Catalog.ArchiveItem = Catalog.Archives(itemIndex)
            _totalBytes += item.GetSize()
        Next
        ' A zero total gets its own text instead of a formatted size. _totalBytes also decides
        ' whether the save menu item is enabled.
        If _totalBytes = 0 Then
            GetSecondaryLabel().Text = StringTable.bea(2078607678)
        Else
            GetSecondaryLabel().Text = String.Format(StringTable.bea(2078607654), Formatter.FormatSize(_totalBytes))
        End If
        GetItemList().Refresh()
        UpdateSaveMenuItemEnabled()

    End Sub

    Private Sub RefreshProgressBars(ByVal sender As Object, ByVal e As EventArgs) Handles RefreshTimer.Tick
        _transferManager.ShowTransferRate(GetEtaLabel(), Nothing)
        Dim overallRatio As Double
        Dim fileRatio As Double
        Dim primaryRatio As Double
        Dim verifiedRatio As Double
        Dim repairedRatio As Double
        Dim bar As ProgressBar
        Dim barRatio As Double
        Dim tip As ToolTip
        Dim barValue As Integer
        Dim percent As Double
        Dim tipText As String
        Dim textLabel As Label
        Dim labelText As String
        Dim copiedSizes As List(Of Long) = Progress.DiskBytesRead
        Dim index As Integer
        Dim totalSize As Long
        Dim relCopied As Double = 1.0
        Dim ratio As Double
        Dim copiedSize As Long

        ' Overall copy ratio is the smallest copied/total fraction over all items, so the bar
        ' shows the slowest item. If the per-item list and Catalog.PoolDisks differ in length, the ratio
        ' is 0 and the bar below keeps its previous value. Two empty lists leave the ratio at 1.0.
        If copiedSizes.Count <> Catalog.PoolDisks.Count Then
            ratio = 0.0
        Else
            For index = 0 To copiedSizes.Count - 1
                copiedSize = copiedSizes(index)
                totalSize = Catalog.PoolDisks(index).UncompressedSize()
                ' A positive AppSettings.DiskCapGiB caps each item's total at that many GiB (1073741824
                ' bytes each). With DiskCapGiB = 2, a 5 GiB item counts as complete once 2147483648 bytes
                ' are copied.
                If AppSettings.DiskCapGiB > 0 Then
                    totalSize = Math.Min(totalSize, AppSettings.DiskCapGiB * 1073741824L)
                End If
                ' An item whose copied size has reached its total never lowers the minimum, so
                ' finished items do not hold the bar back.
                If copiedSize < totalSize Then
                    relCopied = Math.Min(relCopied, copiedSize / totalSize)
                End If
            Next
            ratio = relCopied
        End If
        overallRatio = ratio
        ' Bars and labels are only touched for a positive ratio. A zero ratio, including a length
        ' mismatch, leaves the last shown value in place.
        If overallRatio > 0.0 Then
            bar = GetOverallProgress()
            tip = GetToolTip()
            barRatio = overallRatio
            ' Maps the ratio onto the bar's range. With Minimum 0, Maximum 1000 and ratio 0.25
            ' this gives 250; values outside the range are clamped, and Value is only written when
            ' it changes, so the bar is not redrawn on every tick.
            barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
            If barValue > bar.Maximum Then barValue = bar.Maximum
            If barValue < bar.Minimum Then barValue = bar.Minimum
            If bar.Value <> barValue Then bar.Value = barValue
            If tip IsNot Nothing Then
                percent = barRatio * 100.0
                tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
            End If
            textLabel = GetSpeedLabel()
            labelText = overallRatio.ToString(StringTable.bea(2078607625))
            If textLabel.Text <> labelText Then textLabel.Text = labelText
        End If

        ' Same minimum-fraction rule as above, applied to Progress.DiskBytesSearched for the second bar.
        ' relCopied must be reset to 1.0 first, or the first pass's minimum would carry over.
        copiedSizes = Progress.DiskBytesSearched
        relCopied = 1.0
        If copiedSizes.Count <> Catalog.PoolDisks.Count Then
            ratio = 0.0
        Else
            For index = 0 To copiedSizes.Count - 1
                copiedSize = copiedSizes(index)
                totalSize = Catalog.PoolDisks(index).UncompressedSize()
                If AppSettings.DiskCapGiB > 0 Then
                    totalSize = Math.Min(totalSize, AppSettings.DiskCapGiB * 1073741824L)
                End If
                If copiedSize < totalSize Then
                    relCopied = Math.Min(relCopied, copiedSize / totalSize)
                End If
            Next
            ratio = relCopied
        End If
        fileRatio = ratio
        If fileRatio > 0.0 Then
            bar = GetSearchProgress()
            tip = GetToolTip()
            barRatio = fileRatio
            barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
            If barValue > bar.Maximum Then barValue = bar.Maximum
            If barValue < bar.Minimum Then barValue = bar.Minimum
            If bar.Value <> barValue Then bar.Value = barValue
            If tip IsNot Nothing Then
                percent = barRatio * 100.0
                tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
            End If
            textLabel = GetSearchRatioLabel()
            labelText = fileRatio.ToString(StringTable.bea(2078607625))
            If textLabel.Text <> labelText Then textLabel.Text = labelText
        End If

        ' Runs only when both copy ratios are exactly 1.0. The file bar is filled when Catalog.NamedChunkCount
        ' is positive; otherwise it switches to marquee style.
        If overallRatio = 1.0 AndAlso fileRatio = 1.0 Then
            If Catalog.NamedChunkCount > 0 Then
                GetFileProgress().Style = ProgressBarStyle.Continuous
                bar = GetFileProgress()
                tip = GetToolTip()
                barRatio = 1.0
                barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
                If barValue > bar.Maximum Then barValue = bar.Maximum
                If barValue < bar.Minimum Then barValue = bar.Minimum
                If bar.Value <> barValue Then bar.Value = barValue
                If tip IsNot Nothing Then
                    percent = barRatio * 100.0
                    tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                    If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
                End If
                textLabel = GetTimeLabel()
                labelText = StringTable.bea(2078607618)
                If textLabel.Text <> labelText Then textLabel.Text = labelText
            Else
                GetFileProgress().Style = ProgressBarStyle.Marquee
                textLabel = GetTimeLabel()
                labelText = StringTable.bea(2078607741)
                If textLabel.Text <> labelText Then textLabel.Text = labelText
            End If
        End If

        ' Guarded only on the numerator. The ratio is ObjectSlotsScanned / ObjectSlotsFound as a Double.
        If Progress.ObjectSlotsScanned > 0 Then
            primaryRatio = Progress.ObjectSlotsScanned / Progress.ObjectSlotsFound
            bar = GetPrimaryProgress()
            tip = GetToolTip()
            barRatio = primaryRatio
            barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
            If barValue > bar.Maximum Then barValue = bar.Maximum
            If barValue < bar.Minimum Then barValue = bar.Minimum
            If bar.Value <> barValue Then bar.Value = barValue
            If tip IsNot Nothing Then
                percent = barRatio * 100.0
                tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
            End If
        End If
        ' Both counts must be positive before dividing NamedChunkCount by NamingChunkTotal.
        If Catalog.NamedChunkCount > 0 AndAlso Progress.NamingChunkTotal > 0 Then
            verifiedRatio = Catalog.NamedChunkCount / Progress.NamingChunkTotal
            bar = GetNamingProgress()
            tip = GetToolTip()
            barRatio = verifiedRatio
            barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
            If barValue > bar.Maximum Then barValue = bar.Maximum
            If barValue < bar.Minimum Then barValue = bar.Minimum
            If bar.Value <> barValue Then bar.Value = barValue
            If tip IsNot Nothing Then
                percent = barRatio * 100.0
                tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
            End If
            textLabel = GetNamingRatioLabel()
            labelText = verifiedRatio.ToString(StringTable.bea(2078607625))
            If textLabel.Text <> labelText Then textLabel.Text = labelText
        End If

        If Progress.ObjectSetsScanned > 0 Then
            repairedRatio = Progress.ObjectSetsScanned / Progress.ObjectSetsFound
            bar = GetSecondaryProgress()
            tip = GetToolTip()
            barRatio = repairedRatio
            barValue = CInt((bar.Maximum - bar.Minimum) * barRatio + bar.Minimum)
            If barValue > bar.Maximum Then barValue = bar.Maximum
            If barValue < bar.Minimum Then barValue = bar.Minimum
            If bar.Value <> barValue Then bar.Value = barValue
            If tip IsNot Nothing Then
                percent = barRatio * 100.0
                tipText = percent.ToString(StringTable.bea(2078615176)) & StringTable.bea(2078615169)
                If tip.GetToolTip(bar) <> tipText Then tip.SetToolTip(bar, tipText)
            End If
            textLabel = GetElapsedLabel()
            labelText = repairedRatio.ToString(StringTable.bea(2078607625))
            If textLabel.Text <> labelText Then textLabel.Text = labelText
        End If

    End Sub

    Private Sub OnFormShown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoFX4c3+", New Object() {Me, sender, e})
    End Sub

    Private Sub OnCheckAllButtonClick() Handles PauseButton.Click
        ' Every entry is set to Checked before the list refresh and total recomputation.
        For itemIndex As Integer = 0 To Catalog.Archives.Count - 1
            Dim item As Catalog.ArchiveItem = Catalog.Archives(itemIndex)
            item.SetCheckState(Catalog.CheckStateValue.Checked, False)
        Next
        GetDatasetList().Refresh()

        UpdateTotalSize()
        SyncCheckStates()
    End Sub

    Private Sub OnUncheckAllButtonClick() Handles MinimizeButton.Click
        ' Every entry is set to Unchecked before the list refresh and total recomputation.
        For itemIndex As Integer = 0 To Catalog.Archives.Count - 1
            Dim item As Catalog.ArchiveItem = Catalog.Archives(itemIndex)
            item.SetCheckState(Catalog.CheckStateValue.Unchecked, False)
        Next
        GetDatasetList().Refresh()

        UpdateTotalSize()
        SyncCheckStates()
    End Sub

    Private Sub OnDatasetSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DatasetList.SelectedIndexChanged
        ' EndUpdate sits in Finally so the early Return on no selection still ends the update.
        ' Tree and item list are cleared first, so no selection leaves both empty. Only the first
        ' selected row is shown.
        GetFolderTree().BeginUpdate()
        Try
            GetFolderTree().Nodes.Clear()
            GetItemList().Items.Clear()

            If GetDatasetList().SelectedIndices.Count = 0 Then Return

            Dim entry As CacheEntry = CType(GetDatasetList().Items(GetDatasetList().SelectedIndices(0)).Tag, CacheEntry)
            Dim rootNode As New TreeNode
            FillTreeNode(rootNode, entry.GetPrimary())

            GetFolderTree().Nodes.Add(rootNode)
            rootNode.Expand()
        Finally
            GetFolderTree().EndUpdate()
        End Try

    End Sub

    Private Sub OnListItemMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DatasetList.MouseDown
        If e.Button = MouseButtons.Left Then

            Dim hitInfo As ListViewHitTestInfo = GetDatasetList().HitTest(e.Location)
            ' Only a left click on the state image toggles the check state; clicks elsewhere on
            ' the row do nothing here.
            If hitInfo.Item IsNot Nothing AndAlso hitInfo.Location = ListViewHitTestLocations.StateImage Then

                Dim listItem As ListViewItem = hitInfo.Item

                Dim item As Catalog.ArchiveItem = CType(listItem.Tag, Catalog.ArchiveItem)
                ' Checked becomes Unchecked; Unchecked and Indeterminate both become Checked. Any other state throws.
                Select Case item.GetCheckState()
                    Case Catalog.CheckStateValue.Checked
                        item.SetCheckState(Catalog.CheckStateValue.Unchecked, True)
                    Case Catalog.CheckStateValue.Unchecked, Catalog.CheckStateValue.Indeterminate
                        item.SetCheckState(Catalog.CheckStateValue.Checked, True)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException
                End Select
                listItem.StateImageIndex = item.GetCheckState()

                ' The folder tree shows the selected entry only, so it is refreshed only when the
                ' clicked row is selected.
                If listItem.Selected AndAlso GetFolderTree().Nodes.Count > 0 Then UpdateNodeCheckStates(GetFolderTree().Nodes(0))

                UpdateTotalSize()
                SyncCheckStates()
                GetDatasetList().Refresh()
            End If
        End If
    End Sub

    Private Sub OnEditTrackersClick(ByVal sender As Object, ByVal e As EventArgs) Handles miDestMountPointEdit.Click
        Using dlg As NameListDialog = New NameListDialog
            dlg.Text = StringTable.bea(2078608033)
            ' The dialog gets the defaults plus the current list. The current list is replaced,
            ' and OnTrackersChanged run, only on OK; a cancel leaves it as it was.
            dlg.DefaultNames.AddRange(_defaultTrackers)
            dlg.EditedNames.AddRange(_trackerList)
            If dlg.ShowDialog() = DialogResult.OK Then
                _trackerList.Clear()
                _trackerList.AddRange(dlg.EditedNames)
                OnTrackersChanged()
            End If
        End Using

        GetDatasetList().Refresh()
    End Sub

    Private Sub OnTrackersChanged()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gu$uG&)#\8", New Object() {Me})
    End Sub

    Private Sub OnBeforeSaveMenuOpening(ByVal sender As Object, ByVal e As EventArgs) Handles CancelActionButton.Click
        ' Saving is offered only when the summed size is positive.
        GetSaveMenuItem().Enabled = _totalBytes > 0
        Utilities.ShowMenuBelow(GetCancelButton(), GetContextMenu())
    End Sub


    Private Sub WriteNodeReport(ByVal file As IO.StreamWriter, ByVal datasetName As String, ByVal datasetTxg As ULong, ByVal node As Catalog.CatalogNode, ByVal relPath As String, ByVal checkedOnly As Boolean)
        ' Each level prefixes a separator, so paths of top-level entries start with the separator
        ' character.
        Dim nodePath As String = relPath & System.IO.Path.DirectorySeparatorChar & node.GetDisplayName()

        ' Subfolders are written before the folder's own files, depth first. For the checked-only
        ' export, subfolders in Unchecked state are skipped with their whole subtree, and files only
        ' where IsFileChecked is true.
        For i As Integer = 0 To node.Children.Count - 1
            If Not checkedOnly OrElse node.Children(i).GetCheckState() <> Catalog.CheckStateValue.Unchecked Then WriteNodeReport(file, datasetName, datasetTxg, node.Children(i), nodePath, checkedOnly)
        Next
        For index = 0 To node.RecordIds.Count - 1
            If Not checkedOnly OrElse node.IsFileChecked(index) Then
                Dim obj As CacheRecord = CacheRecord.Pool(node.RecordIds(index))
                Dim objSize As Long = obj.FileLength
                Dim objModifDate As ULong = obj.ModifiedTicks
                Dim objCreationTicks As ULong = obj.CreationTicks
                Dim objBirthTxg As Integer = obj.Slot
                ' ModifiedTicks and CreationTicks are read as tick counts for the two dates written in the
                ' line.
                Dim modifDate As DateTime = New DateTime(CLng(objModifDate))
                Dim creationDate As DateTime = New DateTime(CLng(objCreationTicks))
                file.WriteLine(StringTable.bea(2078608097), node.RecordIds(index), datasetName, nodePath, node.FileNameAt(index), objSize, modifDate.ToString(StringTable.bea(2078605855)), creationDate.ToString(StringTable.bea(2078605855)), objBirthTxg, datasetTxg)
            End If
        Next
    End Sub

    Private Sub ExportReport(ByVal checkedOnly As Boolean)
        If GetSaveDialog().ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim file As IO.StreamWriter
            Try
                ' The file is created new or overwritten, as UTF-8. If it cannot be opened, an
                ' error is shown and nothing is written.
                file = New System.IO.StreamWriter(GetSaveDialog().FileName, False, System.Text.Encoding.UTF8)
            Catch
                MessageBox.Show(Me, StringTable.bea(2078607927), StringTable.bea(2078621656), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            ' Header line first, then one recursive pass per row of the file list, in list order.
            ' The file is closed even when writing fails.
            Try
                file.WriteLine(StringTable.bea(2078607891))
                For listIdx As Integer = 0 To GetDatasetList().Items.Count - 1
                    Dim dataset = DirectCast(GetDatasetList().Items(listIdx).Tag, CacheEntry)
                    Dim datasetPath As String = dataset.GetDisplayName()
                    WriteNodeReport(file, datasetPath, dataset.Meta.Txg, dataset.GetPrimary(), String.Empty, checkedOnly)
                Next
            Finally
                file.Close()
            End Try
        End If
    End Sub


    Private Sub OnExportAllClick(ByVal sender As Object, ByVal e As EventArgs) Handles miTransferCancel.Click
        ExportReport(False)
    End Sub

    Private Sub OnExportCheckedClick(ByVal sender As Object, ByVal e As EventArgs) Handles miTransferDebugLog.Click
        ExportReport(True)
    End Sub


    Private Sub OnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQA'%ttB", New Object() {Me, sender, e})
    End Sub

    Private Sub OnSearchKeyPress(ByVal sender As Object, ByVal e As Windows.Forms.KeyPressEventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEkh4[2", New Object() {Me, sender, e})
    End Sub

    Private Sub OnAbortClick(ByVal sender As Object, ByVal e As EventArgs) Handles RetryButton.Click
        ' Sets the Catalog.AbortRequested flag and disables the retry button.
        DiagnosticLogger.LogMessage(StringTable.bea(2078607939), Nothing, Nothing)
        GetRetryButton().Enabled = False
        Catalog.AbortRequested = True
    End Sub

    Private Sub OnOptionsClick(ByVal sender As Object, ByVal e As EventArgs) Handles OptionsButton.Click
        Using dlg As OptionsDialog = New OptionsDialog
            dlg.ShowDialog()
        End Using
        ' The refresh is wrapped in BeginUpdate/EndUpdate so option changes redraw the list once.
        GetDatasetList().BeginUpdate()
        GetDatasetList().Refresh()
        GetDatasetList().EndUpdate()

        SyncCheckStates()
    End Sub

    Private Sub OnItemDoubleClick()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF3n`62", New Object() {Me})
    End Sub

    Private Sub OnItemActivate()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF,h^mL", New Object() {Me})
    End Sub

    Private Sub OnSelectAllClick()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQAG1kT9", New Object() {Me})
    End Sub

    Private Sub OnClearSelectionClick()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQAc.Ue[", New Object() {Me})
    End Sub

    Private Sub ReloadItemsView()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEZJ!r2", New Object() {Me})
    End Sub

    Private Sub OnRetrieveVirtualItem(ByVal sender As Object, ByVal e As RetrieveVirtualItemEventArgs) Handles DatasetList.RetrieveVirtualItem
        ' Virtual mode: a new item is built on each request from Catalog.Archives at the requested
        ' index. The sub-item order must match the column order, and Tag carries the entry for the
        ' click, selection and export handlers.
        Dim listItem As New ListViewItem
        e.Item = listItem
        Dim entry As CacheEntry = Catalog.Archives(e.ItemIndex)
        listItem.Tag = entry
        listItem.Text = entry.Meta.Txg.ToString(StringTable.bea(2078617569))
        listItem.SubItems.Add(entry.GetDisplayName())
        listItem.SubItems.Add(entry.GetPrimary().FolderCount.ToString())
        listItem.SubItems.Add(entry.GetPrimary().FileCount.ToString())
        listItem.SubItems.Add(entry.GetPrimary().NamedFileCount.ToString())
        listItem.SubItems.Add(entry.GetPrimary().UnnamedFileCount.ToString())
        listItem.SubItems.Add(Formatter.FormatSize(entry.GetPrimary().FileBytes))
        listItem.SubItems.Add(Formatter.FormatSize(entry.GetPrimary().LargestFileBytes))
        listItem.SubItems.Add(entry.GetPrimary().MaxDepth.ToString())
        listItem.SubItems.Add(entry.LinkCount.ToString())
        listItem.StateImageIndex = entry.GetCheckState()
    End Sub

    Private Sub OnListMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQA(YRMs", New Object() {Me, sender, e})
    End Sub


    Private Sub OnMoveDownClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQAiRuqF", New Object() {Me, sender, e})
    End Sub

    Private Sub OnCopyClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQAWnH)+", New Object() {Me, sender, e})
    End Sub

    Private Sub OnPasteClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEpY""7g", New Object() {Me, sender, e})
    End Sub


    Private Sub OnRenameClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gt^cDIG*>7", New Object() {Me, sender, e})
    End Sub


    Private Sub UpdateScanStatusLabels() Handles RefreshTimer.Tick
        ' No status update is made while Utilities.StopRequested is set.
        If Utilities.StopRequested Then Return
        Dim recordCount As Integer

        Dim countText As String = String.Empty
        Dim ticks As Long

        ' The list is locked while its last entry is read. The Return inside the lock still
        ' releases it. An empty list leaves the status bar unchanged.
        SyncLock Catalog.Archives
            If Catalog.Archives.Count = 0 Then Return
            ticks = Catalog.Archives.Last.Timestamp

            ' Only a timestamp above 10 ticks replaces the shown date; otherwise the previous text
            ' stays.
            If ticks > 10 Then _lastDateText = New DateTime(ticks).ToString
        End SyncLock

        recordCount = 0
        SyncLock CacheRecord.Pool
            recordCount = CacheRecord.Pool.GetCount()
        End SyncLock
        ' Below 10000 the count is shown as is. Below 1000000 it is passed in thousands, and
        ' otherwise in millions: 250000 becomes 250.0 and 3500000 becomes 3.5.
        If recordCount < 10000 Then
            countText = String.Format(StringTable.bea(2078608380), recordCount)
        ElseIf recordCount < 1000000 Then
            countText = String.Format(StringTable.bea(2078608366), recordCount / 1000.0)
        Else
            countText = String.Format(StringTable.bea(2078608339), recordCount / 1000000.0)
        End If

        GetRateLabel().Text = StringTable.bea(2078608184) & _lastDateText
        GetTotalLabel().Text = StringTable.bea(2078608166) & countText & StringTable.bea(2078608140) & Progress.ObjectSlotsScanned & StringTable.bea(2078608234) & Progress.ObjectSlotsFound & StringTable.bea(2078608229)
    End Sub

    Private Sub OnSortColumnClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQA[+X/o", New Object() {Me, sender, e})
    End Sub

    Private Sub OnFilterChanged(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQA#hdo4", New Object() {Me, sender, e})
    End Sub

    Private Sub OnViewChanged(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiEcIpoA", New Object() {Me, sender, e})
    End Sub

    Private Sub RefreshCheckImages()
        GetDatasetList().Refresh()
        Dim itemIndex As Integer
        Dim nodeIndex As Integer
        Dim selectedNode As Catalog.CatalogNode
        ' Check images are refreshed for every root before the selected folder's item checkboxes
        ' are synced.
        For nodeIndex = 0 To GetFolderTree().Nodes.Count - 1
            UpdateNodeCheckStates(GetFolderTree().Nodes(nodeIndex))
        Next
        If GetFolderTree().SelectedNode IsNot Nothing Then
            selectedNode = CType(GetFolderTree().SelectedNode.Tag, Catalog.CatalogNode)
            If selectedNode IsNot Nothing Then
                ' Item list rows are expected to match fls one for one and in the same order; each
                ' row's checkbox is set from IsFileChecked at the same index.
                For itemIndex = 0 To selectedNode.RecordIds.Count - 1
                    GetItemList().Items(itemIndex).Checked = selectedNode.IsFileChecked(itemIndex)
                Next
            End If
        End If
    End Sub

    Private Sub OnRefreshClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gt^cDin<&I", New Object() {Me, sender, e})
    End Sub

    Private Sub RunWorkerWithProgress(ByVal poolName As String, ByVal mode As Catalog.RunMode)
        ' Checkbox values are copied into settings before the worker thread starts, so the worker
        ' sees this run's choices.
        AppSettings.RequestedIncludeUnnamed = GetIncludeUnnamedCheckBox().Checked
        AppSettings.RequestedIgnoreChecksumErrors = GetIgnoreChecksumErrorsCheckBox().Checked
        Dim taskN As Integer
        Dim workerThread As Threading.Thread
        Dim startTime As Date = Now
        ' Cleared before the thread starts, so a message left from an earlier run cannot be read
        ' as this run's failure.
        Worker.ErrorMessage = String.Empty
        taskN = 0
        Select Case mode
            ' NoRun is not a runnable mode and is rejected before any thread is created.
            Case Catalog.RunMode.NoRun
                Throw New ArgumentException
            Case Catalog.RunMode.ResumeRun
                DiagnosticLogger.LogMessage(StringTable.bea(2078635252))
                taskN = 2
                workerThread = New Threading.Thread(AddressOf Worker.ResumeScan)
            Case Catalog.RunMode.FullRun
                taskN = 7
                DiagnosticLogger.LogMessage(StringTable.bea(2078635211))
                workerThread = New Threading.Thread(AddressOf Worker.ScanPool)
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select

        Using dlg As Form = Utilities.HostQueryForm(StringTable.bea(2078635043), Me)
            Dim lbl As Label = CType(dlg.Controls(0), Label)
            workerThread.Start(poolName)

            Dim localText As String
            ' Join(100) waits at most 100 ms per pass, and DoEvents keeps the dialog painting and
            ' responsive while the worker runs on its own thread.
            Do
                ' When StepTotal is zero the format without the fraction is used, so no StepProgress / StepTotal is
                ' computed.
                If Worker.StepTotal = 0 Then
                    localText = String.Format(StringTable.bea(2078635025), Worker.CurrentStep, taskN)
                Else
                    localText = String.Format(StringTable.bea(2078635121), Worker.CurrentStep, taskN, Worker.StepProgress / Worker.StepTotal)
                End If
                If lbl.Text <> localText Then lbl.Text = localText

                Application.DoEvents()
            Loop While Not workerThread.Join(100)

        End Using

        ' A non-empty message after the worker ends means failure: the form closes, and
        ' Catalog.LastRunMode is not set nor the view reloaded.
        If Worker.ErrorMessage <> String.Empty Then
            MessageBox.Show(Me, StringTable.bea(2078635086) & Worker.ErrorMessage, StringTable.bea(2078621656), MessageBoxButtons.OK, MessageBoxIcon.Error)
            DiagnosticLogger.LogMessage(StringTable.bea(2078635514), Worker.ErrorMessage)
            Close()
            Return
        End If

        DiagnosticLogger.LogMessage(StringTable.bea(2078635480), (Now.Subtract(startTime)).TotalSeconds)
        Catalog.LastRunMode = mode
        ReloadItemsView()
    End Sub

    Private Sub RefreshAfterRun()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gt^cD2qcpZ", New Object() {Me})
    End Sub

    Private Sub OnDetailsClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gu$uG/D8bI", New Object() {Me, sender, e})
    End Sub

    Private Sub OnPathChanged(ByVal path As String)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiE_:dO/", New Object() {Me, path})
    End Sub

    Private Sub OnCheckAllClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF[b9C'", New Object() {Me, sender, e})
    End Sub

    Private Sub OnMoveUpClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF*nf7?", New Object() {Me, sender, e})
    End Sub

    Private Sub OnPropertiesClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gu$uGg=b3S", New Object() {Me, sender, e})
    End Sub

    Private Sub RemoveSelectedItems(ByVal sender As Object, ByVal e As EventArgs) Handles btnDestinationRemoveHash.Click
        Dim indices As New List(Of Integer)
        Dim selectedIdx As Integer
        Dim removeIdx As Integer
        For selectedIdx = 0 To GetIncludeListView().SelectedIndices.Count - 1
            indices.Add(GetIncludeListView().SelectedIndices(selectedIdx))
        Next
        ' Indices are copied first because SelectedIndices changes as rows are removed. They are
        ' then removed from highest to lowest so earlier removals do not shift later ones. With 2
        ' and 5 selected, removing 2 first would move row 5 to 4.
        indices.Sort()
        indices.Reverse()
        For removeIdx = 0 To indices.Count - 1
            GetIncludeListView().Items.RemoveAt(indices(removeIdx))
        Next
    End Sub

    Private Sub OnHelpClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoF(""q=%", New Object() {Me, sender, e})
    End Sub

    Private Sub OnAboutClick(ByVal sender As Object, ByVal e As EventArgs)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtpoFYh@`&", New Object() {Me, sender, e})
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Instance Variables
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private _totalBytes As Long
    Private _transferManager As TransferManager

    Private _trackerList As List(Of String)
    Private _defaultTrackers As String()
    Private _lastDateText As String

End Class
