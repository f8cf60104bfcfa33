' Scans one dataset's object blocks and builds a cached folder tree of its file records.
' ScanDataset drives the work: PrepareScan swaps in a fresh set of per-dataset maps, ClassifyBlock
' splits blocks into those whose stored metadata can be reused and those that must be read, and
' batches of read blocks go through ProcessBlock, which hashes and registers objects and collects
' packed name, parent and record entries. FlushBatch saves that metadata and applies it to the
' shared sparse maps. AssignOwners and BuildTree then turn the maps into nodes under the snapshot.
' Nearly all state lives in module fields shared by these steps, so the calls must run in this
' order and only one scan can use them at a time.
Imports System.Threading

Partial Module ObjectScanner
    ''' <summary>
    ''' Set when block 0's master node points at an attribute object beyond that block's own
    ''' objects. While it is set, FlushBatch does not save block 0's metadata. ScanDataset clears it
    ''' at the start of each dataset.
    ''' </summary>
    Private OutOfRangeRefs As Boolean
    Private CurrentSnapshot As CacheEntry
    Private RootNode As Catalog.CatalogNode
    Private BlockCount As Integer
    Private ProcessedCount As Integer
    Private CurrentBuffer As Catalog.BlockChecksum
    Private RootObjectId As Integer
    Private MaxTxg As ULong
    Private FirstObjectId As Integer
    Private TotalObjects As Integer
    Private ObjectsInBlock As Integer
    Private BlockOffset As ULong
    ''' <summary>
    ''' Scratch lists shared by ProcessBlock, ReadZvolProperties and the attribute readers. Each
    ''' user clears them before filling them, so their contents last only until the next call.
    ''' </summary>
    Private TempNames As New List(Of String)
    Private TempValues As New List(Of ULong)
    Private TempBytes As New List(Of Byte())
    ''' <summary>
    ''' Working map used only inside OrderPendingBlocks, keyed by device id. It is emptied in that
    ''' method's Finally block.
    ''' </summary>
    Private GroupedByDevice As SortedList(Of Integer, List(Of Integer)) = New SortedList(Of Integer, List(Of Integer))
    ''' <summary>
    ''' Block ids of the batch being handled: first the deferred blocks, then read batches of up to
    ''' 4096. The Apply methods and FlushBatch read this list, including from queued work, so it
    ''' must not change while they run.
    ''' </summary>
    Private CurrentBatch As List(Of Integer) = New List(Of Integer)()
    ''' <summary>
    ''' One list per processor slot. ClassifyBlock fills these with blocks whose stored metadata is
    ''' incomplete and must be applied without reading the block.
    ''' </summary>
    Friend DeferredBlockIds(-1) As List(Of Integer)
    Private BatchBlocks As List(Of BlockRecord) = New List(Of BlockRecord)()
    Private BatchBuffers As List(Of Catalog.BlockChecksum) = New List(Of Catalog.BlockChecksum)()
    Private BatchReadFailed As List(Of Boolean) = New List(Of Boolean)()
    ''' <summary>
    ''' Inclusive object id ranges covered by the blocks that are read or deferred in this scan.
    ''' Bounds holds the first and last id of each range in pairs. Owner assignment, tree building
    ''' and the final record check walk only these ranges.
    ''' </summary>
    Private UsedRanges As New RangeIndex
    Private SortedIds As New List(Of Integer)
    ''' <summary>
    ''' Per-object block and buffer lists for DispatchObjects, indexed like its objects list. They
    ''' are grown and never shrunk, so the lists are reused across calls.
    ''' </summary>
    Private GroupBlocks As List(Of List(Of BlockRecord)) = New List(Of List(Of BlockRecord))
    Private GroupBuffers As List(Of List(Of Catalog.BlockChecksum)) = New List(Of List(Of Catalog.BlockChecksum))
    ''' <summary>
    ''' Set by FlushPending after every active snapshot has been processed. PrepareScan waits on it
    ''' before it clears ActiveSnapshots.
    ''' </summary>
    Friend FlushSignal As New AutoResetEvent(False)
    ''' <summary>
    ''' Serialises ReadObjectAttributes, which shares AttrBlocks and AttrBuffers between callers.
    ''' </summary>
    Private ReadOnly AttributeLock As Formatter.LockHandle = New Formatter.LockHandle()
    Private ReadOnly AttrBlocks As List(Of BlockRecord) = New List(Of BlockRecord)()
    Private ReadOnly AttrBuffers As List(Of Catalog.BlockChecksum) = New List(Of Catalog.BlockChecksum)()
    ''' <summary>
    ''' Grown to the largest block read so far and refilled before each block, so the parsers never
    ''' see bytes left from an earlier, larger block.
    ''' </summary>
    Private LeafBuffer(-1) As Byte
    Private LeafNames As List(Of String) = New List(Of String)
    Private LeafValues As List(Of ULong) = New List(Of ULong)
    Private LeafBytes As List(Of Byte()) = New List(Of Byte())
    ''' <summary>
    ''' NameLength and NameBuffer hold the name that ParseFatZap is assembling. A chain stops once
    ''' more than 255 bytes have been read, so at most 276 of the 1024 bytes are used.
    ''' </summary>
    Private NameLength As Integer = 0
    Private NameBuffer(1024 - 1) As Byte
    ''' <summary>
    ''' Byte positions of name chunks already followed while parsing one leaf. ParseFatZap clears
    ''' the set once per leaf, not once per entry.
    ''' </summary>
    Private ReadOnly VisitedChunks As New HashSet(Of Integer)
    ''' <summary>
    ''' One node map per processor slot for BuildNodesForSlot. Each slot adds only parents whose id
    ''' maps to that slot, so the maps never share a key.
    ''' </summary>
    Friend PerThreadNodeMaps(-1) As Dictionary(Of Integer, Catalog.CatalogNode)
    ''' <summary>
    ''' PassCount counts ScanDataset calls. RejectedBlockCount counts failed validated solves in
    ''' TryLoadObject.
    ''' </summary>
    Friend PassCount As Long = 0, RejectedBlockCount As Long = 0
    ''' <summary>
    ''' Blocks of the dataset's object list, indexed by block id. TotalObjects is taken from the
    ''' last entry and FindObjectAt binary-searches the list by offset, so it is expected to be in
    ''' offset order.
    ''' </summary>
    Friend AllBlocks As New List(Of BlockRecord)
    ''' <summary>
    ''' ObjectToRecord, ObjectNames and ObjectParents are indexed by object id and sized to
    ''' TotalObjects. They hold the record id, interned name index and parent id, and 0 means none.
    ''' CombinedNodes maps parent ids to the folder nodes built by BuildTree.
    ''' </summary>
    Private ObjectToRecord As New SparseArray(Of Integer)
    Private CombinedNodes As New Dictionary(Of Integer, Catalog.CatalogNode)
    Private ObjectNames As New SparseArray(Of Integer)
    Private ObjectParents As New SparseArray(Of Integer)
    Friend ReadOnly ActiveSnapshots As New HashSet(Of CacheEntry)
    ''' <summary>
    ''' Indexed by block id. PendingMetadata holds metadata that was produced or loaded and is
    ''' waiting for FlushBatch. BlockDone marks blocks whose metadata must not be saved again.
    ''' </summary>
    Private PendingMetadata(-1) As BlockMetadataStore.BlockMetadata
    Private BlockDone(-1) As Boolean
    ''' <summary>
    ''' Second set of the per-dataset maps. SwapBuffers exchanges it with the live set and
    ''' ClearSpares empties the old set in the background, so the clearing overlaps the next scan.
    ''' </summary>
    Private SpareRecords As New SparseArray(Of Integer)
    Private SpareNodes As New Dictionary(Of Integer, Catalog.CatalogNode)
    Private SpareNames As New SparseArray(Of Integer)
    Private SpareParents As New SparseArray(Of Integer)
    Private SpareDone(-1) As Boolean
    Private SpareMetadata(-1) As BlockMetadataStore.BlockMetadata
    ''' <summary>
    ''' Parsed objects and their hashes for the block in ProcessBlock, indexed by slot within the
    ''' block. Both arrays grow with 1024 spare entries and never shrink.
    ''' </summary>
    Private ObjectsInCurrentBlock(-1) As Catalog.Container
    Private ObjectChecksums(-1) As Wide128
    ''' <summary>
    ''' Directories found in the current block, paired by index. DispatchObjects empties both lists
    ''' after visiting them.
    ''' </summary>
    Friend ReadOnly DirectoryObjects As New List(Of Catalog.Container)
    Friend ReadOnly DirectoryIds As New List(Of Integer)
    ''' <summary>
    ''' SpareReady starts set, so the first SwapBuffers does not block. The three Applied events are
    ''' set by the Apply methods only when FlushBatch queues them.
    ''' </summary>
    Private ReadOnly SpareReady As New AutoResetEvent(True)
    Private ReadOnly RecordsApplied As New AutoResetEvent(False)
    Private ReadOnly ParentsApplied As New AutoResetEvent(False)
    Private ReadOnly NamesApplied As New AutoResetEvent(False)
    Private ReadOnly PendingIds As New List(Of Integer)
    ''' <summary>
    ''' One list per processor slot. ClassifyBlock fills these with blocks that must be read, and
    ''' ScanDataset merges them into PendingIds.
    ''' </summary>
    Friend ReadyIdsPerSlot(-1) As List(Of Integer)
    Private ReadOnly MetadataSaved As New AutoResetEvent(False)
    ''' <summary>
    ''' Packed entries for the current block. Each entry holds an object id in the high 32 bits and
    ''' a record id, name index or parent id in the low 32 bits. For object 7 and record 42 the
    ''' entry is 7 &lt;&lt; 32 Or 42 = 30064771114.
    ''' </summary>
    Private ReadOnly RecordEntries As New List(Of Long)
    Private ReadOnly NameEntries As New List(Of Long)
    Private ReadOnly ParentEntries As New List(Of Long)
    ''' <summary>
    ''' Per-object output lists for DispatchObjects. Each one must be empty before an object is
    ''' read, and is cleared again after its visitor runs.
    ''' </summary>
    Friend ReadOnly NameGroups As New List(Of List(Of String))
    Friend ReadOnly ValueGroups As New List(Of List(Of ULong))
    Friend ReadOnly BytesGroups As New List(Of List(Of Byte()))
    ''' <summary>
    ''' Attribute id to length, with -1 for the 65535 marker, and layout id to attribute ids. Both
    ''' are cleared per dataset and copied into an archived snapshot.
    ''' </summary>
    Friend ReadOnly SaAttributeLengths As New Dictionary(Of Integer, Integer)
    Friend ReadOnly SaLayouts As New Dictionary(Of Integer, List(Of Long))
    Friend FallbackBlocks As New List(Of BlockRecord)
    ''' <summary>
    ''' Reused probe for the binary search in FindObjectAt. It is locked during use because it is
    ''' shared.
    ''' </summary>
    Private SearchKey As New BlockRecord

    ''' <summary>
    ''' Parses one read block of 512-byte object slots and records what it finds as packed entries
    ''' in the metadata for blockIndex; block 0 also yields the root object id and the attribute
    ''' tables. A False result makes ScanDataset stop without building a tree. Tolerated failures
    ''' return the IgnoreChecksumErrors setting instead.
    ''' </summary>
    Private Function ProcessBlock(ByVal blockIndex As Integer, ByVal block As BlockRecord, ByVal buffer As Catalog.BlockChecksum, ByVal readFailed As Boolean, ByVal snapshot As CacheEntry) As Boolean
        ' Blocks without a pointer have no data to parse. They count as success only if already
        ' marked good, or when checksum errors are ignored.
        If block.Pointer Is Nothing Then Return block.Status = Catalog.BlockStatus.Good Or AppSettings.IgnoreChecksumErrors

        If readFailed Then Return AppSettings.IgnoreChecksumErrors

        CurrentBuffer = buffer
        BlockOffset = CULng(block.Offset)
        ' Object ids follow from byte offsets at 512 bytes per object. A block at offset 16384
        ' with length 16384 covers ids 32 to 63.
        FirstObjectId = CInt(block.Offset \ 512)
        ObjectsInBlock = CInt(block.Length \ 512)

        ' Blocks with more slots than this fixed cap are refused before the per-object arrays are
        ' sized from ObjectsInBlock.
        If ObjectsInBlock > 2097152 Then
            DiagnosticLogger.LogMessage(StringTable.Get(2078654273), ObjectsInBlock)
            Return AppSettings.IgnoreChecksumErrors
        End If

        Dim metadata As BlockMetadataStore.BlockMetadata = New BlockMetadataStore.BlockMetadata
        ' Only the block at offset 0 holds object 1, which is parsed at byte 512 as the master
        ' node. Its kind decides whether the attribute tables are read.
        If BlockOffset = 0 Then
            TempNames.Clear()
            TempValues.Clear()
            TempBytes.Clear()
            Dim masterNode As Catalog.Container = Catalog.Container.Parse(buffer.Data, 512, Catalog.Container.ReadMode.Normal, False)
            If masterNode Is Nothing Then
                DiagnosticLogger.LogMessage(StringTable.Get(2078652583))
                Return False
            End If
            If masterNode.Kind <> Catalog.ObjectType.DMU_OT_MASTER_NODE AndAlso masterNode.Kind <> Catalog.ObjectType.DMU_OT_ZVOL Then
                DiagnosticLogger.LogMessage(StringTable.Get(2078652549), masterNode.Kind)
                Return False
            End If
            ' For a master node, attribute values are masked to 31 bits. The value under the first
            ' looked-up name becomes the root object id and also the primary node's id; the other
            ' value is the id of the attribute master object.
            If masterNode.Kind = Catalog.ObjectType.DMU_OT_MASTER_NODE Then
                Dim saMasterId As Integer = -1
                Dim registryId As Integer = -1
                Dim layoutsId As Integer = -1
                ReadObjectAttributes(masterNode, TempNames, TempValues, Nothing)
                For i As Integer = 0 To TempNames.Count - 1
                    Dim name As String = TempNames(i)
                    Dim value As ULong = TempValues(i)
                    If name = StringTable.Get(2078654445) Then
                        metadata.RootObjectId = CInt(value And &H7FFFFFFFUL)
                        RootObjectId = CInt(value And &H7FFFFFFFUL)
                        snapshot.GetPrimary().Id = RootObjectId
                    ElseIf name = StringTable.Get(2078652637) Then
                        saMasterId = CInt(value And &H7FFFFFFFUL)
                    End If
                Next
                TempNames.Clear()
                TempValues.Clear()
                TempBytes.Clear()
                ' Ids at or past this block's object count lie outside block 0. They are still
                ' looked up, but they set OutOfRangeRefs, so this block's metadata is not saved.
                If saMasterId >= ObjectsInBlock Then
                    DiagnosticLogger.LogMessage(StringTable.Get(2078652620), saMasterId)
                    OutOfRangeRefs = True
                End If
                If saMasterId >= 0 Then
                    Dim saMaster As Catalog.Container = FindObject(saMasterId)
                    If saMaster Is Nothing Then
                        DiagnosticLogger.LogMessage(StringTable.Get(2078652469))
                    Else
                        ReadObjectAttributes(saMaster, TempNames, TempValues, Nothing)
                        For i As Integer = 0 To TempNames.Count - 1
                            Dim name As String = TempNames(i)
                            Dim value As ULong = TempValues(i)
                            If name = StringTable.Get(2078652425) Then layoutsId = CInt(value)
                            If name = StringTable.Get(2078652423) Then registryId = CInt(value)
                        Next
                    End If
                End If
                ' FindObject searches every block in AllBlocks, so an id beyond block 0 can still
                ' resolve. An id of -1 means the attribute was absent.
                Dim layouts As Catalog.Container = FindObject(layoutsId)
                Dim registry As Catalog.Container = FindObject(registryId)
                If layoutsId >= ObjectsInBlock Then
                    DiagnosticLogger.LogMessage(StringTable.Get(2078652534))
                    OutOfRangeRefs = True
                End If
                If registryId >= ObjectsInBlock Then
                    DiagnosticLogger.LogMessage(StringTable.Get(2078652510))
                    OutOfRangeRefs = True
                End If
                ' Registration must be read before layouts. ReadAttributeLayouts rejects
                ' everything while SaAttributeLengths is empty and drops layouts that name unregistered ids.
                If layouts IsNot Nothing AndAlso registry IsNot Nothing Then
                    ReadAttributeRegistration(registry, metadata)
                    ReadAttributeLayouts(layouts, metadata)
                End If
            End If
        End If

        RecordEntries.Clear()
        NameEntries.Clear()
        ParentEntries.Clear()

        ' The arrays grow with 1024 entries of headroom, so slightly larger later blocks do not
        ' force another allocation.
        If ObjectsInCurrentBlock.Length < ObjectsInBlock Then
            ReDim ObjectsInCurrentBlock(ObjectsInBlock + 1024)
            ReDim ObjectChecksums(ObjectsInBlock + 1024)
        End If
        ' Only the first ObjectsInBlock entries are cleared, because the loops below never index
        ' past them.
        Array.Clear(ObjectsInCurrentBlock, 0, ObjectsInBlock)

        ' LoadObject parses and hashes each slot into ObjectsInCurrentBlock and ObjectChecksums,
        ' always using scratch slot 0.
        For i As Integer = 0 To ObjectsInBlock - 1
            LoadObject(i, 0)
        Next

        ' DispatchObjects empties these lists on every call, so each block starts with none.
        Trace.Assert(DirectoryObjects.Count = 0, StringTable.Get(2078652487))
        Trace.Assert(DirectoryIds.Count = 0, StringTable.Get(2078652851))

        For index As Long = 0 To ObjectsInBlock - 1
            If Utilities.StopRequested Then Return False
            Dim objectId As Long = FirstObjectId + index

            Dim obj As Catalog.Container = ObjectsInCurrentBlock(CInt(index))
            If obj Is Nothing Then Continue For

            ' Objects that name themselves as parent are skipped, unless they are the root or a
            ' volume property object.
            If obj.Kind <> Catalog.ObjectType.DMU_OT_ZVOL_PROP And obj.ParentId = objectId And objectId <> RootObjectId Then
                DiagnosticLogger.LogMessage(StringTable.Get(2078652847), objectId, obj.Kind)
                Continue For
            End If
            ' Objects with flag bit 0 set are skipped entirely.
            If (obj.Flags And 1UL) <> 0 Then Continue For
            Select Case obj.Kind
                Case Catalog.ObjectType.DMU_OT_DIRECTORY_CONTENTS
                    DirectoryIds.Add(CInt(objectId))
                    DirectoryObjects.Add(obj)
                Case Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS
                    ' metadata.MaxTxg keeps the largest modified or creation value among plain
                    ' files. FlushBatch later folds it into the module's MaxTxg, which becomes the
                    ' snapshot timestamp.
                    If obj.ModifiedTicks > metadata.MaxTxg Then metadata.MaxTxg = obj.ModifiedTicks
                    If obj.CreationTicks > metadata.MaxTxg Then metadata.MaxTxg = obj.CreationTicks
                    ' Only objects whose id modulo SampleInterval equals SampleOffset get a
                    ' record. The record is keyed by the slot's hash, so a repeated hash reuses
                    ' the existing record id.
                    If objectId Mod Catalog.SampleInterval = Catalog.SampleOffset Then
                        Dim recordOffset As Long = block.Offset + index * 512
                        Dim recordId As Integer = RegisterRecord(recordOffset, obj, ObjectChecksums(CInt(index)))
                        RecordEntries.Add(objectId << 32 Or recordId)
                        ParentEntries.Add(objectId << 32 Or CLng(obj.ParentId))
                    End If
                Case Catalog.ObjectType.DMU_OT_ZVOL_PROP
                    ' Properties are read only for object 2, in the first block, when that block
                    ' starts at object 0.
                    If objectId = 2 AndAlso FirstObjectId = 0 AndAlso blockIndex = 0 Then
                        ReadZvolProperties(block, objectId, obj)
                    End If
            End Select
        Next
        TrackEnter(StringTable.Get(2078652800))
        ' Directory attributes are read in one grouped pass. CollectDirectoryEntries adds a name
        ' entry and a parent entry for each child.
        DispatchObjects(DirectoryIds, DirectoryObjects, AddressOf CollectDirectoryEntries)
        TrackLeave(StringTable.Get(2078652800))

        If block.Pointer Is Nothing Then BlockDone(blockIndex) = True
        ' StoreMetadata copies the entry lists into arrays, because ProcessBlock clears the lists
        ' at the start of the next block.
        StoreMetadata(blockIndex, block, metadata)

        Return True
    End Function

    ''' <summary>
    ''' Returns the pool id of the record for key, and appends a new record only when none has that
    ''' checksum. Lookup and append share the pool lock, so two threads with the same key get one
    ''' id. A new id is the pool count before the append. Duplicates return inside the lock and skip
    ''' the progress log.
    ''' </summary>
    Private Function RegisterRecord(ByVal offset As Long, ByVal obj As Catalog.Container, ByVal key As Wide128) As Integer
        Dim record As New CacheRecord
        record.Id = CULng(offset)
        record.FileLength = obj.FileLength
        record.ModifiedTicks = obj.ModifiedTicks
        record.CreationTicks = obj.CreationTicks
        Dim recordId As Integer
        SyncLock CacheRecord.Pool
            If CacheRecord.RecordIdByChecksum.TryGetValue(key, recordId) Then Return recordId
            recordId = CInt(CacheRecord.Pool.GetCount())
            CacheRecord.RecordIdByChecksum.Add(key, recordId)
            CacheRecord.Pool.Append(record)
        End SyncLock
        ' Every 100000th new record logs the pool size in millions and the virtual memory in GiB.
        If recordId Mod 100000 = 0 Then
            DiagnosticLogger.LogMessage(StringTable.Get(2078640546), CacheRecord.Pool.GetCount() / 1000000.0, Process.GetCurrentProcess().VirtualMemorySize64 / 1024.0 / 1024.0 / 1024.0)
        End If
        Return recordId
    End Function

    ''' <summary>
    ''' Starts timing a named phase. Calls nest by count: only the first active entry records the
    ''' start time, so overlapping or parallel entries of one name add their wall time once.
    ''' </summary>
    Private Sub TrackEnter(ByVal name As String)
        SyncLock StatsRegistry.Entries
            Dim entry As StatsRegistry.StatsEntry = Nothing
            If Not StatsRegistry.Entries.TryGetValue(name, entry) Then
                entry = New StatsRegistry.StatsEntry
                StatsRegistry.Entries(name) = entry
            End If
            If entry.ActiveCount = 0 Then entry.StartedAt = Now
            entry.ActiveCount += 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends one entry of a named phase. It throws if the name was never entered or was left more
    ''' often than entered. Time is added only when the count falls back to 0: enter at t0, enter at
    ''' t1, leave, then leave at t5 adds t5 - t0.
    ''' </summary>
    Private Sub TrackLeave(ByVal name As String)
        SyncLock StatsRegistry.Entries
            Dim entry As StatsRegistry.StatsEntry = Nothing
            If Not StatsRegistry.Entries.TryGetValue(name, entry) Then
                Throw New ArgumentException(StringTable.Get(2078646356))
            End If
            entry.ActiveCount -= 1
            If entry.ActiveCount < 0 Then
                Throw New ArgumentException(StringTable.Get(2078646697))
            End If
            If entry.ActiveCount = 0 Then
                entry.TotalTicks += Now.Subtract(entry.StartedAt).Ticks
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns blocks to the shared pool until the pool's cache is full; blocks past that point are
    ''' not returned. The list is cleared either way, so callers can reuse it.
    ''' </summary>
    Friend Sub ReleaseBlocks(ByVal blocks As List(Of BlockRecord))
        Dim pool As ObjectPool(Of BlockRecord) = BlockRecord.Pool
        If blocks Is Nothing Then Return
        SyncLock pool.SyncRoot
            For i As Integer = 0 To blocks.Count - 1
                pool.Release(blocks(i))
                If pool.CachedCount() >= pool.MaxCount() Then Exit For
            Next
        End SyncLock
        blocks.Clear()
    End Sub

    ''' <summary>
    ''' Decodes a packed name-table entry: bits 0 to 31 are the byte offset, bits 32 to 47 the page,
    ''' and bits 48 to 59 the UTF-8 length. &amp;H0005000200000010 gives offset 16, page 2 and
    ''' length 5. Index -1 and a zero entry give an empty string.
    ''' </summary>
    Private Function LookupName(ByVal index As Integer) As String
        If index = -1 Then Return String.Empty
        Dim packed As ULong = NameTable.Entries(index)
        If packed = 0 Then Return String.Empty
        Dim offset As ULong = packed And &HFFFFFFFFUL
        Dim page As ULong = (packed >> 32) And &HFFFFUL
        Dim length As ULong = (packed >> 48) And &HFFFUL
        Return Text.Encoding.UTF8.GetString(NameTable.Pages(CInt(page)), CInt(offset), CInt(length))
    End Function

    ''' <summary>
    ''' Writes value least-significant byte first, whatever the machine's byte order.
    ''' </summary>
    Private Sub PutUInt64(ByVal buffer As Byte(), ByVal offset As Integer, ByVal value As ULong)
        For i As Integer = 0 To 7
            buffer(offset + i) = CByte((value >> (i * 8)) And 255UL)
        Next
    End Sub

    ''' <summary>
    ''' Sorts PendingIds with CompareBlockIds. With several devices it also interleaves the ids, one
    ''' per device in turn and in ascending device order, so consecutive reads alternate between
    ''' devices. Block 0 stays first in both cases, and blocks that need no disk read join device 0.
    ''' Device 0 holding a and b plus device 1 holding c gives the order 0, a, c, b.
    ''' </summary>
    Private Sub OrderPendingBlocks()
        Try
            If Catalog.Devices.Count = 1 Then
                PendingIds.Sort(New Comparison(Of Integer)(AddressOf CompareBlockIds))
                Return
            End If

            Dim hasRoot As Boolean = False
            For i As Integer = 0 To PendingIds.Count - 1
                Dim id As Integer = PendingIds(i)
                If id = 0 Then
                    hasRoot = True
                    Continue For
                End If

                Dim device As Integer = 0
                Dim block As BlockRecord = AllBlocks(id)
                ' The device comes from the pointer's first address only.
                If block.Pointer IsNot Nothing AndAlso Not block.Pointer.NeedsNoDiskRead() Then device = block.Pointer.GetAddress(0).DeviceId
                Dim group As List(Of Integer) = Nothing
                If Not GroupedByDevice.TryGetValue(device, group) Then
                    group = New List(Of Integer)(PendingIds.Count)
                    GroupedByDevice.Add(device, group)
                End If
                group.Add(id)
            Next

            For i As Integer = 0 To GroupedByDevice.Count - 1
                GroupedByDevice.Values(i).Sort(New Comparison(Of Integer)(AddressOf CompareBlockIds))
            Next

            PendingIds.Clear()
            If hasRoot Then PendingIds.Add(0)
            Dim positions(GroupedByDevice.Count - 1) As Integer
            Dim allDone As Boolean
            Do
                allDone = True
                For i As Integer = 0 To positions.Length - 1
                    If positions(i) < GroupedByDevice.Values(i).Count Then
                        allDone = False
                        PendingIds.Add(GroupedByDevice.Values(i)(positions(i)))
                        positions(i) += 1
                    End If
                Next
            Loop Until allDone
        Finally
            GroupedByDevice.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Runs in parallel, one call per batch index. A block counts as failed only when both the
    ''' cache read and the mirror repair fail.
    ''' </summary>
    Private Sub ReadBatchBlock(ByVal index As Integer, ByVal slot As Integer)
        Dim block As BlockRecord = BatchBlocks(index)
        Dim buffer As Catalog.BlockChecksum = BatchBuffers(index)
        If Not BlockPointer.TryReadFromCache(buffer, slot) AndAlso Not BlockPointer.TryRepairFromMirror(buffer, slot) Then BatchReadFailed(index) = True
    End Sub

    ''' <summary>
    ''' Builds one snapshot for the dataset under root. It classifies blocks, applies deferred
    ''' metadata, reads and processes pending blocks in batches, then assigns owners and builds the
    ''' tree. The snapshot joins Catalog.Archives only if some object in the used ranges still has a
    ''' record after owner assignment. Early returns archive nothing.
    ''' </summary>
    Friend Sub ScanDataset(ByVal datasetIndex As Integer, ByVal root As Catalog.Container)
        Dim found As Boolean
        PassCount += 1

        Dim node As Catalog.Container
        Dim position As Integer
        Dim block As BlockRecord
        Dim bytesRead As Long
        Dim label As String
        Dim counterAtStart As Long = DiskImage.GetTotalBytesRead(Catalog.PoolDisks)
        bytesRead = 0
        Dim startTime As Date = Now
        node = root
        label = StringTable.Get(2078652917)

        If Catalog.DatasetLabels(datasetIndex) IsNot Nothing Then
            label = LookupName(Catalog.DatasetLabels(datasetIndex).NameTableId)
        End If

        DiagnosticLogger.LogMessage(StringTable.Get(2078652901), label, node.Reference, node.Kind, Formatter.FormatSize(node.GetEndOffset()), node.Txg, datasetIndex)

        node = Nothing

        ' PrepareScan swaps in the cleared map set and sizes it. Fewer than 2 objects, or no
        ' blocks at all, leaves nothing to scan.
        If PrepareScan() = False Then Return
        If TotalObjects < 2 Then Return
        If AllBlocks.Count = 0 Then Return

        Dim snapshot As New CacheEntry
        TrackEnter(StringTable.Get(2078652684))
        Try
            ' Per-dataset state is reset here, because attribute tables and range flags from the
            ' previous dataset would otherwise leak into this one.
            Catalog.Container.Cache.Clear()
            snapshot.Meta = root
            SaAttributeLengths.Clear()
            SaLayouts.Clear()
            OutOfRangeRefs = False

            PendingIds.Clear()
            CurrentBatch.Clear()

            For i As Integer = 0 To ReadyIdsPerSlot.Length - 1
                ReadyIdsPerSlot(i).Clear()
                DeferredBlockIds(i).Clear()
            Next

            ' ClassifyBlock sorts every block into done, to read or deferred. Each slot writes its
            ' own lists so threads do not share one; the lists are merged afterwards.
            ParallelLoop.RunRange(StringTable.Get(2078652799), 0, BlockCount, AddressOf ClassifyBlock, ParallelLoop.ExecutionMode.Default)

            For i As Integer = 0 To ReadyIdsPerSlot.Length - 1
                PendingIds.AddRange(ReadyIdsPerSlot(i))
                CurrentBatch.AddRange(DeferredBlockIds(i))
            Next

            ' Range building starts from LastEnd = -1 and is fed block ranges in ascending block
            ' id order.
            With UsedRanges
                .LastEnd = -1
                .Bounds.Clear()
            End With
            SortedIds.Clear()
            SortedIds.AddRange(PendingIds)
            SortedIds.AddRange(CurrentBatch)
            SortedIds.Sort()
            For i As Integer = 0 To SortedIds.Count - 1
                Dim id As Integer = SortedIds(i)
                UsedRanges.Include(CInt(AllBlocks(id).Offset \ 512), AllBlocks(id).Length \ 512)
            Next
        Finally
            TrackLeave(StringTable.Get(2078652684))
        End Try

        TrackEnter(StringTable.Get(2078652777))
        Try
            Dim deferredCount As Integer = CurrentBatch.Count
            Dim pendingCount As Integer = PendingIds.Count
            Dim total As Integer = BlockCount
            DiagnosticLogger.LogMessage(StringTable.Get(2078652775), deferredCount, CDbl(deferredCount) / CDbl(total), pendingCount, CDbl(pendingCount) / CDbl(total), total - deferredCount - pendingCount, CDbl(total - deferredCount - pendingCount) / CDbl(total))

            ' The attribute tables are seeded from block 0's metadata. That metadata is present
            ' here only if ClassifyBlock deferred block 0, the only case in which it keeps loaded
            ' metadata. A block 0 that is read refills the tables in ProcessBlock instead.
            If PendingMetadata.Length > 0 AndAlso PendingMetadata(0) IsNot Nothing Then
                Dim first As BlockMetadataStore.BlockMetadata = PendingMetadata(0)
                If first.AttributeIds IsNot Nothing Then
                    For Each entry As KeyValuePair(Of Integer, Integer) In first.AttributeIds
                        SaAttributeLengths(entry.Key) = entry.Value
                    Next
                End If
                If first.AttributeLayouts IsNot Nothing Then
                    For Each entry As KeyValuePair(Of Integer, List(Of Long)) In first.AttributeLayouts
                        SaLayouts(entry.Key) = entry.Value
                    Next
                End If
            End If

            ' With no block to read and none deferred there is nothing to apply. Deferred blocks are
            ' applied from their stored metadata before any block is read.
            If PendingIds.Count = 0 AndAlso CurrentBatch.Count = 0 Then Return
            ' This first flush covers only the deferred blocks. ClassifyBlock already marked them
            ' done, so their entries are applied but their metadata is not saved again.
            FlushBatch()
            CurrentBatch.Clear()
        Finally
            TrackLeave(StringTable.Get(2078652777))
        End Try

        TrackEnter(StringTable.Get(2078653070))
        Try
            OrderPendingBlocks()

            position = 0
            While position < PendingIds.Count
                Try
                    ' A batch holds up to 4096 blocks. Ids whose block has no pointer are consumed
                    ' but not added.
                    While position < PendingIds.Count AndAlso CurrentBatch.Count < 4096
                        Dim id As Integer = PendingIds(position)
                        block = AllBlocks(id)
                        If block.Pointer IsNot Nothing Then
                            bytesRead += block.Length
                            CurrentBatch.Add(id)
                            BatchBlocks.Add(block)
                            BatchBuffers.Add(block.Pointer.PrepareRead())
                            BatchReadFailed.Add(False)
                        End If
                        position += 1
                    End While

                    TrackEnter(StringTable.Get(2078653180))
                    ' RunCycle runs after every PrepareRead in the batch and before the buffers
                    ' are checked.
                    WorkerPool.RunCycle()
                    TrackLeave(StringTable.Get(2078653180))

                    TrackEnter(StringTable.Get(2078653167))
                    Try
                        ParallelLoop.RunRange(StringTable.Get(2078653136), 0, CurrentBatch.Count, AddressOf ReadBatchBlock, ParallelLoop.ExecutionMode.Default)
                        For i As Integer = 0 To CurrentBatch.Count - 1
                            ' Blocks are processed one by one on this thread, because ProcessBlock
                            ' uses the module's shared per-block fields. A False result returns at
                            ' once, but the Finally below still flushes what was processed.
                            If ProcessBlock(CurrentBatch(i), BatchBlocks(i), BatchBuffers(i), BatchReadFailed(i), snapshot) = False Then Return
                        Next
                    Finally
                        TrackLeave(StringTable.Get(2078653167))
                    End Try
                Finally
                    ' The batch is flushed and its buffers released even when processing stopped
                    ' early, so stored metadata matches the blocks that were handled.
                    TrackEnter(StringTable.Get(2078653132))
                    FlushBatch()
                    ' at this point, all of required data should be serialized.
                    Catalog.ReleaseBuffers(BatchBuffers)
                    CurrentBatch.Clear()
                    BatchBlocks.Clear()
                    BatchBuffers.Clear()
                    BatchReadFailed.Clear()
                    TrackLeave(StringTable.Get(2078653132))
                End Try
            End While
        Finally
            TrackLeave(StringTable.Get(2078653070))
        End Try

        ' MaxTxg is by now the largest value over all flushed metadata in this dataset.
        snapshot.Timestamp = MaxTxg
        snapshot.Generation = datasetIndex

        TrackEnter(StringTable.Get(2078652989))
        ' Owners must be assigned before BuildTree, which skips objects whose record was removed
        ' here.
        AssignOwners(snapshot)
        TrackLeave(StringTable.Get(2078652989))

        TrackEnter(StringTable.Get(2078652971))
        BuildTree(snapshot)
        TrackLeave(StringTable.Get(2078652971))

        ReleaseBlocks(AllBlocks)

        snapshot.GetPrimary().Complete()
        snapshot.DisplayIndex = StringTable.Get(2078652953) & datasetIndex.ToString(StringTable.Get(2078652945)) & StringTable.Get(2078651518)

        Trace.Assert(snapshot.ParseIndex() = datasetIndex, StringTable.Get(2078652938))

        ' Scans the used ranges in parallel and stops at the first object that still has a record.
        ' found is only ever set to True, so concurrent writes agree.
        found = False
        Parallel.For(0, UsedRanges.RangeCount(),
            Sub(range As Integer, state As ParallelLoopState)
                Dim first As Integer = CInt(UsedRanges.Bounds(range * 2))
                Dim last As Integer = CInt(UsedRanges.Bounds(range * 2 + 1))
                For id As Integer = first To last
                    If ObjectToRecord(id) <> 0 Then
                        found = True
                        state.Stop()
                        Return
                    End If
                Next
            End Sub)

        DiagnosticLogger.LogMessage(StringTable.Get(2078653044), datasetIndex, snapshot.GetDisplayName(), 0, Now.Subtract(startTime).TotalSeconds, Formatter.FormatSize(DiskImage.GetTotalBytesRead(Catalog.PoolDisks) - counterAtStart), Formatter.FormatSize(bytesRead), ActiveSnapshots.Count, CDbl(ProcessedCount) / CDbl(BlockCount))

        ' When a label exists, its name becomes the prefix, and its time fills in a timestamp that
        ' is still 0.
        If Catalog.DatasetLabels(datasetIndex) IsNot Nothing Then
            Dim location As LabelCache.LocationEntry = Catalog.DatasetLabels(datasetIndex)
            snapshot.Prefix = LookupName(location.NameTableId)
            If snapshot.Timestamp = 0 Then snapshot.Timestamp = location.TimeTicks
        End If

        ' Remaps are copied, not shared, because SaAttributeLengths and SaLayouts are cleared for the next
        ' dataset.
        If found Then
            Trace.Assert(snapshot.IndexMap.Count = 0)
            Trace.Assert(snapshot.Groups.Count = 0)

            For Each pair As KeyValuePair(Of Integer, Integer) In SaAttributeLengths
                snapshot.IndexMap.Add(pair.Key, pair.Value)
            Next

            For Each pair As KeyValuePair(Of Integer, List(Of Long)) In SaLayouts
                snapshot.Groups.Add(pair.Key, New List(Of Long)(pair.Value))
            Next

            SyncLock Catalog.Archives
                Catalog.Archives.Add(snapshot)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Visitor for directory objects. Each child value is masked to 31 bits to get the child id,
    ''' which receives a name entry with the interned name and a parent entry pointing at
    ''' directoryId. The directory's own parent entry is added only when its ParentId is positive.
    ''' </summary>
    Private Sub CollectDirectoryEntries(ByVal directoryId As Long, ByVal directory As Catalog.Container, ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
        If directory.ParentId > 0 Then ParentEntries.Add(directoryId << 32 Or CLng(directory.ParentId))
        For i As Integer = 0 To names.Count - 1
            Dim childId As Long = CLng(values(i) And &H7FFFFFFFUL)
            Dim name As String = names(i)
            Trace.Assert(childId >= 0)
            Trace.Assert(Not ((childId And &HFFFFFFFFL) = &HFFFFFFFFL))
            NameEntries.Add(childId << 32 Or NameTable.Intern(name))
            ParentEntries.Add(childId << 32 Or directoryId)
        Next
    End Sub

    ''' <summary>
    ''' Reads the attribute entries of several objects together. The tree solver lists each object's
    ''' data blocks; blocks with cached attributes are served from the cache and the rest are
    ''' prepared, one RunCycle performs the reads, and visitor runs once per object. Cached entries
    ''' come before read ones. Both input lists are emptied afterwards and all buffers and blocks
    ''' released. When ids is Nothing the visitor gets -1.
    ''' </summary>
    Friend Sub DispatchObjects(ByVal ids As List(Of Integer), ByVal objects As List(Of Catalog.Container), ByVal visitor As ObjectVisitor)
        Trace.Assert(ids Is Nothing OrElse ids.Count = objects.Count)
        Trace.Assert(GroupBlocks.Count = GroupBuffers.Count)
        If objects.Count = 0 Then Return

        ' The group lists only grow, so every object index below objects.Count has its own set.
        Do While GroupBlocks.Count < objects.Count
            GroupBlocks.Add(New List(Of BlockRecord))
            GroupBuffers.Add(New List(Of Catalog.BlockChecksum))
            NameGroups.Add(New List(Of String))
            ValueGroups.Add(New List(Of ULong))
            BytesGroups.Add(New List(Of Byte()))
        Loop

        TreeSolver.SolveTree(objects, GroupBlocks, objects.Count, False)

        For i As Integer = 0 To objects.Count - 1
            Trace.Assert(NameGroups(i).Count = 0)
            Trace.Assert(ValueGroups(i).Count = 0)
            Trace.Assert(BytesGroups(i).Count = 0)
            For j As Integer = 0 To GroupBlocks(i).Count - 1
                If GroupBlocks(i)(j).Pointer Is Nothing Then
                    GroupBuffers(i).Add(Nothing)
                ElseIf BlockMetadataStore.TryGetCachedAttributes(GroupBlocks(i)(j).Pointer, NameGroups(i), ValueGroups(i), BytesGroups(i)) Then
                    GroupBuffers(i).Add(Nothing)
                Else
                    GroupBuffers(i).Add(GroupBlocks(i)(j).Pointer.PrepareRead())
                End If
            Next
        Next

        ' One RunCycle serves the prepared reads of all objects.
        WorkerPool.RunCycle()
        For i As Integer = 0 To objects.Count - 1
            Dim obj As Catalog.Container = objects(i)
            Dim id As Long = -1
            If ids IsNot Nothing Then id = ids(i)
            ' data is passed as Nothing, so BytesGroups holds only bytes that came from the
            ' attribute cache.
            ReadAttributeBlocks(GroupBlocks(i), GroupBuffers(i), NameGroups(i), ValueGroups(i), Nothing)
            Trace.Assert(NameGroups(i).Count = ValueGroups(i).Count)
            visitor(id, obj, NameGroups(i), ValueGroups(i), BytesGroups(i))
            NameGroups(i).Clear()
            ValueGroups(i).Clear()
            BytesGroups(i).Clear()
        Next
        For i As Integer = 0 To objects.Count - 1
            Catalog.ReleaseBuffers(GroupBuffers(i))
            ReleaseBlocks(GroupBlocks(i))
            GroupBuffers(i).Clear()
            GroupBlocks(i).Clear()
        Next

        objects.Clear()
        If ids IsNot Nothing Then ids.Clear()
    End Sub

    ''' <summary>
    ''' Logs every property of the volume property object and takes the value under the looked-up
    ''' name as the volume size. If slot 1 of the block is a volume object, it gets that size, a
    ''' record, the root as parent, and a generated name: a fixed prefix plus the formatted size
    ''' with spaces turned into underscores.
    ''' </summary>
    Private Sub ReadZvolProperties(ByVal block As BlockRecord, ByVal objectId As Long, ByVal properties As Catalog.Container)
        DiagnosticLogger.LogMessage(StringTable.Get(2078653318), objectId)

        TempNames.Clear()
        TempValues.Clear()
        ReadObjectAttributes(properties, TempNames, TempValues, Nothing)

        Dim volumeSize As Long = 0
        For i As Integer = 0 To TempNames.Count - 1
            Dim value As Long = CLng(TempValues(i))
            Dim name As String = TempNames(i)
            If name = StringTable.Get(2078653423) Then volumeSize = value
            DiagnosticLogger.LogMessage(StringTable.Get(2078653402), name, value)
        Next

        Dim volume As Catalog.Container = ObjectsInCurrentBlock(1)
        If volume IsNot Nothing AndAlso volume.Kind = Catalog.ObjectType.DMU_OT_ZVOL Then
            volume.FileLength = volumeSize
            Dim recordId As Integer = RegisterRecord(block.Offset + 512, volume, ObjectChecksums(1))
            RecordEntries.Add(1L << 32 Or recordId)
            ParentEntries.Add(1L << 32 Or RootObjectId)
            Dim label As String = StringTable.Get(2078653242) & Formatter.FormatSize(volumeSize).Replace(" "c, "_"c)
            NameEntries.Add(1L << 32 Or NameTable.Intern(label))
        End If
    End Sub

    ''' <summary>
    ''' Each registry value packs the attribute id in bits 0 to 15 and its length in bits 24 to 39;
    ''' a length of 65535 is stored as -1. &amp;H8000005 gives id 5 with length 8. Entries go both
    ''' to SaAttributeLengths and to metadata, so later scans can reuse them.
    ''' </summary>
    Private Sub ReadAttributeRegistration(ByVal registry As Catalog.Container, ByVal metadata As BlockMetadataStore.BlockMetadata)
        If registry.Kind <> Catalog.ObjectType.DMU_OT_SA_ATTR_REGISTRATION Then Return

        TempNames.Clear()
        TempValues.Clear()
        ReadObjectAttributes(registry, TempNames, TempValues, Nothing)
        For i As Integer = 0 To TempNames.Count - 1
            Dim attributeId As Integer = CInt(TempValues(i) And &HFFFFUL)
            Dim attributeLength As Integer = CInt((TempValues(i) >> 24) And &HFFFFUL)
            If attributeLength = 65535 Then attributeLength = -1
            SaAttributeLengths(attributeId) = attributeLength
            If metadata.AttributeIds Is Nothing Then metadata.AttributeIds = New Dictionary(Of Integer, Integer)
            metadata.AttributeIds(attributeId) = attributeLength
        Next
    End Sub

    ''' <summary>
    ''' Each entry's name is the layout id as decimal text, and its bytes are big-endian 16-bit
    ''' attribute ids: 00 05 00 10 gives ids 5 and 16. A layout that names any id missing from
    ''' SaAttributeLengths is dropped whole. An odd trailing byte is ignored, and a non-numeric name
    ''' is skipped through the caught InvalidCastException.
    ''' </summary>
    Private Sub ReadAttributeLayouts(ByVal layouts As Catalog.Container, ByVal metadata As BlockMetadataStore.BlockMetadata)
        If layouts.Kind <> Catalog.ObjectType.DMU_OT_SA_ATTR_LAYOUTS Then Return

        If SaAttributeLengths.Count = 0 Then
            DiagnosticLogger.LogMessage(StringTable.Get(2078653238))
            Return
        End If

        TempNames.Clear()
        TempBytes.Clear()
        ReadObjectAttributes(layouts, TempNames, Nothing, TempBytes)
        For i As Integer = 0 To TempNames.Count - 1
            Try
                Dim data As Byte() = TempBytes(i)
                Dim layoutId As Integer = CInt(TempNames(i))
                Dim attributes(data.Length \ 2 - 1) As Integer
                For j As Integer = 0 To attributes.Length - 1
                    attributes(j) = CUShort(data(j * 2)) << 8 Or data(j * 2 + 1)
                Next

                Dim layout As New List(Of Long)
                Dim unknown As Boolean = False

                For j As Integer = 0 To attributes.Length - 1
                    Dim attributeId As Integer = attributes(j)
                    If Not SaAttributeLengths.ContainsKey(attributeId) Then
                        DiagnosticLogger.LogMessage(StringTable.Get(2078653264), attributeId)
                        unknown = True
                        Exit For
                    End If
                    layout.Add(attributeId)
                Next
                If unknown Then Continue For

                ' Add to map of currently defined System Attribute Layouts.
                SaLayouts(layoutId) = layout
                ' Add to staging area to ultimately be merged with other staging areas and then saved to the ZFS object.
                If metadata.AttributeLayouts Is Nothing Then metadata.AttributeLayouts = New Dictionary(Of Integer, List(Of Long))
                metadata.AttributeLayouts(layoutId) = layout
            Catch ex As InvalidCastException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The first snapshot to reach a record becomes its Source. A later snapshot that compares
    ''' older than or equal to that Source loses the object from its record and parent maps, so
    ''' BuildNodesForSlot leaves it out. A newer snapshot keeps the object and does not change
    ''' Source.
    ''' </summary>
    Private Sub AssignRecordOwner(ByVal objectId As Integer, ByVal slot As Integer)
        Dim recordId As Integer = ObjectToRecord(objectId)
        If recordId = 0 Then Return

        Dim record As CacheRecord = CacheRecord.Pool(recordId)
        If record.Source Is Nothing Then
            Trace.Assert(record.ParentFolder Is Nothing, StringTable.Get(2078647487))
            record.Source = CurrentSnapshot
            Return
        End If
        If CompareSnapshots(CurrentSnapshot, record.Source) <= 0 Then
            ObjectToRecord(objectId) = 0
            ObjectParents(objectId) = 0
        End If
    End Sub

    Private Sub AssignRangeOwners(ByVal range As Integer, ByVal slot As Integer)
        Dim first As Integer = CInt(UsedRanges.Bounds(range * 2))
        Dim last As Integer = CInt(UsedRanges.Bounds(range * 2 + 1))

        ' Ranges longer than twice the last block's object count are split across threads. With 32
        ' objects per block, a 100-object range runs in parallel and a 50-object range runs here.
        If last - first + 1 > 2 * ObjectsInBlock Then
            Parallel.For(first, last + 1, Sub(objectId As Integer)
                                              AssignRecordOwner(objectId, 0)
                                          End Sub)
            Return
        End If

        For objectId As Integer = first To last
            AssignRecordOwner(objectId, 0)
        Next
    End Sub

    Private Sub AssignOwners(ByVal snapshot As CacheEntry)
        ' CurrentSnapshot is published in a module field for the parallel callbacks and cleared
        ' afterwards.
        CurrentSnapshot = snapshot
        ParallelLoop.RunRange(StringTable.Get(2078647467), 0, UsedRanges.RangeCount(), AddressOf AssignRangeOwners, ParallelLoop.ExecutionMode.Default)
        CurrentSnapshot = Nothing
    End Sub

    ''' <summary>
    ''' Copies the block's entry lists into arrays on metadata and parks it in PendingMetadata for
    ''' FlushBatch. Blocks without a pointer are marked complete; the others record the pointer's
    ''' stored size.
    ''' </summary>
    Private Sub StoreMetadata(ByVal blockIndex As Integer, ByVal block As BlockRecord, ByVal metadata As BlockMetadataStore.BlockMetadata)
        metadata.FirstObjectId = FirstObjectId
        If block.Pointer IsNot Nothing Then
            metadata.LogicalSize = block.Pointer.GetStoredSize()
        Else
            metadata.IsComplete = True
        End If
        If RecordEntries.Count > 0 Then
            metadata.RecordEntries = New Long(RecordEntries.Count - 1) {}
            RecordEntries.CopyTo(metadata.RecordEntries)
        End If
        If NameEntries.Count > 0 Then
            metadata.NameEntries = New Long(NameEntries.Count - 1) {}
            NameEntries.CopyTo(metadata.NameEntries)
            For i As Integer = 0 To metadata.NameEntries.Length - 1
                ' A name entry whose object id is all ones in the high half would be rejected
                ' here.
                Trace.Assert(Not (((metadata.NameEntries(i) >> 32) And &HFFFFFFFFL) = &HFFFFFFFFL))
            Next
        End If
        If ParentEntries.Count > 0 Then
            metadata.ParentEntries = New Long(ParentEntries.Count - 1) {}
            ParentEntries.CopyTo(metadata.ParentEntries)
        End If
        PendingMetadata(blockIndex) = metadata
    End Sub

    ''' <summary>
    ''' Lets each active snapshot's primary node process every slot in parallel, then signals
    ''' FlushSignal, which PrepareScan waits on. With no active snapshots it returns without
    ''' signalling.
    ''' </summary>
    Friend Sub FlushPending()
        If ActiveSnapshots.Count = 0 Then Return

        ParallelLoop.Release(ParallelLoop.BeginRangeSplit(StringTable.Get(2078647463), 0, ActiveSnapshots.Count,
            Sub(index As Integer, slot As Integer)
                ActiveSnapshots.ElementAtOrDefault(index).GetPrimary().ProcessSlot(slot)
            End Sub, ParallelLoop.ExecutionMode.Default))

        FlushSignal.Set()
    End Sub

    ''' <summary>
    ''' Counts a node and all its descendants recursively. A root with two childless children gives
    ''' 3.
    ''' </summary>
    Friend Function CountNodes(ByVal node As Catalog.CatalogNode) As Long
        Dim total As Long = 0
        For i As Integer = 0 To node.Children.Count - 1
            total += CountNodes(node.Children(i))
        Next
        Return total + 1
    End Function

    ''' <summary>
    ''' Reads each prepared block, detects its format, and appends the parsed names, values and
    ''' bytes to the output lists. The parsed entries are also cached per block pointer. Blocks
    ''' whose buffer is Nothing were served earlier and are skipped.
    ''' </summary>
    Private Sub ReadAttributeBlocks(ByVal blocks As List(Of BlockRecord), ByVal buffers As List(Of Catalog.BlockChecksum), ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
        Trace.Assert(values Is Nothing OrElse values.Count = names.Count, StringTable.Get(2078647442))
        Trace.Assert(data Is Nothing OrElse data.Count = names.Count, StringTable.Get(2078647425))
        Trace.Assert(blocks.Count = buffers.Count, StringTable.Get(2078647536))

        Dim kind As FeatureFlag
        For i As Integer = 0 To blocks.Count - 1
            Dim block As BlockRecord = blocks(i)
            Dim buffer As Catalog.BlockChecksum = buffers(i)
            If buffer Is Nothing Then Continue For

            If LeafBuffer.Length < block.Length Then ReDim LeafBuffer(CInt(block.Length - 1))

            NativeMethods.FillBytes(LeafBuffer, 0, LeafBuffer.Length)

            If BlockPointer.TryReadFromCache(buffer, 0) OrElse BlockPointer.TryRepairFromMirror(buffer, 0) Then

                ' Only the decompressed size is copied, so the rest of LeafBuffer keeps the fill
                ' written just before.
                Array.Copy(buffer.Data, 0L, LeafBuffer, 0L, buffer.Pointer.GetDecompressedSize())

                ' The format tag comes from the first 8 bytes of block 0 only and is kept for the
                ' object's later blocks. A tag that matches neither format parses nothing, but the
                ' empty lists are still cached.
                If i = 0 Then kind = CType(BitConverter.ToUInt64(LeafBuffer, 0), FeatureFlag)

                LeafNames.Clear()
                LeafValues.Clear()
                LeafBytes.Clear()
                Select Case kind
                    Case FeatureFlag.ZapHeader
                        ParseFatZap(LeafBuffer, CInt(block.Length), LeafNames, LeafValues, LeafBytes)
                    Case FeatureFlag.ZapMicro
                        ParseMicroZap(LeafBuffer, CInt(block.Length), LeafNames, LeafValues, LeafBytes)
                End Select

                ' Entries are stored against the block pointer, so TryGetCachedAttributes can
                ' answer the next request for this block without a read.
                BlockMetadataStore.StoreAttributes(buffer.Pointer, LeafNames, LeafValues, LeafBytes)
                For j As Integer = 0 To LeafNames.Count - 1
                    names.Add(LeafNames(j))
                    If values IsNot Nothing Then values.Add(LeafValues(j))
                    If data IsNot Nothing Then data.Add(LeafBytes(j))
                Next

                LeafNames.Clear()
                LeafValues.Clear()
                LeafBytes.Clear()

            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills names and, when given, values and data with every attribute entry of obj. The lock
    ''' covers the shared block and buffer lists from solve to release. Callers can pass Nothing for
    ''' values or data to skip them.
    ''' </summary>
    Friend Sub ReadObjectAttributes(ByVal obj As Catalog.Container, ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
        names.Clear()
        If values IsNot Nothing Then values.Clear()
        If data IsNot Nothing Then data.Clear()

        SyncLock AttributeLock
            Trace.Assert(AttrBlocks.Count = 0)
            TreeSolver.SolveRoot(obj, AttrBlocks, True)

            Trace.Assert(AttrBuffers.Count = 0)
            For i As Integer = 0 To AttrBlocks.Count - 1
                If AttrBlocks(i).Pointer Is Nothing Then
                    AttrBuffers.Add(Nothing)
                ElseIf BlockMetadataStore.TryGetCachedAttributes(AttrBlocks(i).Pointer, names, values, data) Then
                    AttrBuffers.Add(Nothing)
                Else
                    AttrBuffers.Add(AttrBlocks(i).Pointer.PrepareRead())
                End If
            Next
            If AttrBuffers.Count > 0 Then
                WorkerPool.RunCycle()
                ReadAttributeBlocks(AttrBlocks, AttrBuffers, names, values, data)
            End If

            ReleaseBlocks(AttrBlocks)
            AttrBlocks.Clear()

            Catalog.ReleaseBuffers(AttrBuffers)
            AttrBuffers.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Entries are 64 bytes long and start at byte 64. Each has an 8-byte value at its start and a
    ''' NUL-terminated name from byte 14, read for up to 50 bytes, so the entry at byte 128 has its
    ''' name at 142. Zero values and names that sanitise to empty are skipped. data gets the value's
    ''' 8 bytes from BitConverter.
    ''' </summary>
    Private Sub ParseMicroZap(ByVal leaf As Byte(), ByVal length As Integer, ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
        For position As Integer = 64 To length - 1 Step 64
            Dim value As ULong = BitConverter.ToUInt64(leaf, position)
            If value = 0 Then Continue For

            Dim nameLength As Integer = 0
            While nameLength < 50 AndAlso leaf(position + 14 + nameLength) <> 0
                nameLength += 1
            End While

            Dim name As String = Utilities.SanitizeFileName(Text.Encoding.UTF8.GetString(leaf, position + 14, nameLength))
            If name = String.Empty Then Continue For
            names.Add(name)
            If values IsNot Nothing Then values.Add(value)
            If data IsNot Nothing Then data.Add(BitConverter.GetBytes(value))
        Next
    End Sub

    ''' <summary>
    ''' Walks every 24-byte chunk of a leaf, decodes each entry chunk's name and value by following
    ''' linked chunks, and appends the results. Any entry that indexes past the leaf is dropped by
    ''' the outer catch.
    ''' </summary>
    Private Sub ParseFatZap(ByVal leaf As Byte(), ByVal length As Integer, ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
        ' A leaf without the expected 32-bit tag at byte 24 yields nothing.
        If BitConverter.ToUInt32(leaf, 24) <> &H2AB1EAF Then Return
        VisitedChunks.Clear()
        ' Chunks are 24 bytes long from byte 1072, so chunk index 3 lies at 3 * 24 + 1072 = 1144.
        ' Only chunks tagged 252 start an entry.
        For position As Integer = 1072 To length - 1 Step 24
            Try
                If leaf(position) <> 252 Then Continue For

                Dim valueIntLength As Integer = leaf(position + 1)
                ' The value length is the count at +10 times the integer size at +1, capped at
                ' 16384 bytes. An entry with no name integers at +6 or no value bytes is skipped.
                If Math.Min(CInt(BitConverter.ToUInt16(leaf, position + 6)), 1024) = 0 Then Continue For
                Dim valueLength As Integer = Math.Min(BitConverter.ToUInt16(leaf, position + 10) * valueIntLength, 16384)

                If valueLength = 0 Then Continue For

                ' Chunk indexes are read as signed 16-bit values. A position below 0 skips the
                ' entry; other positions outside the leaf fall to the caught
                ' IndexOutOfRangeException.
                Dim valueChunk As Integer = BitConverter.ToInt16(leaf, position + 8) * 24 + 1072
                Dim nameChunk As Integer = BitConverter.ToInt16(leaf, position + 4) * 24 + 1072

                If valueChunk < 0 Then Continue For
                If nameChunk < 0 Then Continue For

                If leaf(valueChunk) <> 251 Then Continue For
                Dim value As ULong = 0
                ' Only 8-byte values are decoded, by reversing their stored big-endian byte order.
                ' Other sizes leave value at 0 and are available only through data.
                If valueLength = 8 Then
                    Dim raw As ULong = BitConverter.ToUInt64(leaf, valueChunk + 1)
                    value = ((raw >> 56) And &HFFUL) Or
                        (((raw >> 48) And &HFFUL) << 8) Or
                        (((raw >> 40) And &HFFUL) << 16) Or
                        (((raw >> 32) And &HFFUL) << 24) Or
                        (((raw >> 24) And &HFFUL) << 32) Or
                        (((raw >> 16) And &HFFUL) << 40) Or
                        (((raw >> 8) And &HFFUL) << 48) Or
                        ((raw And &HFFUL) << 56)
                End If

                NameLength = 0
                Do
                    ' Each chunk carries 21 name bytes from +1 and the next chunk index at +22.
                    ' The chain ends at 65535, at a chunk tagged other than 251, or at a chunk
                    ' already seen in this leaf.
                    VisitedChunks.Add(nameChunk)

                    If leaf(nameChunk) <> 251 Then Exit Do

                    Array.Copy(leaf, nameChunk + 1, NameBuffer, NameLength, 21)
                    NameLength += 21

                    ' Avoid silly, maybe deadly loops.
                    If NameBuffer(NameLength - 1) = 0 OrElse NameLength > 255 Then Exit Do

                    nameChunk = BitConverter.ToUInt16(leaf, nameChunk + 22)
                    If nameChunk = 65535 Then Exit Do
                    nameChunk = nameChunk * 24 + 1072
                Loop While Not VisitedChunks.Contains(nameChunk)

                ' Trailing NULs from the last chunk are trimmed, so a name that is all padding
                ' ends up empty and is skipped.
                Do While NameLength > 0 AndAlso NameBuffer(NameLength - 1) = 0
                    NameLength -= 1
                Loop

                If NameLength = 0 Then Continue For

                names.Add(Utilities.SanitizeFileName(Text.Encoding.UTF8.GetString(NameBuffer, 0, NameLength)))
                If values IsNot Nothing Then values.Add(value)
                ' Value bytes are gathered 21 at a time along the chunk chain. A chain that ends
                ' early or runs off the leaf leaves the remaining bytes at zero. Only the first
                ' value chunk's tag is checked.
                If data IsNot Nothing Then
                    Dim bytes As Byte() = New Byte(valueLength - 1) {}
                    Dim copied As Integer = 0
                    Dim remaining As Integer = valueLength
                    Do While remaining > 0
                        Try
                            Dim count As Integer = Math.Min(remaining, 21)
                            Array.Copy(leaf, valueChunk + 1, bytes, copied, count)
                            copied += count
                            remaining -= count

                            valueChunk = BitConverter.ToUInt16(leaf, valueChunk + 22)
                            If valueChunk = 65535 Then Exit Do
                            valueChunk = valueChunk * 24 + 1072
                        Catch ex As ArgumentOutOfRangeException
                            Exit Do
                        Catch ex As ArgumentException
                            Exit Do
                        End Try
                    Loop
                    data.Add(bytes)
                End If
            Catch ex As IndexOutOfRangeException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Attaches node to its parent folder, creating parent nodes as needed, and then climbs. It
    ''' stops at a node that already has a parent or that is one of the snapshot's two roots.
    ''' </summary>
    Private Sub LinkToParent(ByVal node As Catalog.CatalogNode, ByVal snapshot As CacheEntry)
        If node Is Nothing Then Return
        If node.GetParent() IsNot Nothing Then Return
        If node Is snapshot.GetPrimary() Then Return
        If node Is snapshot.Secondary Then Return

        Dim objectId As Long = node.Id
        Dim parentId As Integer = ObjectParents(objectId)
        Dim parent As Catalog.CatalogNode = Nothing

        ' A parent id of 0, or a node that is its own parent, goes under Secondary. The root id
        ' goes under the primary node. Any other parent is looked up in CombinedNodes, or created
        ' with its interned name.
        If parentId = 0 Then
            parent = snapshot.Secondary
        ElseIf parentId = objectId Then
            parent = snapshot.Secondary
        ElseIf parentId = RootObjectId Then
            parent = snapshot.GetPrimary()
        ElseIf Not CombinedNodes.TryGetValue(parentId, parent) Then
            parent = New Catalog.CatalogNode
            parent.Id = parentId

            Dim nameIndex As Integer = ObjectNames(parentId)
            If nameIndex <> 0 Then parent.SetName(LookupName(nameIndex))
            CombinedNodes.Add(parentId, parent)
        End If

        ' SetParent may leave the node without a parent, so the child link is added only when it
        ' took. AttachOrphans later moves any parentless node under the primary node.
        node.SetParent(parent)
        If node.GetParent() IsNot Nothing Then
            parent.Children.Add(node)
            Trace.Assert(node.GetParent() Is parent)
        End If

        LinkToParent(node.GetParent(), snapshot)
    End Sub

    ''' <summary>
    ''' Builds folder nodes for one slot by walking every used object and grouping named objects
    ''' with records under their parent's node. Each node receives the record id and name id of each
    ''' child.
    ''' </summary>
    Private Sub BuildNodesForSlot(ByVal index As Integer, ByVal slot As Integer)
        Trace.Assert(index = slot)
        Dim node As Catalog.CatalogNode
        Dim parentId As Integer, nameId As Integer
        Dim nodes As Dictionary(Of Integer, Catalog.CatalogNode) = PerThreadNodeMaps(slot)
        nodes.Clear()
        Dim recordId As Integer
        Dim lastParentId As Integer = -1
        Dim lastNode As Catalog.CatalogNode = Nothing

        Trace.Assert(ObjectNames.Capacity() = ObjectParents.Capacity())
        Trace.Assert(ObjectNames.Capacity() = ObjectToRecord.Capacity())

        For range As Integer = 0 To UsedRanges.RangeCount() - 1
            Dim first As Integer = CInt(UsedRanges.Bounds(range * 2))
            Dim last As Integer = CInt(UsedRanges.Bounds(range * 2 + 1))
            For objectId As Integer = first To last
                nameId = ObjectNames(objectId)
                If nameId = 0 AndAlso Not AppSettings.IncludeUnnamed Then Continue For
                parentId = ObjectParents(objectId)
                If parentId = 0 Then Continue For
                ' Each slot handles only parents whose id modulo ProcessorCount equals it. With 4
                ' slots, parent 10 goes to slot 2, so no parent node is built twice.
                If parentId Mod Utilities.ProcessorCount <> slot Then Continue For

                recordId = ObjectToRecord(objectId)
                If recordId = 0 Then Continue For

                node = Nothing
                ' Consecutive objects often share a parent, so the last node found is reused
                ' without a dictionary lookup.
                If lastParentId = parentId Then
                    node = lastNode
                ElseIf Not nodes.TryGetValue(parentId, node) Then
                    ' The root parent maps to RootNode, which is not added to the slot map.
                    If parentId = RootObjectId Then
                        node = RootNode
                    Else
                        node = New Catalog.CatalogNode
                        node.Id = parentId
                        nodes.Add(parentId, node)
                    End If
                    Dim parentNameId As Integer = ObjectNames(parentId)
                    If parentNameId <> 0 Then node.NameIndex = parentNameId
                    lastParentId = parentId
                    lastNode = node
                End If

                ' Unnamed objects, kept only when IncludeUnnamed is set, get the negated object id
                ' as name id: object 57 gets -57.
                If nameId = 0 Then nameId = -objectId

                CacheRecord.Pool(recordId).ParentFolder = node
                node.RecordIds.Add(recordId)
                node.NameIds.Add(nameId)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the folder tree: per-slot nodes first, then the merged map, then parent links and
    ''' orphan handling. Every node is then stamped with the snapshot as owner.
    ''' </summary>
    Private Sub BuildTree(ByVal snapshot As CacheEntry)
        Trace.Assert(CombinedNodes.Count = 0)
        RootNode = snapshot.GetPrimary()
        ParallelLoop.Release(ParallelLoop.BeginRangeSplit(StringTable.Get(2078647522), 0, Utilities.ProcessorCount, AddressOf BuildNodesForSlot, ParallelLoop.ExecutionMode.Default))
        MergeNodeMaps()
        ' The values are copied to a list first, because LinkToParent adds new ancestor nodes to
        ' CombinedNodes while this loop runs.
        Dim nodes As New List(Of Catalog.CatalogNode)(CombinedNodes.Values)
        For i As Integer = 0 To nodes.Count - 1
            LinkToParent(nodes(i), snapshot)
        Next
        AttachOrphans(snapshot)
        For Each node As Catalog.CatalogNode In CombinedNodes.Values
            node.Owner = snapshot
        Next
        snapshot.GetPrimary().Owner = snapshot
        snapshot.Secondary.Owner = snapshot
    End Sub

    ''' <summary>
    ''' Add would throw on a duplicate key. BuildNodesForSlot gives each parent id to exactly one
    ''' slot, so the keys are disjoint.
    ''' </summary>
    Private Sub MergeNodeMaps()
        For slot As Integer = 0 To PerThreadNodeMaps.Length - 1
            For Each entry As KeyValuePair(Of Integer, Catalog.CatalogNode) In PerThreadNodeMaps(slot)
                CombinedNodes.Add(entry.Key, entry.Value)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Any merged node still without a parent after linking is placed directly under the primary
    ''' node.
    ''' </summary>
    Private Sub AttachOrphans(ByVal snapshot As CacheEntry)
        For Each node As Catalog.CatalogNode In CombinedNodes.Values
            If node.GetParent() IsNot Nothing Then Continue For
            If node Is snapshot.Secondary Then Continue For
            If node Is snapshot.GetPrimary() Then Continue For
            node.SetParent(snapshot.GetPrimary())
            Trace.Assert(node.GetParent() Is snapshot.GetPrimary())
            snapshot.GetPrimary().Children.Add(node)
        Next
    End Sub

    ''' <summary>
    ''' Runs as queued background work after SwapBuffers and empties the spare maps chunk by chunk
    ''' in parallel. It sets SpareReady last, so the next swap cannot take half-cleared maps.
    ''' </summary>
    Private Sub ClearSpares()
        Dim table As SparseArray(Of Integer) = SpareRecords
        If table.Chunks IsNot Nothing Then Parallel.For(0, table.Chunks.Length, New Action(Of Integer)(AddressOf table.ClearChunk))

        SpareNodes.Clear()

        table = SpareNames
        If table.Chunks IsNot Nothing Then Parallel.For(0, table.Chunks.Length, New Action(Of Integer)(AddressOf table.ClearChunk))

        table = SpareParents
        If table.Chunks IsNot Nothing Then Parallel.For(0, table.Chunks.Length, New Action(Of Integer)(AddressOf table.ClearChunk))

        Array.Clear(SpareMetadata, 0, SpareMetadata.Length)
        If SpareDone.Length > 0 Then Array.Clear(SpareDone, 0, SpareDone.Length)
        SpareReady.Set()
    End Sub

    ''' <summary>
    ''' Exchanges the live per-dataset maps with the spare set. It first waits for the previous
    ''' clear to finish, then queues a clear of the set just retired.
    ''' </summary>
    Private Sub SwapBuffers()
        SpareReady.WaitOne()
        Utilities.Swap(SpareRecords, ObjectToRecord)
        Utilities.Swap(SpareNodes, CombinedNodes)
        Utilities.Swap(SpareNames, ObjectNames)
        Utilities.Swap(SpareParents, ObjectParents)
        Utilities.Swap(SpareMetadata, PendingMetadata)
        Utilities.Swap(SpareDone, BlockDone)

        ParallelLoop.QueueAction(StringTable.Get(2078647518), AddressOf ClearSpares)

        MaxTxg = 0
        ' RootObjectId returns to 4 until a block's metadata or block 0 supplies another value.
        RootObjectId = 4
    End Sub

    ''' <summary>
    ''' Writes the record id of each packed entry in the batch's metadata into ObjectToRecord,
    ''' skipping ids at or past TotalObjects. signal is 1 when FlushBatch queues the call and 0 when
    ''' it runs inline; only the queued form sets the event FlushBatch waits on.
    ''' </summary>
    Private Sub ApplyRecords(ByVal signal As Integer)
        For i As Integer = 0 To CurrentBatch.Count - 1
            Dim blockId As Integer = CurrentBatch(i)
            Dim metadata As BlockMetadataStore.BlockMetadata = PendingMetadata(blockId)
            If metadata Is Nothing Then Continue For
            If metadata.RecordEntries Is Nothing Then Continue For

            For j As Integer = 0 To metadata.RecordEntries.Length - 1
                Dim entry As Long = metadata.RecordEntries(j)
                Dim objectId As Long = entry >> 32
                If objectId >= TotalObjects Then Continue For
                Dim recordId As Integer = CInt(entry And &HFFFFFFFFL)
                ObjectToRecord(objectId) = recordId
            Next
        Next

        If signal <> 0 Then RecordsApplied.Set()
    End Sub

    ''' <summary>
    ''' Writes each parent entry into ObjectParents. Entries whose object or parent id lies outside
    ''' 0 to TotalObjects - 1 are dropped.
    ''' </summary>
    Private Sub ApplyParents(ByVal signal As Integer)
        For i As Integer = 0 To CurrentBatch.Count - 1
            Dim blockId As Integer = CurrentBatch(i)
            Dim metadata As BlockMetadataStore.BlockMetadata = PendingMetadata(blockId)
            If metadata Is Nothing Then Continue For
            If metadata.ParentEntries Is Nothing Then Continue For

            For j As Integer = 0 To metadata.ParentEntries.Length - 1
                Dim entry As Long = metadata.ParentEntries(j)
                Dim objectId As Long = entry >> 32
                If objectId < 0 OrElse objectId >= TotalObjects Then Continue For
                Dim parentId As Integer = CInt(entry And &HFFFFFFFFL)
                If parentId < 0 OrElse parentId >= TotalObjects Then Continue For
                ObjectParents(objectId) = parentId
            Next
        Next

        If signal <> 0 Then ParentsApplied.Set()
    End Sub

    ''' <summary>
    ''' Writes each name entry's interned name index into ObjectNames. Object ids at or past
    ''' TotalObjects are skipped.
    ''' </summary>
    Private Sub ApplyNames(ByVal signal As Integer)
        For i As Integer = 0 To CurrentBatch.Count - 1
            Dim blockId As Integer = CurrentBatch(i)
            Dim metadata As BlockMetadataStore.BlockMetadata = PendingMetadata(blockId)
            If metadata Is Nothing Then Continue For
            If metadata.NameEntries Is Nothing Then Continue For

            For j As Integer = 0 To metadata.NameEntries.Length - 1
                Dim entry As Long = metadata.NameEntries(j)
                Dim objectId As Long = entry >> 32
                If objectId >= TotalObjects Then Continue For
                Dim nameId As Integer = CInt(entry And &HFFFFFFFFL)
                ObjectNames(objectId) = nameId
            Next
        Next

        If signal <> 0 Then NamesApplied.Set()
    End Sub

    ''' <summary>
    ''' Saves the batch's pending metadata for blocks not yet marked done and applies its records,
    ''' parents and names to the object maps. It also folds MaxTxg and RootObjectId from the
    ''' metadata, then drops the batch's entries from PendingMetadata.
    ''' </summary>
    Private Sub FlushBatch()
        ' Above 100 blocks, saving and the three apply passes run as queued work while this thread
        ' folds MaxTxg and RootObjectId. The four waits keep CurrentBatch and PendingMetadata
        ' unchanged until all of them finish. Smaller batches do the same steps inline.
        If CurrentBatch.Count > 100 Then
            MetadataSaved.Reset()

            ParallelLoop.QueueAction(StringTable.Get(2078647496), Sub()
                                                                      Parallel.For(0, CurrentBatch.Count, Sub(index As Integer)
                                                                                                              Dim blockId As Integer = CurrentBatch(index)
                                                                                                              If Not BlockDone(blockId) Then
                                                                                                                  ' Block 0 is not saved while OutOfRangeRefs is set.
                                                                                                                  If blockId <> 0 OrElse Not OutOfRangeRefs Then
                                                                                                                      BlockMetadataStore.Save(AllBlocks(blockId).Pointer, PendingMetadata(blockId))
                                                                                                                  End If
                                                                                                              End If
                                                                                                          End Sub)
                                                                      MetadataSaved.Set()
                                                                  End Sub)

            ParallelLoop.QueueIndexed(StringTable.Get(2078647492), AddressOf ApplyRecords, 1)
            ParallelLoop.QueueIndexed(StringTable.Get(2078647358), AddressOf ApplyParents, 1)
            ParallelLoop.QueueIndexed(StringTable.Get(2078647336), AddressOf ApplyNames, 1)

            For i As Integer = 0 To CurrentBatch.Count - 1
                Dim blockId As Integer = CurrentBatch(i)
                Dim metadata As BlockMetadataStore.BlockMetadata = PendingMetadata(blockId)
                If metadata Is Nothing Then Continue For
                If metadata.MaxTxg > MaxTxg Then MaxTxg = metadata.MaxTxg
                ' The last block in batch order with a positive root id wins.
                If metadata.RootObjectId > 0 Then RootObjectId = metadata.RootObjectId
            Next

            MetadataSaved.WaitOne()
            RecordsApplied.WaitOne()
            ParentsApplied.WaitOne()
            NamesApplied.WaitOne()
        Else
            For i As Integer = 0 To CurrentBatch.Count - 1
                Dim blockId As Integer = CurrentBatch(i)
                If BlockDone(blockId) = False Then
                    If (blockId <> 0) OrElse (Not OutOfRangeRefs) Then BlockMetadataStore.Save(AllBlocks(blockId).Pointer, PendingMetadata(blockId))
                End If
            Next
            ApplyRecords(0)
            ApplyParents(0)
            ApplyNames(0)
            For i As Integer = 0 To CurrentBatch.Count - 1
                Dim blockId As Integer = CurrentBatch(i)
                Dim metadata As BlockMetadataStore.BlockMetadata = PendingMetadata(blockId)
                If metadata Is Nothing Then Continue For
                If metadata.MaxTxg > MaxTxg Then MaxTxg = metadata.MaxTxg
                If metadata.RootObjectId > 0 Then RootObjectId = metadata.RootObjectId
            Next
        End If

        ' Entries are dropped once applied, so PendingMetadata holds only blocks that have not
        ' been flushed.
        For i As Integer = 0 To CurrentBatch.Count - 1
            Dim blockId As Integer = CurrentBatch(i)
            PendingMetadata(blockId) = Nothing
        Next
    End Sub

    ''' <summary>
    ''' The hashed buffer is a 40-byte little-endian header (signature, create txg, object size,
    ''' object id, absolute offset) followed by the object's bytes after its first 64. With
    ''' PointerCount of 3 that is 384 + 40 = 424 bytes, capped by what remains in the block. Because
    ''' the id and offset are hashed too, identical content at two places gives two keys.
    ''' </summary>
    Private Sub LoadObject(ByVal index As Integer, ByVal slot As Integer)
        Dim relativeOffset As ULong = CULng(index) * 512UL
        Dim obj As Catalog.Container = Catalog.Container.Parse(CurrentBuffer.Data, CLng(relativeOffset), Catalog.Container.ReadMode.Normal, True)
        ObjectsInCurrentBlock(index) = obj

        If obj Is Nothing Then Return

        Dim data As Byte() = CurrentBuffer.Data
        Dim absoluteOffset As ULong = BlockOffset + relativeOffset
        Dim position As Integer = CInt(relativeOffset)
        Dim objectId As Integer = FirstObjectId + index
        ' Each slot owns one reusable hash buffer in CacheRecord.ChunkBuffers, grown when a longer
        ' object needs it.
        Dim buffer As Byte() = CacheRecord.ChunkBuffers(slot)
        Dim length As Long = obj.PointerCount * 128
        ' With PointerCount 4 and the slot 512 bytes from the block end, min(512, 448) + 40 = 488
        ' bytes are hashed.
        length = Math.Min(length, data.Length - position - 64L) + 40L

        If buffer.Length < length Then
            ReDim buffer(CInt(length - 1L))
            CacheRecord.ChunkBuffers(slot) = buffer
        End If

        Array.Copy(data, position + 64L, buffer, 40L, length - 40L)

        PutUInt64(buffer, 0, CULng(obj.Signature()))
        PutUInt64(buffer, 8, CULng(obj.FileLength))
        PutUInt64(buffer, 16, CULng(obj.ObjectSize))
        PutUInt64(buffer, 24, CULng(objectId))
        PutUInt64(buffer, 32, absoluteOffset)

        ' Calculate checksum.
        Dim low As ULong
        Dim high As ULong
        ' The 128-bit MD5 result is split into two 64-bit halves, forming the Wide128 key that
        ' RegisterRecord deduplicates on.
        NativeMethods.MD5Calc(buffer, 0, CInt(length), low, high)

        ObjectChecksums(index).Low = low
        ObjectChecksums(index).High = high
    End Sub

    ''' <summary>
    ''' Decides per block whether it must be read. Blocks without a pointer are done. Blocks with no
    ''' stored metadata, or with metadata for a different first object, go to the read list.
    ''' Incomplete metadata is deferred, and complete metadata only marks the block done.
    ''' </summary>
    Private Sub ClassifyBlock(ByVal blockId As Integer, ByVal slot As Integer)
        Dim block As BlockRecord = AllBlocks(blockId)
        Dim metadata As BlockMetadataStore.BlockMetadata
        Dim complete As Boolean
        Dim record As CacheRecord
        Dim firstObject As Long = block.Offset \ 512

        If block.Pointer Is Nothing Then
            BlockDone(blockId) = True
            Interlocked.Increment(ProcessedCount)
            Return
        End If

        metadata = BlockMetadataStore.Load(block.Pointer)

        If metadata Is Nothing Then
            ReadyIdsPerSlot(slot).Add(blockId)
            Return
        End If

        ' Metadata recorded for a different first object no longer describes this block, so the
        ' block is read again.
        If metadata.FirstObjectId <> firstObject Then
            ReadyIdsPerSlot(slot).Add(blockId)
            Return
        End If

        If metadata.IsComplete = False Then
            ' Record-only metadata becomes complete once every record has a Source and a ParentFolder
            ' whose NameIndex is not negative. Its entries are then dropped.
            If metadata.NameEntries Is Nothing AndAlso metadata.RecordEntries IsNot Nothing Then
                complete = True
                For i As Integer = 0 To metadata.RecordEntries.Length - 1
                    Dim recordId As Integer = CInt(metadata.RecordEntries(i) And &HFFFFFFFFL)
                    record = CacheRecord.Pool(recordId)
                    If record.Source Is Nothing Then
                        complete = False
                        Exit For
                    End If
                    If record.ParentFolder Is Nothing Then
                        complete = False
                        Exit For
                    End If
                    If record.ParentFolder.NameIndex < 0 Then
                        complete = False
                        Exit For
                    End If
                Next
                If complete Then
                    metadata.IsComplete = True
                    metadata.RecordEntries = Nothing
                    metadata.ParentEntries = Nothing
                End If
            End If
            ' Still-incomplete metadata is kept in PendingMetadata so the first FlushBatch can
            ' apply its entries without reading the block.
            If metadata.IsComplete = False Then
                DeferredBlockIds(slot).Add(blockId)
                PendingMetadata(blockId) = metadata
            End If
        End If

        BlockDone(blockId) = True
        Interlocked.Increment(ProcessedCount)
    End Sub

    ''' <summary>
    ''' Orders snapshots by their root's Txg, and by Generation, the dataset index, when the Txg
    ''' values are equal.
    ''' </summary>
    Private Function CompareSnapshots(ByVal first As CacheEntry, ByVal second As CacheEntry) As Integer
        Dim result As Integer = first.Meta.Txg.CompareTo(second.Meta.Txg)
        If result <> 0 Then Return result
        Return first.Generation.CompareTo(second.Generation)
    End Function

    ''' <summary>
    ''' Checks whether root's data blocks can be resolved all the way to its end offset. The blocks
    ''' go into FallbackBlocks, and the description is logged on every exit.
    ''' </summary>
    Friend Function TryLoadObject(ByVal root As Catalog.Container) As Boolean
        DiagnosticLogger.LogMessage(StringTable.Get(2078647330), Catalog.CurrentPool, root.Reference, root.Kind, Formatter.FormatSize(root.GetEndOffset()), root.Txg)

        ' Roots whose end offset exceeds a fixed limit are refused before any block is solved.
        If root.GetEndOffset() > 17592186044416L Then
            DiagnosticLogger.LogMessage(StringTable.Get(2078647379))
            Return False
        End If

        Dim description As String = String.Empty
        Try
            ReleaseBlocks(FallbackBlocks)
            description = String.Format(StringTable.Get(2078647367), root.Reference, root.Kind, Formatter.FormatSize(root.GetEndOffset()), root.Txg)

            ' When checksum errors are ignored the solve is unvalidated and its result is not
            ' checked. Otherwise a failed validated solve releases the blocks and counts a
            ' rejection.
            If AppSettings.IgnoreChecksumErrors = True Then
                TreeSolver.SolveRoot(root, FallbackBlocks, False)
            ElseIf TreeSolver.SolveRoot(root, FallbackBlocks, True) = False Then
                ReleaseBlocks(FallbackBlocks)
                DiagnosticLogger.LogMessage(StringTable.Get(2078647804))
                RejectedBlockCount += 1
                Return False
            End If

            If FallbackBlocks.Count > 0 Then
                Dim last As BlockRecord = FallbackBlocks(FallbackBlocks.Count - 1)
                ' Success requires the last solved block to reach the end offset: a last block at
                ' 131072 with length 131072 covers an end of 262144.
                If last.Length + last.Offset >= root.GetEndOffset() Then
                    description &= StringTable.Get(2078647773)
                    Return True
                Else
                    DiagnosticLogger.LogMessage(StringTable.Get(2078647758), root.GetEndOffset(), last.Offset, last.Length)
                End If
            Else
                DiagnosticLogger.LogMessage(StringTable.Get(2078647678))
            End If

            Return False
        Finally
            DiagnosticLogger.LogMessage(StringTable.Get(2078615996), description)
        End Try
    End Function

    ''' <summary>
    ''' Resets counters, creates the per-slot lists when the slot count changes, and swaps in
    ''' cleared maps. It then sizes the object maps to TotalObjects and the block arrays to
    ''' BlockCount, and waits for a pending flush. Any exception is logged and returns False.
    ''' </summary>
    Private Function PrepareScan() As Boolean
        Try
            ProcessedCount = 0

            ' The per-slot lists and maps hold one entry per processor slot, made on the first scan.
            If PerThreadNodeMaps.Length <> Utilities.ProcessorCount Then
                ReDim ReadyIdsPerSlot(Utilities.ProcessorCount - 1)
                ReDim DeferredBlockIds(Utilities.ProcessorCount - 1)
                ReDim PerThreadNodeMaps(Utilities.ProcessorCount - 1)
                For i As Integer = 0 To Utilities.ProcessorCount - 1
                    ReadyIdsPerSlot(i) = New List(Of Integer)
                    DeferredBlockIds(i) = New List(Of Integer)
                    PerThreadNodeMaps(i) = New Dictionary(Of Integer, Catalog.CatalogNode)
                Next
            End If

            BlockCount = AllBlocks.Count
            SwapBuffers()

            If AllBlocks.Count > 0 Then
                ' TotalObjects is the last block's end divided by 512. A last block at 1048576
                ' with length 16384 gives 2080 objects.
                TotalObjects = CInt((AllBlocks.Last().Offset + AllBlocks.Last().Length) \ 512)
            Else
                TotalObjects = 0
            End If
            ObjectToRecord.Resize(CULng(TotalObjects))
            ObjectNames.Resize(CULng(TotalObjects))
            ObjectParents.Resize(CULng(TotalObjects))

            ' The block arrays grow with 1024 entries of headroom and never shrink.
            If PendingMetadata.Length < BlockCount Then ReDim PendingMetadata(BlockCount + 1024)
            If BlockDone.Length < BlockCount Then ReDim BlockDone(BlockCount + 1024)

            ' Snapshots from the previous pass must finish FlushPending before the set is cleared.
            If ActiveSnapshots.Count > 0 Then
                FlushSignal.WaitOne()
                ActiveSnapshots.Clear()
            End If

            Return True
        Catch ex As Exception
            DiagnosticLogger.LogMessage(StringTable.Get(2078647642), ex.Message, TotalObjects)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the block holding object index at size bytes per object, loads and caches that block's
    ''' bytes, optionally copies size bytes into output, and parses the object there. It returns
    ''' Nothing when no block covers the offset or the block has no pointer.
    ''' </summary>
    Friend Function FindObjectAt(ByVal index As Integer, ByVal size As Integer, ByVal blocks As List(Of BlockRecord), ByVal output As Byte()) As Catalog.Container
        If blocks.Count = 0 Then Return Nothing

        Trace.Assert(output Is Nothing OrElse Not output.Length < size, StringTable.Get(2078647977))

        Dim block As BlockRecord = Nothing
        Dim position As Integer = 0
        Dim offset As Long = CLng(index) * size

        SyncLock SearchKey
            SearchKey.Offset = offset
            position = blocks.BinarySearch(SearchKey)
        End SyncLock

        If position >= 0 Then
            block = blocks(position)
        Else
            ' A miss returns the bitwise complement of the insertion point, so -position - 1
            ' recovers it, and one less gives the last block starting before offset. For blocks at
            ' 0 and 16384, each 16384 long, offset 20480 gives insertion point 2, so block 1 at
            ' relative offset 4096.
            position = -position - 1
            position -= 1

            If position < 0 Then Return Nothing
            If position >= blocks.Count Then Return Nothing

            block = blocks(position)
            If block.Offset > offset Then Return Nothing
            If offset >= block.Offset + block.Length Then Return Nothing
        End If

        If block Is Nothing Then Return Nothing
        If block.Pointer Is Nothing Then Return Nothing

        Dim relative As Long = offset - block.Offset

        Dim leaf As Byte()
        leaf = BlockMetadataStore.GetCachedLeaf(block.Pointer)
        ' An uncached block is read in full and cached, even if validation fails, so later lookups
        ' reuse the same bytes.
        If leaf Is Nothing Then
            Dim data(CInt(block.Length - 1L)) As Byte

            Trace.Assert(block.Pointer IsNot Nothing, StringTable.Get(2078640272))
            Dim valid As Boolean = block.Pointer.TryReadValidated(data)
            ' Status is set only while it is still 0, so an earlier verdict stands.
            If block.Status = 0 Then
                If valid Then
                    block.Status = Catalog.BlockStatus.Good
                Else
                    block.Status = Catalog.BlockStatus.Bad
                End If
            End If

            leaf = data
            BlockMetadataStore.PutCachedLeaf(block.Pointer, leaf)
        End If

        If output IsNot Nothing Then Array.Copy(leaf, relative, output, 0L, CLng(size))
        Return Catalog.Container.Parse(leaf, relative, Catalog.Container.ReadMode.Normal, False)
    End Function

    ''' <summary>
    ''' Looks up a 512-byte object by id across all dataset blocks, without copying its bytes.
    ''' </summary>
    Private Function FindObject(ByVal objectId As Integer) As Catalog.Container
        Return FindObjectAt(objectId, 512, AllBlocks, Nothing)
    End Function

    ''' <summary>
    ''' Sort order that puts block id 0 first and orders the rest by BlockRecord.Compare.
    ''' </summary>
    Private Function CompareBlockIds(ByVal first As Integer, ByVal second As Integer) As Integer
        If first = 0 AndAlso second = 0 Then
            Return 0
        End If

        If first = 0 Then Return -1
        If second = 0 Then Return 1
        Return BlockRecord.Compare(AllBlocks(first), AllBlocks(second))
    End Function

    ''' <summary>
    ''' Callback shape for DispatchObjects. id is -1 when no id list was given, and the lists are
    ''' cleared after the call returns.
    ''' </summary>
    Friend Delegate Sub ObjectVisitor(ByVal id As Long, ByVal obj As Catalog.Container, ByVal names As List(Of String), ByVal values As List(Of ULong), ByVal data As List(Of Byte()))
End Module
