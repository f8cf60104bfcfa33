''' <summary>
''' The figures of the scan that the progress page reads.
''' </summary>
Friend Module Progress
    ''' <summary>Bytes of each disk of Catalog.PoolDisks that the header search has read, and searched.</summary>
    Friend DiskBytesRead As New List(Of Long)
    Friend DiskBytesSearched As New List(Of Long)
    ''' <summary>Object slots of the object sets scanned, and of all object sets found.</summary>
    Friend ObjectSlotsScanned As Long
    Friend ObjectSlotsFound As Long
    ''' <summary>Chunks to check in all; Catalog.NamedChunkCount counts those done.</summary>
    Friend NamingChunkTotal As Long
    ''' <summary>Object sets scanned, and found in all. The scan resumes at ObjectSetsScanned.</summary>
    Friend ObjectSetsScanned As Long
    Friend ObjectSetsFound As Long
End Module

''' <summary>
''' The scan passes that the main window runs on a thread of their own.
''' </summary>
Friend Module Worker
    ''' <summary>The message of a failed run; empty when the run went well.</summary>
    Friend ErrorMessage As String = String.Empty
    ''' <summary>The step that runs now.</summary>
    Friend CurrentStep As Integer
    ''' <summary>Progress within the step: StepProgress of StepTotal. StepTotal is 0 while the step has no measure.</summary>
    Friend StepProgress As Long
    Friend StepTotal As Long

    ''' <summary>
    ''' The codes the header search tries at each sector, one for each decoder of Decompressor.
    ''' </summary>
    Private ReadOnly SearchCodes As Catalog.CompressionType() = {Catalog.CompressionType.ZIO_COMPRESS_OFF, Catalog.CompressionType.ZIO_COMPRESS_LZJB, Catalog.CompressionType.ZIO_COMPRESS_GZIP_1, Catalog.CompressionType.ZIO_COMPRESS_ZLE, Catalog.CompressionType.ZIO_COMPRESS_LZ4, Catalog.CompressionType.ZIO_COMPRESS_ZSTD}

    ''' <summary>
    ''' Goes on with a run on the pool that ScanPool opened: the naming pass from Catalog.NamedChunkCount on, then
    ''' the object sets from Progress.ObjectSetsScanned on.
    ''' </summary>
    Friend Sub ResumeScan(ByVal poolName As Object)
        Try
            CurrentStep = 1
            StepTotal = 0
            AppSettings.IgnoreChecksumErrors = AppSettings.RequestedIgnoreChecksumErrors
            AppSettings.IncludeUnnamed = AppSettings.RequestedIncludeUnnamed
            LabelCache.UpdateEntries()
            CurrentStep = 2
            ScanObjectSets()
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The whole scan of the pool whose disks or image files poolName lists (separated by
    ''' Path.PathSeparator): opens them and starts their readers, reads their labels, searches them
    ''' for object-set headers, indexes those, names the datasets, scans each object set, and logs
    ''' the disks' read figures.
    ''' </summary>
    Friend Sub ScanPool(ByVal poolName As Object)
        Try
            CurrentStep = 1
            StepTotal = 0
            AppSettings.IgnoreChecksumErrors = AppSettings.RequestedIgnoreChecksumErrors
            AppSettings.IncludeUnnamed = AppSettings.RequestedIncludeUnnamed
            Catalog.CurrentPool = poolName
            Catalog.PoolDisks.Clear()
            Catalog.Archives.Clear()
            Catalog.DatasetLabels.Clear()
            Catalog.NamedChunkCount = 0
            DependencyIndex.Chunks.Clear()
            DependencyIndex.ChunkIds.Clear()
            DependencyIndex.PendingChunks.Clear()
            DependencyIndex.ChunkLinks.Clear()
            Progress.DiskBytesRead.Clear()
            Progress.DiskBytesSearched.Clear()
            Progress.ObjectSlotsScanned = 0
            Progress.ObjectSlotsFound = 0
            Progress.ObjectSetsScanned = 0
            For Each path As String In CStr(poolName).Split(IO.Path.PathSeparator)
                Dim disk As DiskImage = FillPattern.OpenDiskImage(path, DiskImage.EntryType.None)
                If disk Is Nothing Then Throw New IO.FileNotFoundException(Nothing, path)
                Catalog.PoolDisks.Add(disk)
                Progress.DiskBytesRead.Add(0)
                Progress.DiskBytesSearched.Add(0)
            Next
            WorkerPool.StartWorkers()

            CurrentStep = 2
            NameValueListReader.ResolveEntries()

            CurrentStep = 3
            Dim found As New Dictionary(Of ULong, Catalog.Container)
            SearchDisks(found)

            CurrentStep = 4
            StepTotal = 0
            IndexChunks(found)

            CurrentStep = 5
            StepTotal = 0
            LabelCache.UpdateEntries()

            CurrentStep = 6
            ScanObjectSets()

            CurrentStep = 7
            StepTotal = 0
            WorkerPool.ReportAndReset()
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads every disk, up to AppSettings.DiskCapGiB GiB of it when that is set, through its worker a
    ''' MiB at a time, and tries each sector as the start of an object-set header: a block that one
    ''' of the decoders turns into a first object of type DMU_OT_DNODE. found keeps each header once,
    ''' by the checksum of its first block pointer, as the root read from the first place it was
    ''' found at; DependencyIndex.ChunkLinks lists every place (disk, byte offset) under that key.
    ''' </summary>
    Private Sub SearchDisks(ByVal found As Dictionary(Of ULong, Catalog.Container))
        Const Piece As Integer = 1048576
        Dim sizes(Catalog.PoolDisks.Count - 1) As Long
        Dim buffers As Byte()() = New Byte(Catalog.PoolDisks.Count - 1)() {}
        Dim raw(4095) As Byte
        Dim header(1023) As Byte
        StepTotal = 0
        StepProgress = 0
        For disk As Integer = 0 To Catalog.PoolDisks.Count - 1
            sizes(disk) = Catalog.PoolDisks(disk).UncompressedSize()
            If AppSettings.DiskCapGiB > 0 Then sizes(disk) = Math.Min(sizes(disk), AppSettings.DiskCapGiB * 1073741824L)
            buffers(disk) = New Byte(Piece + raw.Length - 1) {}
        Next
        StepTotal = sizes.Sum()

        For position As Long = 0 To sizes.Max() - 1 Step Piece
            If Catalog.AbortRequested Then Return
            ' A piece is read with one header's length of the next one, up to the end of the disk.
            For disk As Integer = 0 To Catalog.PoolDisks.Count - 1
                If position >= sizes(disk) Then Continue For
                Dim length As Long = Math.Min(buffers(disk).Length, Catalog.PoolDisks(disk).UncompressedSize() - position)
                Array.Clear(buffers(disk), CInt(length), CInt(buffers(disk).Length - length))
                WorkerPool.QueueWork(disk, position, length, buffers(disk), 0)
            Next
            WorkerPool.RunCycle()

            For disk As Integer = 0 To Catalog.PoolDisks.Count - 1
                If position >= sizes(disk) Then Continue For
                Dim length As Long = Math.Min(Piece, sizes(disk) - position)
                Progress.DiskBytesRead(disk) = position + length
                For offset As Integer = 0 To CInt(length) - 512 Step 512
                    Array.Copy(buffers(disk), offset, raw, 0, raw.Length)
                    For Each code As Catalog.CompressionType In SearchCodes
                        Array.Clear(header, 0, header.Length)
                        If Decompressor.Decompress(code, raw, header, header.Length) < 512 Then Continue For
                        Dim first As Catalog.Container = Catalog.Container.Parse(header, 0, Catalog.Container.ReadMode.Normal, False)
                        If first Is Nothing OrElse first.Kind <> Catalog.ObjectType.DMU_OT_DNODE Then Continue For

                        Dim root As Catalog.Container = Catalog.Container.ReadRoot(New ChildRef With {.CompressionCode = code, .DiskNumber = disk, .DiskOffset = position + offset})
                        Dim id As ULong = first.block_pointers(0).Checksum.Low
                        Dim links As List(Of Wide128) = Nothing
                        If Not DependencyIndex.ChunkLinks.TryGetValue(id, links) Then
                            links = New List(Of Wide128)
                            DependencyIndex.ChunkLinks.Add(id, links)
                            found.Add(id, root)
                        End If
                        links.Add(New Wide128(CULng(disk), CULng(position + offset)))
                        Exit For
                    Next
                Next
                Progress.DiskBytesSearched(disk) = position + length
                StepProgress += length
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills DependencyIndex: the headers found, newest first, become the chunks (the object sets
    ''' to scan, Progress.ObjectSetsFound of them); the pool's own object set of each uberblock the labels hold,
    ''' at the first copy that a known device maps to a disk, becomes a pending chunk for the naming
    ''' pass.
    ''' </summary>
    Private Sub IndexChunks(ByVal found As Dictionary(Of ULong, Catalog.Container))
        Dim ids As New List(Of ULong)(found.Keys)
        ids.Sort(Function(a, b) DependencyIndex.CompareContainers(found(a), found(b)))
        For Each id As ULong In ids
            DependencyIndex.Chunks.Add(found(id).Reference)
            DependencyIndex.ChunkIds.Add(id)
            Progress.ObjectSlotsFound += ObjectSlots(found(id))
        Next
        Progress.ObjectSetsFound = DependencyIndex.Chunks.Count

        Dim seen As New HashSet(Of ULong)
        For Each pointer As BlockPointer In NameValueListReader.rootPointers
            If Not seen.Add(pointer.BirthTxg) Then Continue For
            For index As Integer = 0 To pointer.GetAddressCount() - 1
                Dim address As Catalog.DiskAddress = pointer.GetAddress(index)
                Dim device As Catalog.Dnode = Nothing
                If address.AllocatedSize = 0 OrElse Not Catalog.Devices.TryGetValue(address.DeviceId, device) Then Continue For
                Dim slot As Catalog.ObjectSlot = Catalog.MapColumns(address.Offset * 512L, pointer.GetStoredSize(), device.ChildCount, device.ParityCount, device.GetSectorShift()).First(Function(s) s.ParityFlag = 0)
                Dim target As Integer = CInt(device.ChildDisks(slot.ChildIndex))
                If target < 0 Then Continue For
                DependencyIndex.PendingChunks.Add(New ChildRef With {.CompressionCode = pointer.CompressionMethod, .DiskNumber = target, .DiskOffset = slot.ChildOffset + Catalog.DiskDataOffsets(target)})
                Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' Scans the object sets from Progress.ObjectSetsScanned on: each root whose block tree loads is scanned into
    ''' a dataset of Catalog.Archives, whose folders are then sorted.
    ''' </summary>
    Private Sub ScanObjectSets()
        StepTotal = 0
        StepProgress = Progress.ObjectSetsScanned
        StepTotal = DependencyIndex.Chunks.Count
        For index As Integer = CInt(Progress.ObjectSetsScanned) To DependencyIndex.Chunks.Count - 1
            If Catalog.AbortRequested Then Return
            Dim root As Catalog.Container = Catalog.Container.ReadRoot(DependencyIndex.Chunks(index))
            Dim count As Integer = Catalog.Archives.Count
            If ObjectScanner.TryLoadObject(root) Then
                ObjectScanner.AllBlocks.Clear()
                ObjectScanner.AllBlocks.AddRange(ObjectScanner.FallbackBlocks)
                ObjectScanner.FallbackBlocks.Clear()
                ObjectScanner.ScanDataset(index, root)
                If Catalog.Archives.Count > count Then
                    ObjectScanner.ActiveSnapshots.Add(Catalog.Archives.Last())
                    ObjectScanner.FlushPending()
                End If
            End If
            Progress.ObjectSlotsScanned += ObjectSlots(root)
            Progress.ObjectSetsScanned = index + 1
            StepProgress = index + 1
        Next
    End Sub

    ''' <summary>
    ''' The object slots of an object set: 512 bytes each, up to the 2^44 bytes TryLoadObject takes.
    ''' </summary>
    Private Function ObjectSlots(ByVal root As Catalog.Container) As Long
        Return Math.Min(root.GetEndOffset(), 17592186044416L) \ 512
    End Function
End Module
