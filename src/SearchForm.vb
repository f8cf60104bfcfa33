' Runs a batch select or deselect over the catalog's cached files from a dialog. OkDialog copies
' the combo choices into a SearchOptions object, precompiles any name regexes and hands one or
' more starting folders to ApplyCriteriaToFolder. That method recurses depth-first through child
' folders. It tests each file's name through CheckNameMatch and its Slot value and flag through
' the size and allocation filters, then sets the state of files that pass. Afterwards it
' recomputes each folder's CheckedBytes total and check state from its files and children.
' Criteria and FileNameRegexList are shared state that OkDialog must fill before any recursion
' starts, because CheckNameMatch reads both.
Imports System.IO
Imports System.Text.RegularExpressions

Public NotInheritable Class SearchForm

    ''' <summary>
    ''' Holds one snapshot of the dialog's choices. Each enum field is cast straight from a combo
    ''' box's SelectedIndex, so the order of the combo items must match the order of the enum
    ''' values.
    ''' </summary>
    Private NotInheritable Class SearchOptions
        Friend Scope As SearchScope
        Friend Match As MatchMode
        Friend Path As PathMode
        Friend Pattern As String
        Friend Filter As FilterKind
        Friend Size As SizeFilter
        Friend Action As ActionKind
    End Class

    ''' <summary>
    ''' This is set in OkDialog before any ApplyCriteriaToFolder call, and CheckNameMatch reads it.
    ''' </summary>
    Private Criteria As SearchOptions
    ''' <summary>
    ''' Compiled name tests, used only by the multi-pattern and regex match modes. The list is
    ''' cleared and rebuilt on every OK click, and CheckNameMatch returns True as soon as any entry
    ''' matches.
    ''' </summary>
    Private FileNameRegexList As New List(Of Regex)

    ''' <summary>
    ''' Gives each combo a first-entry default when nothing is selected, so the casts in OkDialog
    ''' get a valid index. It also syncs MatchText's enabled state the same way the MatchCombo
    ''' change handler does.
    ''' </summary>
    Private Sub SearchForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = Utilities.GetAppIcon()
        If ScopeCombo.SelectedIndex < 0 Then ScopeCombo.SelectedIndex = 0
        If MatchCombo.SelectedIndex < 0 Then MatchCombo.SelectedIndex = 0
        If PathModeCombo.SelectedIndex < 0 Then PathModeCombo.SelectedIndex = 0
        MatchText.Enabled = MatchCombo.SelectedIndex <> 0
        If FilterCombo.SelectedIndex < 0 Then FilterCombo.SelectedIndex = 0
        If SizeCombo.SelectedIndex < 0 Then SizeCombo.SelectedIndex = 0
        If ActionCombo.SelectedIndex < 0 Then ActionCombo.SelectedIndex = 0
    End Sub

    Private Sub MatchCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MatchCombo.SelectedIndexChanged
        MatchText.Enabled = MatchCombo.SelectedIndex <> 0
    End Sub

    Private Sub CancelDialogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelDialogButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds Criteria and the regex list, runs the search for the chosen scope, then closes the
    ''' dialog with OK. A bad regex or a missing selection exits early and leaves the dialog open
    ''' without a result. An exception from an unhandled enum value propagates after the Finally
    ''' block disposes the wait form.
    ''' </summary>
    Private Sub OkDialog(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        Dim AbortEx As Boolean = False
        Dim WaitForm As Form = Utilities.HostQueryForm(StringTable.bea(2078632750), Me)

        Try

            'Collect settings and preprocess stuff
            FileNameRegexList.Clear()
            Criteria = New SearchOptions
            With Criteria

                .Scope = CType(ScopeCombo.SelectedIndex, SearchScope)
                .Match = CType(MatchCombo.SelectedIndex, MatchMode)
                .Path = CType(PathModeCombo.SelectedIndex, PathMode)
                .Pattern = MatchText.Text
                ' Upper-casing the pattern once here lets CheckNameMatch compare it against the
                ' upper-cased file name, which makes the substring test case-insensitive.
                If .Match = MatchMode.ExactCaseInsensitive Then
                    .Pattern = .Pattern.ToUpperInvariant
                ElseIf .Match = MatchMode.MultiFileFindPattern Then
                    ' Each semicolon-separated wildcard becomes an anchored regex. For example, "
                    ' *.txt " is trimmed and upper-cased to "*.TXT" and then becomes "^.*\.TXT$".
                    ' Blank parts are skipped, so a pattern made only of semicolons leaves the
                    ' list empty and no file matches.
                    Dim Parts() As String = Split(.Pattern, ";")
                    For Index As Integer = 0 To Parts.Length - 1
                        Parts(Index) = Parts(Index).Trim
                        If Parts(Index) <> String.Empty Then
                            Dim Straight As String = Parts(Index).ToUpperInvariant
                            ' Reducing "*.*" to "*" lets it also match names that contain no dot.
                            If Straight = "*.*" Then
                                Straight = "*"
                            End If
                            Dim Pattern As New System.Text.StringBuilder(Straight.Length + 10)
                            Pattern.Append("^"c)
                            For Index2 As Integer = 0 To Straight.Length - 1
                                Select Case Straight.Chars(Index2)
                                    Case "*"c
                                        Pattern.Append(".*")
                                    Case "?"c
                                        Pattern.Append("."c)
                                    Case "$"c, "("c, ")"c, "."c, "/"c, "["c, "\"c, "]"c, "^"c, "{"c, "|"c, "}"c, "+"c
                                        ' This writes a regex escape (a backslash) in front of
                                        ' the metacharacter, on every platform.
                                        Pattern.Append("\" & Straight.Chars(Index2))
                                    ' Letters, digits and any character not listed above are
                                    ' copied unchanged, so they match literally.
                                    Case Else
                                        Pattern.Append(Straight.Chars(Index2))
                                End Select
                            Next
                            Pattern.Append("$"c)
                            FileNameRegexList.Add(New Regex(Pattern.ToString))
                        End If
                    Next
                ElseIf .Match = MatchMode.RegexCaseSenstive Then
                    ' A malformed pattern makes the Regex constructor throw. The Catch logs the
                    ' problem and sets AbortEx instead of letting the exception leave the handler.
                    Try
                        'This call caches the regex expression for later use.
                        FileNameRegexList.Add(New Regex(.Pattern))
                    Catch
                        DiagnosticLogger.LogMessage(StringTable.bea(2078632719), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        AbortEx = True
                    End Try
                End If

                .Filter = CType(FilterCombo.SelectedIndex, FilterKind)
                .Size = CType(SizeCombo.SelectedIndex, SizeFilter)
                .Action = CType(ActionCombo.SelectedIndex, ActionKind)

            End With

            'Ok, the stuff has been collected and preprocessed, so now for the fun part...
            If AbortEx Then
                ' Exit Sub skips the search and the OK result, so the dialog stays open with its
                ' input. The Finally block still disposes the wait form.
                WaitForm.Close()
                MessageBox.Show(Me, StringTable.bea(2078632820), StringTable.bea(2078621656), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Each scope chooses which starting folders get a top-level ApplyCriteriaToFolder
            ' call. The Folder scope passes the primary node of every archive in Catalog.Archives.
            Select Case Criteria.Scope

                Case SearchScope.Folder
                    For Index As Integer = 0 To Catalog.Archives.Count - 1
                        ApplyCriteriaToFolder(Catalog.Archives(Index).GetPrimary(), True)
                    Next

                ' NamedFile requires the archive's Prefix to equal NameText, ignoring case.
                ' FindFiles below accepts any Prefix that contains NameText, so an empty NameText
                ' selects every archive there.
                Case SearchScope.NamedFile
                    Dim NamedMatch As String = NameText.Text.ToUpperInvariant
                    For Index As Integer = 0 To Catalog.Archives.Count - 1
                        If Catalog.Archives(Index).Prefix.ToUpperInvariant = NamedMatch Then
                            ApplyCriteriaToFolder(Catalog.Archives(Index).GetPrimary(), True)
                        End If
                    Next

                Case SearchScope.FindFiles
                    Dim NamedMatch As String = NameText.Text.ToUpperInvariant
                    For Index As Integer = 0 To Catalog.Archives.Count - 1
                        If Catalog.Archives(Index).Prefix.ToUpperInvariant.Contains(NamedMatch) Then
                            ApplyCriteriaToFolder(Catalog.Archives(Index).GetPrimary(), True)
                        End If
                    Next

                Case SearchScope.SubFile
                    Dim selectedEntry As CacheEntry = Nothing
                    ' The list's selected index is used directly as an index into Catalog.Archives.
                    ' Anything other than exactly one selection shows a message.
                    If MainWindow.Instance.GetDatasetList().SelectedIndices.Count = 1 Then selectedEntry = Catalog.Archives(MainWindow.Instance.GetDatasetList().SelectedIndices.Item(0))
                    If selectedEntry Is Nothing Then
                        MessageBox.Show(Me, StringTable.bea(2078632774), String.Empty, MessageBoxButtons.OK)
                        Exit Sub
                    End If
                    ApplyCriteriaToFolder(selectedEntry.GetPrimary(), True)

                ' Starts from the folder tree's selected node, whose Tag holds the CatalogNode.
                ' With no selection, the message is shown and Exit Sub leaves the dialog open.
                Case SearchScope.SubTree
                    Dim SelPathRoot As Catalog.CatalogNode = Nothing
                    If MainWindow.Instance.GetFolderTree().SelectedNode IsNot Nothing Then SelPathRoot = CType(MainWindow.Instance.GetFolderTree().SelectedNode.Tag, Catalog.CatalogNode)
                    If SelPathRoot Is Nothing Then
                        MessageBox.Show(Me, StringTable.bea(2078626979), String.Empty, MessageBoxButtons.OK)
                        Exit Sub
                    End If
                    ApplyCriteriaToFolder(SelPathRoot, True)

                Case Else
                    Throw New Utilities.UnsupportedPlatformException
            End Select
            WaitForm.Close()
        Finally
            If WaitForm IsNot Nothing Then WaitForm.Dispose()
        End Try

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Tests one name string against the current Criteria. ExactCaseInsensitive and
    ''' FindStrCaseSensitive are both substring tests and differ only in upper-casing. The
    ''' multi-pattern mode upper-cases the name so it lines up with its upper-cased regexes, while
    ''' the regex mode tests the name as given.
    ''' </summary>
    Private Function CheckNameMatch(ByVal FileNameStr As String) As Boolean
        With Criteria
            Select Case .Match
                Case MatchMode.MatchAll
                    Return True
                Case MatchMode.ExactCaseInsensitive
                    Return FileNameStr.ToUpperInvariant.Contains(.Pattern)
                Case MatchMode.FindStrCaseSensitive
                    Return FileNameStr.Contains(.Pattern)
                Case MatchMode.MultiFileFindPattern
                    For Each TestMatch As Regex In FileNameRegexList
                        If TestMatch.Match(FileNameStr.ToUpperInvariant).Success Then Return True
                    Next
                Case MatchMode.RegexCaseSenstive
                    For Each TestMatch As Regex In FileNameRegexList
                        If TestMatch.Match(FileNameStr).Success Then Return True
                    Next
                Case Else
                    Throw New Utilities.UnsupportedPlatformException
            End Select
            ' Reached when no regex in the list matched, including when the list is empty.
            Return False
        End With
    End Function

    ''' <summary>
    ''' Applies the criteria to one folder and its descendants, then recomputes the folder's
    ''' CheckedBytes and StoredCheckState. The recursive calls pass False for isTopLevel, so only
    ''' the starting node refreshes its ancestors.
    ''' </summary>
    Private Sub ApplyCriteriaToFolder(ByVal folder As Catalog.CatalogNode, ByVal isTopLevel As Boolean)

        Dim anyUnchecked As Boolean = New Boolean
        Dim anyChecked As Boolean = New Boolean
        Dim IsSelPartial As Boolean = New Boolean
        Dim FldIdx As Integer
        Dim FileIdx As Integer
        Dim Percent As Integer

        ' In EntryName mode the owner's display name decides for the whole folder. If it fails,
        ' the folder's files, state and CheckedBytes stay as they were, and every file in a folder
        ' that passes is accepted by name at the EntryName case below. Other path modes always
        ' enter.
        If Criteria.Path <> PathMode.EntryName OrElse CheckNameMatch(folder.Owner.GetDisplayName()) Then

            'Iterate through all folders...
            For FldIdx = 0 To folder.Children.Count - 1
                Dim TestFolder As Catalog.CatalogNode = folder.Children(FldIdx)
                ' The child is processed before its state is read, so the state tallied here
                ' already reflects this run.
                ApplyCriteriaToFolder(TestFolder, False)
                Select Case TestFolder.GetCheckState()
                    Case Catalog.CheckStateValue.Unchecked
                        anyUnchecked = True
                    Case Catalog.CheckStateValue.Indeterminate
                        IsSelPartial = True
                    Case Catalog.CheckStateValue.Checked
                        anyChecked = True
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException
                End Select
            Next FldIdx

            'Iterate through all files...
            For FileIdx = 0 To folder.RecordIds.Count - 1
                Dim FileNameStr As String = folder.FileNameAt(FileIdx)
                Dim namePasses As Boolean = False
                ' Chooses the string to match. For FullPath the owner's display name, the folder
                ' path and the file name are joined with the platform separator, for example
                ' "Owner\Docs\a.txt" on Windows. FolderName gives every file in the folder the
                ' same result.
                Select Case Criteria.Path
                    Case PathMode.EntryName
                        namePasses = True
                    Case PathMode.FileName
                        namePasses = CheckNameMatch(FileNameStr)
                    Case PathMode.FolderName
                        namePasses = CheckNameMatch(folder.GetDisplayName())
                    Case PathMode.RelativePath
                        namePasses = CheckNameMatch(folder.GetPath() & Path.DirectorySeparatorChar & FileNameStr)
                    Case PathMode.FullPath
                        namePasses = CheckNameMatch(folder.Owner.GetDisplayName() & Path.DirectorySeparatorChar & folder.GetPath() & Path.DirectorySeparatorChar & FileNameStr)
                    Case Else
                        Throw New Utilities.UnsupportedPlatformException
                End Select
                If namePasses Then
                    Dim TestFileIdx As Integer = folder.RecordIds(FileIdx)
                    ' The size filter reads the record's Slot value. Empty keeps only 0,
                    ' Incomplete drops 0 and 100, Complete keeps 100 and above, Unknown keeps only
                    ' -1, and Any keeps all. A file that fails jumps to NextFile and is left
                    ' unchanged.
                    Select Case Criteria.Size
                        Case SizeFilter.Empty
                            Percent = CacheRecord.Pool(TestFileIdx).Slot
                            If Percent <> 0 Then GoTo NextFile
                        Case SizeFilter.Incomplete
                            Percent = CacheRecord.Pool(TestFileIdx).Slot
                            If Percent = 0 Or Percent = 100 Then GoTo NextFile
                        Case SizeFilter.Complete
                            Percent = CacheRecord.Pool(TestFileIdx).Slot
                            If Percent < 100 Then GoTo NextFile
                        Case SizeFilter.Unknown
                            Percent = CacheRecord.Pool(TestFileIdx).Slot
                            If Percent <> -1 Then GoTo NextFile
                        Case SizeFilter.Any
                            'Fine...
                    End Select
                    Select Case Criteria.Filter
                        Case FilterKind.Unallocated
                            ' Unallocated skips files whose IsFileChecked flag is set, and Allocated skips
                            ' files whose flag is clear.
                            If folder.IsFileChecked(FileIdx) Then GoTo NextFile
                        Case FilterKind.Allocated
                            If Not folder.IsFileChecked(FileIdx) Then GoTo NextFile
                        Case FilterKind.Either
                            'Fine...
                    End Select
                    ' Only files that passed the name, size and allocation tests reach here.
                    ' Select and Deselect differ only in the second argument of
                    ' OverrideDefaultStateAt.
                    Select Case Criteria.Action
                        Case ActionKind.Select
                            folder.OverrideDefaultStateAt(FileIdx, True, False)
                        Case ActionKind.Deselect
                            folder.OverrideDefaultStateAt(FileIdx, False, False)
                        Case Else
                            Throw New Utilities.UnsupportedPlatformException
                    End Select
                End If
' Target of every GoTo that skips a file without changing its state.
NextFile:
            Next FileIdx

            'Now calculate the select file total size value for the folder.
            folder.CheckedBytes = 0
            ' The total is the sum of FileLength for files whose IsFileChecked flag is set, plus each child
            ' folder's CheckedBytes. For example, flagged files of 100 and 50 and one child at 200 give
            ' 350. A child skipped by the EntryName gate adds its earlier total.
            For Index As Integer = 0 To folder.RecordIds.Count - 1
                ' Runs after the actions so it sees each file's updated flag. These flags feed
                ' both the byte total and the folder's checked and unchecked tallies.
                If folder.IsFileChecked(Index) Then
                    folder.CheckedBytes += CacheRecord.Pool(folder.RecordIds(Index)).FileLength
                    anyChecked = True
                Else
                    anyUnchecked = True
                End If
            Next
            For Index As Integer = 0 To folder.Children.Count - 1
                folder.CheckedBytes += folder.Children(Index).CheckedBytes
            Next

            'Finally, apply the new selection value onto the folder.
            If IsSelPartial Then
                ' Any indeterminate child, or a mix of checked and unchecked among the files and
                ' children, makes the folder indeterminate. A folder with no files and no children
                ' ends Unchecked.
                folder.StoredCheckState = Catalog.CheckStateValue.Indeterminate
            ElseIf (anyUnchecked And anyChecked) Then
                folder.StoredCheckState = Catalog.CheckStateValue.Indeterminate
            ElseIf anyChecked Then
                folder.StoredCheckState = Catalog.CheckStateValue.Checked
            Else
                folder.StoredCheckState = Catalog.CheckStateValue.Unchecked
            End If

            ' isTopLevel is True only for the starting node, so RefreshAncestors runs once per top-level call
            ' and not for every nested folder.
            If isTopLevel Then folder.RefreshAncestors()

        End If

    End Sub

    ''' <summary>
    ''' NameText is enabled only for the second and third scope entries. Only the NamedFile and
    ''' FindFiles branches of OkDialog read it.
    ''' </summary>
    Private Sub ScopeCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScopeCombo.SelectedIndexChanged
        Select Case ScopeCombo.SelectedIndex
            Case 1, 2
                NameText.Enabled = True
            Case Else
                NameText.Enabled = False
        End Select
    End Sub

End Class
