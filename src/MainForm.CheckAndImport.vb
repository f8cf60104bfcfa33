Option Strict On
Option Explicit On
Imports System.IO

Partial Public NotInheritable Class MainForm
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private _components As System.ComponentModel.IContainer

    Private Sub ImportEntries(mode As Matcher.ImportMode)
        Dim dlg As New IncludeEntriesDialog()
        Try
            dlg.Type = mode
            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            For i As Integer = 0 To dlg.GetLinesTextBox().Lines.Length - 1
                ' trim whitespace
                Dim line As String = dlg.GetLinesTextBox().Lines(i).Trim()

                ' The removals run after Trim, so a line that removal empties is dropped by the
                ' empty check below. Other modes keep the trimmed text as typed.
                If mode = Matcher.ImportMode.File Then
                    line = line.Replace(StringTable.GetString(2078611283), String.Empty)
                    line = line.Replace(StringTable.GetString(2078623892), String.Empty)
                    line = line.Replace(StringTable.GetString(2078615192), String.Empty)
                    line = line.Replace(StringTable.GetString(2078616099), String.Empty)
                    line = line.Replace(StringTable.GetString(2078615184), String.Empty)
                    line = line.Replace(StringTable.GetString(2078619299), String.Empty)
                    ' Invariant upper-casing gives the same result under any UI culture.
                    line = line.ToUpperInvariant()
                End If

                ' check for empty lines
                If line = String.Empty Then
                    Continue For
                End If

                ' create the include definition
                Dim record As Matcher.ImportRecord = New Matcher.ImportRecord() With {.Type = mode, .Pattern = line}

                ' create list view item
                Dim item As ListViewItem = New ListViewItem(New String() {record.ToTypeString(), record.ToPatternString()})
                item.Tag = record

                ' add to list of items
                GetIncludeListView().Items.Add(item)
            Next
            ' Columns are resized once, after all items are added, rather than per item.
            GetIncludeListView().AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        Finally
            ' This runs on the cancel Return too, so the dialog is always released.
            dlg.Dispose()
        End Try
    End Sub

    Private Sub NotifyHostWithSenderAndArgs(sender As Object, e As EventArgs)
        ' VB array bounds are upper indices, so New Object(2) holds three slots (0 to 2).
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        ResourceCache.GetStore().Execute(ResourceCache.GetResourceStream(), "gtCQA52""YL", args)
    End Sub

    Private Sub NotifyHostOpened()
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        ResourceCache.GetStore().Execute(ResourceCache.GetResourceStream(), "gu$uG/(rYS", args)
    End Sub

    Private Sub NotifyHostCancelled()
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        ResourceCache.GetStore().Execute(ResourceCache.GetResourceStream(), "gtpoFin<&&", args)
    End Sub

    Private Sub NotifyHostFinished()
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        ResourceCache.GetStore().Execute(ResourceCache.GetResourceStream(), "gtpoF+PGIG", args)
    End Sub

    Private Sub OnDatasetMenuOpening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles cmsImage.Opening
        ' enable/disable context menu items
        Dim hasSelection As Boolean = GetDatasetList().SelectedIndices.Count > 0
        ' Check and Uncheck stay enabled only while at least one file is selected.
        GetCheckMenuItem().Enabled = hasSelection
        GetUncheckMenuItem().Enabled = hasSelection
    End Sub

    Private Sub SetSelectedItemsCheckState(check As Boolean)
        ' enter mode where many items can be checked/unchecked at once
        GetDatasetList().BeginUpdate()

        ' check/uncheck all items selected
        For Each index As Integer In GetDatasetList().SelectedIndices
            Dim item As ListViewItem = GetDatasetList().Items(index)
            Dim entry As Catalog.ArchiveItem = DirectCast(item.Tag, Catalog.ArchiveItem)
            ' Each selected entry takes the state asked for, Checked or Unchecked, whatever state
            ' it had. Any other state value throws.
            Select Case entry.GetCheckState()
                Case Catalog.CheckStateValue.Checked, Catalog.CheckStateValue.Unchecked, Catalog.CheckStateValue.Indeterminate
                    entry.SetCheckState(If(check, Catalog.CheckStateValue.Checked, Catalog.CheckStateValue.Unchecked), True)
                Case Else
                    Throw New Utilities.UnsupportedPlatformException()
            End Select

            ' The icon index is read back from the entry after the change, so it shows the state
            ' that was stored. It relies on the check state values lining up with the state image
            ' list.
            item.StateImageIndex = CInt(entry.GetCheckState())
        Next

        ' leave mode where many items can be checked/unchecked at once
        GetDatasetList().EndUpdate()

        ' update the total size of the selected items
        UpdateTotalSize()
    End Sub

    Private Sub CheckSelectedItems(sender As Object, e As EventArgs) Handles miProperties.Click
        SetSelectedItemsCheckState(True)
    End Sub

    Private Sub ImportFromFileClick(sender As Object, e As EventArgs) Handles OpenMenuItem.Click
        ImportFromFile(False)
    End Sub

    Private Sub ImportFromFile(includeWhiteList As Boolean)
        Dim dlg As New OpenFileDialog()
        dlg.Filter = StringTable.GetString(2078634822)
        dlg.Title = String.Format(StringTable.GetString(2078637192), IIf(includeWhiteList, StringTable.GetString(2078637292), StringTable.GetString(2078637277)))
        dlg.Multiselect = False
        dlg.CheckFileExists = True
        If dlg.ShowDialog(Me) <> DialogResult.OK Then
            dlg.Dispose()
            Return
        End If

        ' lock list view against redrawing while the user is importing something
        GetDatasetList().BeginUpdate()

        ' The outer Finally pairs EndUpdate with BeginUpdate and recomputes sizes and tree states
        ' even when the import fails. Lines applied before a bad line stay applied.
        Try
            Dim fileStream As StreamReader = Nothing
            Try
                ' open file
                fileStream = New StreamReader(dlg.FileName)

                ' read first line - it is a header and is skipped
                Dim line As String = fileStream.ReadLine()
                ' An empty file or a blank header imports nothing, but the refresh in Finally
                ' still runs.
                If Not String.IsNullOrEmpty(line) Then
                    Dim lineNo As Integer = 1
                    Dim syntaxIndex As Integer ' position of the separator after the id

                    ' read all lines
                    Do
                        ' read next line
                        line = fileStream.ReadLine()
                        lineNo += 1

                        ' check for empty lines
                        If String.IsNullOrEmpty(line) Then
                            ' The first empty line ends the import, and any lines after it are
                            ' ignored.
                            Exit Do
                        End If

                        ' <id> separator
                        syntaxIndex = line.IndexOf(StringTable.GetString(2078605364))
                        ' A line without the separator or with a non-integer id aborts the whole
                        ' import and reports its line number.
                        If syntaxIndex < 0 Then
                            Throw New InvalidDataException(String.Format(StringTable.GetString(2078637113), lineNo))
                        End If

                        ' try to retrieve uid
                        Dim uid As Integer
                        If Not Integer.TryParse(line.Substring(0, syntaxIndex), uid) Then
                            Throw New InvalidDataException(String.Format(StringTable.GetString(2078637113), lineNo))
                        End If

                        ' get node by id
                        Dim rec As Catalog.CatalogNode = CacheRecord.Pool(uid).ParentFolder

                        ' check if we got something
                        If rec Is Nothing Then
                            ' no
                            Continue Do
                        End If

                        ' An id with no node is skipped silently. A node that exists but does not
                        ' list the id aborts the import.
                        Dim index As Integer = rec.RecordIds.IndexOf(uid)

                        If index < 0 Then
                            Throw New InvalidDataException(String.Format(StringTable.GetString(2078637095), lineNo))
                        End If

                        ' override the default state of the entry
                        rec.OverrideDefaultStateAt(index, includeWhiteList, True)

                    Loop
                End If

                ' close stream
                fileStream.Close()
            Catch ex As Exception
                ' The stream is Nothing if the StreamReader constructor threw, for example when
                ' the file is locked.
                If fileStream IsNot Nothing Then
                    fileStream.Close()
                End If

                ' import failed
                MessageBox.Show(Me, String.Format(StringTable.GetString(2078637153), ex.Message), StringTable.GetString(2078621656), MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        Finally
            dlg.Dispose()
            ' unlock list view
            GetDatasetList().EndUpdate()

            ' update total size of selected items
            UpdateTotalSize()

            ' update check states starting at the root node
            If GetFolderTree().Nodes.Count > 0 Then
                ' Only the first root node's subtree is refreshed.
                UpdateNodeCheckStates(GetFolderTree().Nodes(0))
            End If
        End Try
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
