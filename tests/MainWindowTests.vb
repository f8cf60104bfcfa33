''' <summary>
''' The main window's jobs, reached through its controls as a user reaches them.
''' </summary>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Built anew for each test, because xUnit makes a fresh instance of the class per test;
    ''' Dispose closes it again.
    ''' </summary>
    Private ReadOnly _window As MainForm
    ''' <summary>
    ''' The one dataset the tests see. Its Prefix is the text the folder tree shows as its root
    ''' node.
    ''' </summary>
    Private ReadOnly _entry As New CacheEntry With {.Prefix = "pool/data", .Meta = New Catalog.Container()}
    ''' <summary>
    ''' The "docs" subfolder. Tests read its check state apart from the dataset's own.
    ''' </summary>
    Private ReadOnly _docs As New Catalog.CatalogNode With {.Id = 5}

    ''' <summary>
    ''' Starts the window as the program does and gives it one dataset: a root folder with a
    ''' 100-byte file and a subfolder "docs" with a 50-byte file.
    ''' </summary>
    Public Sub New()
        ' Drops datasets left by an earlier test, so the list holds only this one and item 0 is
        ' always _entry.
        Catalog.Archives.Clear()
        Dim root As Catalog.CatalogNode = _entry.GetPrimary()
        root.Owner = _entry
        _docs.Owner = _entry
        _docs.SetName("docs")
        _docs.SetParent(root)
        root.Children.Add(_docs)
        ' With 100 bytes in the root and 50 in docs, a fully checked dataset totals 150 and docs
        ' alone totals 50.
        AddFile(root, "a.txt", 100)
        AddFile(_docs, "b.txt", 50)
        ' Called only after every child and file has been added.
        root.Complete()
        Catalog.Archives.Add(_entry)

        Dim app As New My.MyApplication()
        ' OnCreateMainForm is protected on the application base class, so it is called through
        ' reflection. This builds the form the way startup does, but without running the message
        ' loop; the form it makes is then read from MainWindow.Instance.
        GetType(My.MyApplication).GetMethod("OnCreateMainForm", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(app, Nothing)
        _window = MainWindow.Instance
        ' Shown so the window's controls are visible, which PerformClick on its buttons needs.
        _window.Show()
    End Sub

    ''' <summary>
    ''' Appends the record to the shared pool and takes its index as count minus one. RecordIds and
    ''' NameIds grow together, so position i in each describes the same file.
    ''' </summary>
    Private Shared Sub AddFile(folder As Catalog.CatalogNode, name As String, size As Long)
        CacheRecord.Pool.Append(New CacheRecord With {.FileLength = size, .ParentFolder = folder})
        folder.RecordIds.Add(CInt(CacheRecord.Pool.GetCount() - 1))
        folder.NameIds.Add(NameTable.Intern(name))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _window.Close()
        ' Catalog.Archives is shared, so it is emptied for the next test.
        Catalog.Archives.Clear()
    End Sub

    ''' <summary>
    ''' Shows the browse page and its dataset list, which the scan's hidden reload would do.
    ''' </summary>
    Private Sub ShowBrowsePage()
        _window.Job.Visible = False
        _window.SourceJob.Visible = True
        ' The list is virtual, so item 0 exists only once the size counts the archive.
        _window.DatasetList.VirtualListSize = Catalog.Archives.Count
    End Sub

    ''' <summary>
    ''' Runs answer on the next dialog of type T that opens, once the window's message loop shows it.
    ''' </summary>
    Private Shared Sub AnswerDialog(Of T As Form)(answer As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread. It still ticks inside the modal loop that
        ' ShowDialog runs, so the answer happens while the opening click is still blocked.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Modal)
                ' The form can be listed before it is shown; the handler waits for a later tick in
                ' that case.
                If dialog Is Nothing OrElse Not dialog.Visible Then Return
                ' Disposed before answering, so it cannot tick again if the answer pumps messages
                ' itself.
                timer.Dispose()
                answer(dialog)
            End Sub
        timer.Start()
    End Sub

    Private Shared Function Descendants(control As Control) As IEnumerable(Of Control)
        ' Depth-first and pre-order: each control comes before its own children.
        Return control.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ''' <summary>
    ''' Clicks the dialog's button that closes it with the given result.
    ''' </summary>
    Private Shared Sub Press(dialog As Form, result As DialogResult)
        ' First throws if no button carries that result.
        Descendants(dialog).OfType(Of Button)().First(Function(b) b.DialogResult = result).PerformClick()
    End Sub

    <Fact>
    Public Sub StartCreatesMainWindowOnFirstPage()
        Assert.True(_window.Job.Visible)
        Assert.False(_window.SourceJob.Visible)
        Assert.Equal(10, _window.GetDatasetList().Columns.Count)
        Assert.Same(_window.MainContextMenu, _window.GetContextMenu())
    End Sub

    <Fact>
    Public Sub TickingDatasetsUpdatesTheirImagesTreeAndTotal()
        ShowBrowsePage()
        _window.DatasetList.Items(0).Selected = True
        Assert.Equal("pool/data", _window.FolderTree.Nodes(0).Text)

        ' Checks the selected dataset: all 150 bytes count and saving becomes possible.
        _window.miProperties.PerformClick()
        Assert.Equal(Catalog.CheckStateValue.Checked, _entry.GetCheckState())
        Assert.Equal(150, _entry.GetSize())
        Dim checkedText As String = _window.SecondaryLabel.Text
        Assert.True(_window.SaveMenuItem.Enabled)

        ' Expanded so the docs child node exists for its state image to be read.
        _window.FolderTree.Nodes(0).Expand()
        _window.MinimizeButton.PerformClick()
        Assert.Equal(Catalog.CheckStateValue.Unchecked, _entry.GetCheckState())
        Assert.Equal(CInt(Catalog.CheckStateValue.Unchecked), _window.FolderTree.Nodes(0).Nodes(0).StateImageIndex)
        Assert.NotEqual(checkedText, _window.SecondaryLabel.Text)
        Assert.False(_window.SaveMenuItem.Enabled)

        ' Afterwards docs is checked and the total and label are back to their fully checked
        ' values.
        _window.PauseButton.PerformClick()
        Assert.Equal(Catalog.CheckStateValue.Checked, _docs.GetCheckState())
        Assert.Equal(CInt(Catalog.CheckStateValue.Checked), _window.FolderTree.Nodes(0).Nodes(0).StateImageIndex)
        Assert.Equal(150, _entry.GetSize())
        Assert.Equal(checkedText, _window.SecondaryLabel.Text)

        ' Check on an entry that is checked already leaves it checked.
        _window.miProperties.PerformClick()
        Assert.Equal(Catalog.CheckStateValue.Checked, _entry.GetCheckState())
    End Sub

    ''' <summary>
    ''' The refresh timer shows the scan's figures: half of the disk read, all of it searched,
    ''' three of four objects done.
    ''' </summary>
    <Fact>
    Public Sub ScanPageShowsTheScanFigures()
        Dim image As String = Path.GetTempFileName()
        ' A 1 MiB image of zeros, the same size as the searched figure, so the search bar reaches
        ' its maximum.
        File.WriteAllBytes(image, New Byte(1048575) {})
        Try
            Catalog.PoolDisks.Clear()
            Catalog.PoolDisks.Add(FillPattern.OpenDiskImage(image, DiskImage.EntryType.None))
            Progress.DiskBytesRead.Clear()
            Progress.DiskBytesRead.Add(524288L)
            Progress.DiskBytesSearched.Clear()
            Progress.DiskBytesSearched.Add(1048576L)
            Progress.ObjectSlotsScanned = 3
            Progress.ObjectSlotsFound = 4
            ' OnTick is protected, so reflection raises the window's Tick handler once without
            ' waiting for the interval.
            GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(_window.RefreshTimer, {EventArgs.Empty})

            ' 524288 bytes read of 1048576 is half, shown as 500; 3 of 4 objects is 750.
            Assert.Equal(500, _window.OverallProgress.Value)
            Assert.Equal(_window.GetSearchProgress().Maximum, _window.GetSearchProgress().Value)
            Assert.Equal(750, _window.PrimaryProgress.Value)
            Assert.Contains(Progress.ObjectSlotsScanned & StringTable.bea(2078608234) & Progress.ObjectSlotsFound, _window.TotalLabel.Text)
        Finally
            ' Unmounted first so the image file is released before it is deleted.
            Catalog.PoolDisks(0).Unmount()
            Catalog.PoolDisks.Clear()
            Progress.DiskBytesRead.Clear()
            Progress.DiskBytesSearched.Clear()
            File.Delete(image)
        End Try
    End Sub

    <Fact>
    Public Sub OptionsDialogKeepsItsValueOnlyOnOk()
        _window.Job.Visible = False
        ' The options button is used from this page.
        _window.VerifyJob.Visible = True
        ' The setting is shared, so its value is kept here and put back at the end.
        Dim before As Integer = AppSettings.DiskCapGiB
        AnswerDialog(Of OptionsDialog)(
            Sub(dialog)
                Descendants(dialog).OfType(Of NumericUpDown)().First().Value = before + 3
                Press(dialog, DialogResult.Cancel)
            End Sub)
        ' Blocks in the dialog until the timer's answer closes it, so the next assert sees the
        ' outcome.
        _window.OptionsButton.PerformClick()
        Assert.Equal(before, AppSettings.DiskCapGiB)

        AnswerDialog(Of OptionsDialog)(
            Sub(dialog)
                Descendants(dialog).OfType(Of NumericUpDown)().First().Value = before + 3
                Press(dialog, DialogResult.OK)
            End Sub)
        _window.OptionsButton.PerformClick()
        Assert.Equal(before + 3, AppSettings.DiskCapGiB)
        AppSettings.DiskCapGiB = before
    End Sub

    <Fact>
    Public Sub EntriesDialogAddsTypedLinesToTheList()
        _window.Job.Visible = False
        _window.tlpCreateDestinationDirectory.Visible = True
        AnswerDialog(Of IncludeEntriesDialog)(
            Sub(dialog)
                ' Three lines with a blank middle one; two items show that the whitespace-only
                ' line is skipped.
                dialog.GetLinesTextBox().Text = "first" & vbCrLf & "   " & vbCrLf & "second"
                Press(dialog, DialogResult.OK)
            End Sub)
        _window.btnDestinationAddHash.PerformClick()
        Assert.Equal(2, _window.lvHash.Items.Count)

        AnswerDialog(Of IncludeEntriesDialog)(
            Sub(dialog)
                dialog.GetLinesTextBox().Text = "third"
                Press(dialog, DialogResult.Cancel)
            End Sub)
        ' Cancel adds nothing, so the count stays at 2.
        _window.btnDestinationAddHash.PerformClick()
        Assert.Equal(2, _window.lvHash.Items.Count)
    End Sub

    ''' <summary>
    ''' The search checks the files it finds. Its OK then stops at the wait form, which comes from
    ''' a hidden body (Utilities.HostQueryForm gives Nothing here), so the dialog is cancelled.
    ''' </summary>
    <Fact>
    Public Sub SearchChecksTheFilesItFinds()
        ShowBrowsePage()
        ' An exception inside the tick handler would reach the message loop, not the test, so it
        ' is kept here and checked at the end.
        Dim failures As New List(Of Exception)
        AnswerDialog(Of SearchForm)(
            Sub(dialog)
                dialog.MatchCombo.SelectedIndex = SearchForm.MatchMode.ExactCaseInsensitive
                dialog.MatchText.Text = "b.txt"
                dialog.PathModeCombo.SelectedIndex = SearchForm.PathMode.FileName
                dialog.FilterCombo.SelectedIndex = SearchForm.FilterKind.Either
                dialog.SizeCombo.SelectedIndex = SearchForm.SizeFilter.Any
                Try
                    dialog.OkButton.PerformClick()
                Catch ex As Exception
                    failures.Add(ex)
                Finally
                    ' Closes the dialog if OK left it open, so the blocked click returns and the
                    ' test goes on.
                    If dialog.Visible Then dialog.CancelDialogButton.PerformClick()
                End Try
            End Sub)
        _window.SkipButton.PerformClick()

        ' Only b.txt matched, so docs is checked, the dataset is partly checked and its size is
        ' 50.
        Assert.Equal(Catalog.CheckStateValue.Checked, _docs.GetCheckState())
        Assert.Equal(Catalog.CheckStateValue.Indeterminate, _entry.GetCheckState())
        Assert.Equal(50, _entry.GetSize())
        Assert.IsType(Of NullReferenceException)(failures.Single())
    End Sub

    <Fact>
    Public Sub ExportWritesOneLinePerFile()
        ShowBrowsePage()
        Dim report As String = Path.GetTempFileName()
        Try
            _window.SaveDialog.FileName = report
            ' GetTempFileName already created the file, so the overwrite prompt is turned off.
            _window.SaveDialog.OverwritePrompt = False
            ' Whichever modal form opens next is accepted through its AcceptButton.
            AnswerDialog(Of Form)(Sub(dialog) dialog.AcceptButton.PerformClick())
            _window.miTransferCancel.PerformClick()
            ' The header, then a.txt and docs/b.txt.
            Assert.Equal(3, File.ReadAllLines(report).Length)
        Finally
            File.Delete(report)
        End Try
    End Sub
End Class
