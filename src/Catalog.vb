Imports System.IO

''' <summary>
''' The scan side of the pool's shared state: the disks, the pool layout, the datasets found and
''' their folder trees, and the flags the passes and the main window share.
''' </summary>
Partial Module Catalog

    ''' <summary>
    ''' The opened member disks or images of the pool, in the order their index is used everywhere.
    ''' </summary>
    Friend PoolDisks As New List(Of DiskImage)
    ''' <summary>
    ''' Per disk, the disk itself first and then its mirror partners.
    ''' </summary>
    Friend DiskMirrors As List(Of Integer)() = New List(Of Integer)(-1) {}
    ''' <summary>
    ''' Per disk, the byte offset where its data area starts.
    ''' </summary>
    Friend DiskDataOffsets As Long() = New Long(-1) {}
    ''' <summary>
    ''' The datasets found, one per row of the main window's list.
    ''' </summary>
    Friend Archives As New List(Of CacheEntry)
    ''' <summary>
    ''' Name and creation time per dataset index (one slot per DependencyIndex.Chunks entry).
    ''' </summary>
    Friend DatasetLabels As New List(Of LabelCache.LocationEntry)
    ''' <summary>
    ''' Pending chunks done by the naming pass; it resumes from here.
    ''' </summary>
    Friend NamedChunkCount As Integer
    ''' <summary>
    ''' The naming pass has finished (also held True for one lookup of it).
    ''' </summary>
    Friend NamingDone As Boolean
    ''' <summary>
    ''' Asks the naming pass to stop after the current chunk.
    ''' </summary>
    Friend StopNaming As Boolean
    ''' <summary>
    ''' Set when the user aborts the run.
    ''' </summary>
    Friend AbortRequested As Boolean
    ''' <summary>
    ''' The mode of the last run that finished.
    ''' </summary>
    Friend LastRunMode As RunMode
    ''' <summary>
    ''' Times on disk count seconds from this moment.
    ''' </summary>
    Friend ReadOnly UnixEpoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' The pool being scanned, for the log.
    ''' </summary>
    Friend CurrentPool As Object
    ''' <summary>
    ''' Only files whose object id modulo SampleInterval equals SampleOffset get a record.
    ''' </summary>
    Friend SampleInterval As Long = 1
    Friend SampleOffset As Long = 0

    ''' <summary>
    ''' The passes the main window starts: ResumeRun and FullRun run a worker, NoRun none.
    ''' </summary>
    Friend Enum RunMode
        NoRun
        ResumeRun
        FullRun
    End Enum

    ''' <summary>
    ''' Check state of an item; the value is also the item's state image index.
    ''' </summary>
    Friend Enum CheckStateValue
        Unchecked = 0
        Checked = 1
        Indeterminate = 2
    End Enum

    ''' <summary>
    ''' Returns every buffer of the list; Nothing entries are passed over. The caller clears the list.
    ''' </summary>
    Friend Sub ReleaseBuffers(ByVal buffers As List(Of BlockChecksum))
        For i As Integer = 0 To buffers.Count - 1
            If buffers(i) IsNot Nothing Then ReleaseResidual(buffers(i))
        Next
    End Sub

    ''' <summary>
    ''' One object (a dnode): its type, the geometry of its block tree and its top-level block
    ''' pointers, and for files the attributes of its bonus area. A dataset's root is the object that
    ''' holds all the others: its data is the dataset's object store.
    ''' </summary>
    Friend NotInheritable Class Container
        Friend Enum ReadMode
            Normal
        End Enum

        ''' <summary>
        ''' Per system attribute layout, the length of each attribute in layout order (0 or less:
        ''' stored in the header). Built from ObjectScanner's tables, so it is cleared per dataset.
        ''' </summary>
        Friend Shared ReadOnly Cache As New Dictionary(Of Integer, Integer())

        Friend Kind As ObjectType
        ''' <summary>
        ''' The type of the bonus area.
        ''' </summary>
        Friend BonusKind As ObjectType
        Friend level As Integer
        Friend PointersPerBlock As Long
        Friend DataBlockSize As Long
        Friend LogicalLength As Long
        Friend block_pointers As BlockPointer() = New BlockPointer(-1) {}
        Friend PointerCount As Integer
        ''' <summary>
        ''' Offset of the bonus area from the start of the object.
        ''' </summary>
        Friend BonusOffset As Integer
        Friend ObjectSize As Long
        ''' <summary>
        ''' The newest birth txg of the top-level block pointers (their BirthTxg word holds it).
        ''' </summary>
        Friend Txg As ULong
        ''' <summary>
        ''' Where a dataset root was read from; Nothing for objects parsed out of a block.
        ''' </summary>
        Friend Reference As ChildRef
        Friend ParentId As Long
        Friend Flags As ULong
        ''' <summary>
        ''' Modification and creation time of a file, in ticks (the restore sets them on the file).
        ''' </summary>
        Friend ModifiedTicks As ULong
        Friend CreationTicks As ULong
        ''' <summary>
        ''' The byte length of a file (a volume's size for a volume).
        ''' </summary>
        Friend FileLength As Long
        Private Header As ULong

        Private Const ZnodeBonus As Integer = 17
        Private Const SaBonus As Integer = 44
        Private Const SaMagic As UInteger = &H2F505AUI

        Friend Function Signature() As ULong
            Return Header
        End Function

        Friend Function GetEndOffset() As Long
            Return LogicalLength
        End Function

        ''' <summary>
        ''' Reads the object at offset. Nothing when the slot holds no object. With useRemaps a
        ''' system attribute bonus is read through ObjectScanner.SaAttributeLengths and SaLayouts, which hold
        ''' the tables of the dataset being scanned.
        ''' </summary>
        Friend Shared Function Parse(ByVal data As Byte(), ByVal offset As Long, ByVal mode As ReadMode, ByVal useRemaps As Boolean) As Container
            If offset < 0 OrElse offset + 512 > data.Length Then Return Nothing
            Dim position As Integer = CInt(offset)
            Dim kind As Integer = data(position)
            Dim indirectShift As Integer = data(position + 1)
            Dim levels As Integer = data(position + 2)
            Dim pointers As Integer = data(position + 3)
            Dim bonusType As Integer = data(position + 4)
            Dim bonusLength As Integer = BitConverter.ToUInt16(data, position + 10)
            Dim size As Integer = 512 * (1 + data(position + 12))
            Dim blockSize As Long = BitConverter.ToUInt16(data, position + 8) * 512L
            Dim lastBlock As ULong = BitConverter.ToUInt64(data, position + 16)
            If kind = 0 OrElse pointers < 1 OrElse pointers > 3 OrElse levels < 1 OrElse blockSize = 0 Then Return Nothing
            If levels > 1 AndAlso (indirectShift < 7 OrElse indirectShift > 24) Then Return Nothing
            If 64 + pointers * 128 + bonusLength > size OrElse position + 64 + pointers * 128 + bonusLength > data.Length Then Return Nothing

            Dim result As New Container
            result.Header = BitConverter.ToUInt64(data, position)
            result.Kind = CType(kind, ObjectType)
            result.BonusKind = CType(bonusType, ObjectType)
            result.level = levels
            result.PointersPerBlock = If(levels > 1, 1L << (indirectShift - 7), 1L)
            result.DataBlockSize = blockSize
            ' The logical size is the blocks up to the last one written; it is capped at Long.MaxValue.
            If lastBlock < CULng(Long.MaxValue \ blockSize) Then result.LogicalLength = CLng(lastBlock + 1UL) * blockSize Else result.LogicalLength = Long.MaxValue
            result.ObjectSize = CLng(BitConverter.ToUInt64(data, position + 24) And &H7FFFFFFFFFFFFFFFUL)
            result.PointerCount = pointers
            result.BonusOffset = 64 + pointers * 128
            result.block_pointers = New BlockPointer(pointers - 1) {}
            For i As Integer = 0 To pointers - 1
                result.block_pointers(i) = BlockPointer.Decode(data, position + 64 + i * 128, False)
                If result.block_pointers(i).BirthTxg > result.Txg Then result.Txg = result.block_pointers(i).BirthTxg
            Next

            Dim bonus As Integer = position + result.BonusOffset
            If bonusType = ZnodeBonus AndAlso bonusLength >= 128 Then
                result.ModifiedTicks = ToTicks(data, bonus + 16)
                result.CreationTicks = ToTicks(data, bonus + 48)
                result.FileLength = CLng(BitConverter.ToUInt64(data, bonus + 80) And &H7FFFFFFFFFFFFFFFUL)
                result.ParentId = CLng(BitConverter.ToUInt64(data, bonus + 88) And &H7FFFFFFFFFFFFFFFUL)
                result.Flags = BitConverter.ToUInt64(data, bonus + 120)
            ElseIf bonusType = SaBonus AndAlso useRemaps Then
                result.ReadAttributes(data, bonus, bonusLength)
            End If
            Return result
        End Function

        ''' <summary>
        ''' A time of two words (seconds, nanoseconds) as ticks; 0 when out of range.
        ''' </summary>
        Private Shared Function ToTicks(ByVal data As Byte(), ByVal position As Integer) As ULong
            Dim seconds As ULong = BitConverter.ToUInt64(data, position)
            Dim nanoseconds As ULong = BitConverter.ToUInt64(data, position + 8)
            If seconds > 253402300799UL - 62135596800UL OrElse nanoseconds >= 1000000000UL Then Return 0UL
            Return CULng(UnixEpoch.Ticks) + seconds * 10000000UL + nanoseconds \ 100UL
        End Function

        ''' <summary>
        ''' Reads the file attributes out of a system attribute bonus: a header (magic, layout number
        ''' and header size, the lengths of the variable attributes), then the attributes of the
        ''' layout, each padded to 8 bytes. Ids are those the file system registers first: 1 = mtime,
        ''' 3 = crtime, 6 = size, 7 = parent, 11 = flags.
        ''' </summary>
        Private Sub ReadAttributes(ByVal data As Byte(), ByVal bonus As Integer, ByVal bonusLength As Integer)
            If bonusLength < 8 OrElse BitConverter.ToUInt32(data, bonus) <> SaMagic Then Return
            Dim info As Integer = BitConverter.ToUInt16(data, bonus + 4)
            Dim layoutId As Integer = info And &H3FF
            Dim layout As List(Of Long) = Nothing
            If Not ObjectScanner.SaLayouts.TryGetValue(layoutId, layout) Then Return

            Dim lengths As Integer() = Nothing
            SyncLock Cache
                If Not Cache.TryGetValue(layoutId, lengths) Then
                    lengths = New Integer(layout.Count - 1) {}
                    For i As Integer = 0 To layout.Count - 1
                        If Not ObjectScanner.SaAttributeLengths.TryGetValue(CInt(layout(i)), lengths(i)) Then Return
                    Next
                    Cache.Add(layoutId, lengths)
                End If
            End SyncLock

            Dim position As Integer = bonus + ((info >> 10) And &H3F) * 8
            Dim variable As Integer = 0
            For i As Integer = 0 To layout.Count - 1
                Dim length As Integer = lengths(i)
                If length <= 0 Then
                    length = BitConverter.ToUInt16(data, bonus + 6 + variable * 2)
                    variable += 1
                End If
                If position + length > bonus + bonusLength Then Return
                Select Case layout(i)
                    Case 1
                        ModifiedTicks = ToTicks(data, position)
                    Case 3
                        CreationTicks = ToTicks(data, position)
                    Case 6
                        FileLength = CLng(BitConverter.ToUInt64(data, position) And &H7FFFFFFFFFFFFFFFUL)
                    Case 7
                        ParentId = CLng(BitConverter.ToUInt64(data, position) And &H7FFFFFFFFFFFFFFFUL)
                    Case 11
                        Flags = BitConverter.ToUInt64(data, position)
                End Select
                position += (length + 7) And Not 7
            Next
        End Sub

        ''' <summary>
        ''' The root object of the object set whose header block lies at reference: the block is
        ''' read and decompressed as reference says (to the first of the header sizes 1, 2 and 4 KiB
        ''' that it fills), and its first object is the root. When the block cannot be read, the
        ''' root has no blocks.
        ''' </summary>
        Friend Shared Function ReadRoot(ByVal reference As ChildRef) As Container
            Dim result As Container = Nothing
            Dim raw As Byte() = New Byte(4095) {}
            If reference.DiskNumber >= 0 AndAlso reference.DiskNumber < PoolDisks.Count AndAlso PoolDisks(reference.DiskNumber).ReadSectors(reference.DiskOffset, raw, raw.Length, 0, 0) Then
                For Each size As Integer In New Integer() {1024, 2048, 4096}
                    Dim data As Byte() = New Byte(size - 1) {}
                    If Decompressor.Decompress(reference.CompressionCode, raw, data, size) >= 512 Then
                        result = Parse(data, 0, ReadMode.Normal, False)
                        Exit For
                    End If
                Next
            End If
            If result Is Nothing Then
                result = New Container
                result.level = 1
            End If
            result.Reference = reference
            Return result
        End Function
    End Class

    ''' <summary>
    ''' What the window shows and restores: a dataset (CacheEntry) or one of its folders
    ''' (CatalogNode), with its check state and the bytes of its checked files.
    ''' </summary>
    Friend MustInherit Class ArchiveItem
        ''' <summary>
        ''' The stored check state.
        ''' </summary>
        Friend StoredCheckState As CheckStateValue = CheckStateValue.Unchecked
        ''' <summary>
        ''' Bytes of the checked files below the item.
        ''' </summary>
        Friend CheckedBytes As Long

        Friend Function GetCheckState() As CheckStateValue
            Return StoredCheckState
        End Function

        Friend Function GetSize() As Long
            Return CheckedBytes
        End Function

        ''' <summary>
        ''' Checks or unchecks every file below the item; with propagate the items above follow.
        ''' </summary>
        Friend MustOverride Sub SetCheckState(ByVal state As CheckStateValue, ByVal propagate As Boolean)
        Friend MustOverride Function GetDisplayName() As String
        ''' <summary>
        ''' The items shown below this one in the folder tree.
        ''' </summary>
        Friend MustOverride Function GetChildItems() As IEnumerable(Of ArchiveItem)
        ''' <summary>
        ''' Restores the checked files below the item into restorePath through
        ''' ArchiveWriter.ResolveAndQueue, counting files and bytes.
        ''' </summary>
        Friend MustOverride Sub RestoreChecked(ByVal restorePath As String, ByRef files As Long, ByRef bytes As Long)
    End Class

    ''' <summary>
    ''' One folder of a dataset's tree: its subfolders, and its files as record ids into
    ''' CacheRecord.Pool with their names (NameTable index, or minus the object id when unnamed)
    ''' and their check flags.
    ''' </summary>
    Friend NotInheritable Class CatalogNode
        Inherits ArchiveItem

        Friend Id As Long
        Friend Owner As CacheEntry
        Friend Children As New List(Of CatalogNode)
        Friend RecordIds As New List(Of Integer)
        Friend NameIds As New List(Of Integer)
        ''' <summary>
        ''' NameTable index of the folder's own name; -1 when it has none.
        ''' </summary>
        Friend NameIndex As Integer = -1
        ''' <summary>
        ''' Figures of the subtree, set by Complete: folders, files, named files, unnamed files,
        ''' bytes of all files, bytes of the largest file, and the depth of the deepest folder.
        ''' </summary>
        Friend FolderCount As Integer
        Friend FileCount As Integer
        Friend NamedFileCount As Integer
        Friend UnnamedFileCount As Integer
        Friend FileBytes As Long
        Friend LargestFileBytes As Long
        Friend MaxDepth As Integer
        Private Name As String
        Private Parent As CatalogNode
        Private ReadOnly Checked As New List(Of Boolean)

        Friend Function GetParent() As CatalogNode
            Return Parent
        End Function

        ''' <summary>
        ''' Refused (the parent stays as it was) when it would make the node its own ancestor.
        ''' </summary>
        Friend Sub SetParent(ByVal node As CatalogNode)
            Dim ancestor As CatalogNode = node
            While ancestor IsNot Nothing
                If ancestor Is Me Then Return
                ancestor = ancestor.Parent
            End While
            Parent = node
        End Sub

        Friend Sub SetName(ByVal text As String)
            Name = text
        End Sub

        ''' <summary>
        ''' The folder's name; the dataset's for its root, the object id for a folder without name.
        ''' </summary>
        Friend Overrides Function GetDisplayName() As String
            If Name IsNot Nothing Then Return Name
            If NameIndex > 0 Then Return NameTable.GetText(NameIndex)
            If Owner IsNot Nothing AndAlso Owner.GetPrimary() Is Me Then Return Owner.GetDisplayName()
            Return Id.ToString()
        End Function

        ''' <summary>
        ''' The folder's path below the dataset's root folder.
        ''' </summary>
        Friend Function GetPath() As String
            Dim path As String = String.Empty
            Dim node As CatalogNode = Me
            While node.Parent IsNot Nothing
                If path.Length = 0 Then path = node.GetDisplayName() Else path = node.GetDisplayName() & IO.Path.DirectorySeparatorChar & path
                node = node.Parent
            End While
            Return path
        End Function

        ''' <summary>
        ''' The name of the index-th file; the object id for a file without name.
        ''' </summary>
        Friend Function FileNameAt(ByVal index As Integer) As String
            If NameIds(index) < 0 Then Return (-NameIds(index)).ToString()
            Return NameTable.GetText(NameIds(index))
        End Function

        ''' <summary>
        ''' Whether the index-th file is checked.
        ''' </summary>
        Friend Function IsFileChecked(ByVal index As Integer) As Boolean
            Return index < Checked.Count AndAlso Checked(index)
        End Function

        ''' <summary>
        ''' Checks or unchecks the index-th file; with propagate the folder and the items above
        ''' follow.
        ''' </summary>
        Friend Sub OverrideDefaultStateAt(ByVal index As Integer, ByVal selected As Boolean, ByVal propagate As Boolean)
            While Checked.Count < RecordIds.Count
                Checked.Add(False)
            End While
            Checked(index) = selected
            If propagate Then
                Refresh()
                RefreshAncestors()
            End If
        End Sub

        Friend Overrides Sub SetCheckState(ByVal state As CheckStateValue, ByVal propagate As Boolean)
            Checked.Clear()
            For i As Integer = 0 To RecordIds.Count - 1
                Checked.Add(state = CheckStateValue.Checked)
            Next
            For Each child As CatalogNode In Children
                child.SetCheckState(state, False)
            Next
            Refresh()
            If propagate Then RefreshAncestors()
        End Sub

        ''' <summary>
        ''' Brings the folders above this one and the dataset in line with its state.
        ''' </summary>
        Friend Sub RefreshAncestors()
            Dim node As CatalogNode = Parent
            While node IsNot Nothing
                node.Refresh()
                node = node.Parent
            End While
            If Owner IsNot Nothing Then Owner.Refresh()
        End Sub

        ''' <summary>
        ''' Sums the checked bytes and sets the state from the files and subfolders.
        ''' </summary>
        Private Sub Refresh()
            Dim anyChecked As Boolean = False
            Dim anyUnchecked As Boolean = False
            CheckedBytes = 0
            For i As Integer = 0 To RecordIds.Count - 1
                If IsFileChecked(i) Then
                    CheckedBytes += CacheRecord.Pool(RecordIds(i)).FileLength
                    anyChecked = True
                Else
                    anyUnchecked = True
                End If
            Next
            For Each child As CatalogNode In Children
                CheckedBytes += child.CheckedBytes
                If child.StoredCheckState <> CheckStateValue.Unchecked Then anyChecked = True
                If child.StoredCheckState <> CheckStateValue.Checked Then anyUnchecked = True
            Next
            If Not anyChecked Then
                StoredCheckState = CheckStateValue.Unchecked
            ElseIf anyUnchecked Then
                StoredCheckState = CheckStateValue.Indeterminate
            Else
                StoredCheckState = CheckStateValue.Checked
            End If
        End Sub

        Friend Overrides Function GetChildItems() As IEnumerable(Of ArchiveItem)
            Return Children
        End Function

        ''' <summary>
        ''' Sorts the tree by name and sets its figures.
        ''' </summary>
        Friend Sub Complete()
            SortEntries()
            FolderCount = 0
            FileCount = RecordIds.Count
            NamedFileCount = 0
            UnnamedFileCount = 0
            FileBytes = 0
            LargestFileBytes = 0
            MaxDepth = 0
            For i As Integer = 0 To RecordIds.Count - 1
                If NameIds(i) < 0 Then UnnamedFileCount += 1 Else NamedFileCount += 1
                Dim length As Long = CacheRecord.Pool(RecordIds(i)).FileLength
                FileBytes += length
                LargestFileBytes = Math.Max(LargestFileBytes, length)
            Next
            For Each child As CatalogNode In Children
                child.Complete()
                FolderCount += child.FolderCount + 1
                FileCount += child.FileCount
                NamedFileCount += child.NamedFileCount
                UnnamedFileCount += child.UnnamedFileCount
                FileBytes += child.FileBytes
                LargestFileBytes = Math.Max(LargestFileBytes, child.LargestFileBytes)
                MaxDepth = Math.Max(MaxDepth, child.MaxDepth + 1)
            Next
        End Sub

        ''' <summary>
        ''' Sorts the folders of the subtree whose id modulo the processor count is slot.
        ''' </summary>
        Friend Sub ProcessSlot(ByVal slot As Integer)
            If Id Mod Utilities.ProcessorCount = slot Then SortEntries()
            For Each child As CatalogNode In Children
                child.ProcessSlot(slot)
            Next
        End Sub

        ''' <summary>
        ''' Orders the subfolders and the files by name; the check flags move with their files.
        ''' </summary>
        Private Sub SortEntries()
            Children.Sort(Function(a As CatalogNode, b As CatalogNode) String.Compare(a.GetDisplayName(), b.GetDisplayName(), StringComparison.OrdinalIgnoreCase))
            Dim keys(RecordIds.Count - 1) As String
            Dim order(RecordIds.Count - 1) As Integer
            For i As Integer = 0 To RecordIds.Count - 1
                keys(i) = FileNameAt(i)
                order(i) = i
            Next
            Array.Sort(keys, order, StringComparer.OrdinalIgnoreCase)
            Dim records As New List(Of Integer)(RecordIds.Count)
            Dim names As New List(Of Integer)(RecordIds.Count)
            Dim flags As New List(Of Boolean)(RecordIds.Count)
            For i As Integer = 0 To order.Length - 1
                records.Add(RecordIds(order(i)))
                names.Add(NameIds(order(i)))
                flags.Add(IsFileChecked(order(i)))
            Next
            RecordIds = records
            NameIds = names
            Checked.Clear()
            Checked.AddRange(flags)
        End Sub

        Friend Overrides Sub RestoreChecked(ByVal restorePath As String, ByRef files As Long, ByRef bytes As Long)
            Dim blocks As New List(Of BlockRecord)
            If Owner IsNot Nothing Then TreeSolver.SolveRoot(Owner.Meta, blocks, False)
            Try
                Restore(restorePath, blocks, files, bytes)
            Finally
                ObjectScanner.ReleaseBlocks(blocks)
            End Try
        End Sub

        ''' <summary>
        ''' Queues the checked files of the folder into folder, then restores each subfolder with
        ''' something checked into a folder of its name. Names already in the folder on disk are
        ''' handed on with their lengths, so the writer's conflict policy sees them.
        ''' </summary>
        Private Sub Restore(ByVal folder As String, ByVal blocks As List(Of BlockRecord), ByRef files As Long, ByRef bytes As Long)
            If Not folder.EndsWith(Path.DirectorySeparatorChar) Then folder &= Path.DirectorySeparatorChar
            Directory.CreateDirectory(folder)
            Dim usedNames As New Dictionary(Of String, Long)
            For Each existing As String In Directory.GetFiles(folder)
                usedNames(Path.GetFileName(existing).ToUpperInvariant()) = New FileInfo(existing).Length
            Next
            For i As Integer = 0 To RecordIds.Count - 1
                If Not IsFileChecked(i) Then Continue For
                Dim record As CacheRecord = CacheRecord.Pool(RecordIds(i))
                Dim source As Container = ObjectScanner.FindObjectAt(CInt(record.Id \ 512UL), 512, blocks, Nothing)
                If source IsNot Nothing Then source.FileLength = record.FileLength
                ArchiveWriter.ResolveAndQueue(record, folder, FileNameAt(i), source, usedNames)
                files += 1
                bytes += record.FileLength
            Next
            For Each child As CatalogNode In Children
                If child.StoredCheckState <> CheckStateValue.Unchecked Then child.Restore(folder & Utilities.SanitizeFileName(child.GetDisplayName()), blocks, files, bytes)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Hands out the blocks of an object's data one at a time. With wholeTree the block tree is
    ''' solved at once; otherwise it is walked as the blocks are asked for, reading one indirect
    ''' block per level at a time, for objects too large to list in memory.
    ''' </summary>
    Friend NotInheritable Class BlockReader
        Private ReadOnly Blocks As New List(Of BlockRecord)
        Private ReadOnly Pending As New List(Of Frame)
        Private Source As Container
        Private Position As Integer
        Private NextOffset As Long

        Private NotInheritable Class Frame
            Friend Pointers As BlockPointer()
            Friend Index As Integer
            Friend Level As Integer
        End Class

        Friend Sub StartObject(ByVal container As Container, ByVal wholeTree As Boolean)
            ObjectScanner.ReleaseBlocks(Blocks)
            Pending.Clear()
            Source = container
            Position = 0
            NextOffset = 0
            If wholeTree Then
                TreeSolver.SolveRoot(container, Blocks, False)
            Else
                Pending.Add(New Frame With {.Pointers = container.block_pointers, .Level = container.level})
            End If
        End Sub

        ''' <summary>
        ''' Copies the next block into target; False after the last.
        ''' </summary>
        Friend Function ReadNext(ByVal target As BlockRecord) As Boolean
            If Position < Blocks.Count Then
                Dim block As BlockRecord = Blocks(Position)
                Position += 1
                target.Pointer = block.Pointer
                target.Status = block.Status
                target.Offset = block.Offset
                target.Length = block.Length
                Return True
            End If
            Do While Pending.Count > 0 AndAlso NextOffset < Source.LogicalLength
                Dim top As Frame = Pending(Pending.Count - 1)
                If top.Index >= top.Pointers.Length Then
                    Pending.RemoveAt(Pending.Count - 1)
                    Continue Do
                End If
                Dim pointer As BlockPointer = top.Pointers(top.Index)
                top.Index += 1
                Dim span As Long = Source.DataBlockSize
                For i As Integer = 2 To top.Level
                    span *= Source.PointersPerBlock
                Next
                Dim children As BlockPointer() = Nothing
                If top.Level > 1 AndAlso pointer IsNot Nothing AndAlso Not pointer.IsHole() Then
                    children = ReadIndirect(pointer)
                    If children IsNot Nothing Then
                        Pending.Add(New Frame With {.Pointers = children, .Level = top.Level - 1})
                        Continue Do
                    End If
                End If
                target.Offset = NextOffset
                target.Length = span
                If pointer Is Nothing OrElse pointer.IsHole() Then
                    target.Pointer = Nothing
                    target.Status = BlockStatus.Good
                ElseIf top.Level > 1 Then
                    target.Pointer = Nothing
                    target.Status = BlockStatus.Bad
                Else
                    target.Pointer = pointer
                    target.Status = BlockStatus.Unknown
                End If
                NextOffset += span
                Return True
            Loop
            Return False
        End Function

        ''' <summary>
        ''' The pointers of an indirect block, from the store or read; Nothing when unreadable.
        ''' </summary>
        Private Function ReadIndirect(ByVal pointer As BlockPointer) As BlockPointer()
            Dim children As BlockPointer() = BlockMetadataStore.GetIndirectPointers(pointer)
            If children IsNot Nothing AndAlso children.Length = Source.PointersPerBlock Then Return children
            children = Nothing
            Dim buffer As BlockChecksum = pointer.PrepareRead()
            WorkerPool.RunCycle()
            Try
                If pointer.GetDecompressedSize() = Source.PointersPerBlock * 128L AndAlso (BlockPointer.TryReadFromCache(buffer, 0) OrElse BlockPointer.TryRepairFromMirror(buffer, 0)) Then
                    children = New BlockPointer(CInt(Source.PointersPerBlock - 1L)) {}
                    BlockPointer.DecodeAll(buffer.Data, children, CInt(Source.PointersPerBlock))
                    BlockMetadataStore.SetIndirectPointers(pointer, children)
                End If
            Finally
                ReleaseResidual(buffer)
            End Try
            Return children
        End Function
    End Class

End Module
