''' <summary>
''' Single or concatenated raw ZFS VDEV files
''' </summary>
Partial Friend NotInheritable Class PackedFileStore
    Inherits FixedTypeNode

    ''' <summary>
    ''' Open source streams indexed by file index. AttachFile grows the array with ReDim Preserve,
    ''' so each file's stream sits at the index that chunkFiles records for its chunks.
    ''' </summary>
    Private sourceFiles As System.IO.FileStream() = New System.IO.FileStream() {}
    ''' <summary>
    ''' Bytes per chunk, taken from the index label as sector size times sectors per chunk. It stays
    ''' -1 until such a label is read, and OpenSource rejects any value outside 1 to
    ''' Integer.MaxValue.
    ''' </summary>
    Private blockSize As Long = -1

    ''' <summary>
    ''' These four lists run in parallel, one entry per chunk in global order across all attached
    ''' files: the file index, the byte offset inside that file, whether the chunk is deflated, and
    ''' its stored length. Chunk n holds logical bytes n*blockSize up to (n+1)*blockSize.
    ''' </summary>
    Private ReadOnly chunkFiles As New List(Of Integer)
    Private ReadOnly chunkOffsets As New List(Of ULong)
    Private ReadOnly chunkCompressed As New List(Of Boolean)
    Private ReadOnly chunkLengths As New List(Of Long)
    Private mainFile As String

    ''' <summary>
    ''' The media currently being written. It is replaced at each rollover in FlushBuffer and is
    ''' Nothing before CreateDestination and after Unmount.
    ''' </summary>
    Private targetStream As System.IO.FileStream
    Private sourceKind As StoreFormat

    Private openMode As DiskImage.EntryType
    Private targetBase As String
    Private mediaCount As Integer = 0
    ''' <summary>
    ''' Reported native size, computed from the index label's sector count times its sector size.
    ''' </summary>
    Private uncompressedBytes As Long
    ''' <summary>
    ''' Sum of the lengths of every attached file.
    ''' </summary>
    Private compressedBytes As Long
    ''' <summary>
    ''' rawBuffer is sized to the longest stored chunk and inflateBuffer to one block, so
    ''' ReadSectors can reuse both for any chunk. Both are shared and are only touched under
    ''' StreamLock.
    ''' </summary>
    Private rawBuffer As Byte() = New Byte() {}
    Private inflateBuffer As Byte() = New Byte() {}

    ''' <summary>
    ''' On the write side, writePosition is the next logical byte expected and chunkStart is the
    ''' logical offset of the first byte held in chunkBuffer. Their difference is the fill level of
    ''' the buffer.
    ''' </summary>
    Private writePosition As Long = 0
    Private chunkStart As Long = 0
    ''' <summary>
    ''' An upper bound of 262143 gives 262,144 bytes, which is one uncompressed chunk.
    ''' </summary>
    Private ReadOnly chunkBuffer(262143) As Byte
    ''' <summary>
    ''' File offsets of the compressed chunks written since the last table. WriteChunkTable writes
    ''' them out and clears the list.
    ''' </summary>
    Private ReadOnly chunkPositions As New List(Of Long)
    ''' <summary>
    ''' One header object reused as a placeholder. It is written at sectionPosition before the
    ''' chunks of a section and later patched in place by WriteChunkTable with the section's end and
    ''' size.
    ''' </summary>
    Private ReadOnly sectionHeader As New ChunkHeader With {.Type = "ZFS_REC_DS_01"}
    Private sectionPosition As Long

    Friend Overrides ReadOnly Property Summary As String
        Get
            Return String.Format("Raw ZFS VDEV file ""{0}""", mainFile)
        End Get
    End Property

    Protected Overrides ReadOnly Property ShortKindName As String
        Get
            Return "RawZfsVdev"
        End Get
    End Property

    Friend Overrides ReadOnly Property IsAvailable As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The setter always throws. The getter throws for any source kind other than the two handled.
    ''' </summary>
    Public Overrides Property Details As String
        Get
            Dim cat As String

            Select Case sourceKind
                Case StoreFormat.SingleFile
                    cat = "Single raw ZFS VDEV"

                Case StoreFormat.Concatenated
                    cat = "Multiple concatenated raw ZFS VDEV pieces"

                Case Else
                    Throw New Utilities.UnsupportedPlatformException
            End Select

            Return String.Format("{0}: ""{1}""", cat, mainFile)
        End Get
        Set(value As String)
            Throw New InvalidOperationException("The location of this source cannot be changed.")
        End Set
    End Property

    Friend Overrides ReadOnly Property UncompressedSize As Long
        Get
            Return uncompressedBytes
        End Get
    End Property

    Friend Overrides ReadOnly Property CompressedSize As Long
        Get
            Return compressedBytes
        End Get
    End Property

    Friend Overrides ReadOnly Property FormatKind As DiskImage.ImageFormat
        Get
            Return DiskImage.ImageFormat.Ewf
        End Get
    End Property

    ''' <summary>
    ''' Opens one file, checks its 13-byte leading header, then walks the chain of 76-byte labels
    ''' twice. The first pass records each label's payload span and reads block size and total size
    ''' from any index label. The second pass appends the entries of each chunk table to the global
    ''' chunk lists. The first pass must finish first, because the last entry of each table takes
    ''' its length from those spans.
    ''' </summary>
    Private Sub AttachFile(fileName As String, fileIndex As Integer)
        Dim stream As System.IO.FileStream
        Dim position As Long
        Dim buffer As Byte() = New Byte(128 - 1) {}
        Dim header As ChunkHeader
        Dim ranges As RangeIndex

        ' Growing the array only when needed keeps earlier streams in place. fileIndex is expected
        ' to be the next free slot.
        If sourceFiles.Length <= fileIndex Then
            ReDim Preserve sourceFiles(fileIndex)
        End If

        WriteLog("OpenRead(""{0}"", {1})",
                 fileName, fileIndex)

        stream = New System.IO.FileStream(fileName,
                                          System.IO.FileMode.Open,
                                          System.IO.FileAccess.Read)
        sourceFiles(fileIndex) = stream
        ' Counted as soon as the file opens, before any of the validation below can throw.
        compressedBytes += stream.Length

        ' 128 bytes is enough for any of the three header layouts, which are 13, 76 and 94 bytes
        ' long.
        stream.Read(buffer, 0, buffer.Length)

        Dim fileHeader As New FileHeader
        Utilities.ReadStructOffset(buffer, 0, fileHeader)
        WriteLog("VDEV ID {0}", fileHeader.ToString)

        ' Segment numbers start at 1, matching CreateMedia, which writes mediaIndex + 1.
        System.Diagnostics.Trace.Assert(fileHeader.SegmentNumber = fileIndex + 1, String.Format("""{0}"" contains {1} byte(s) of user data", fileName, fileIndex))

        '
        ' Find ZFS labels
        '
        position = 13
        ' Labels start right after the 13-byte file header. Each label is 76 bytes followed by its
        ' payload, and its NextOffset points to the next label.
        header = New ChunkHeader
        ranges = New RangeIndex
        ' The loop runs only while a full 76-byte label plus at least one payload byte remains
        ' before the end of the file.
        While position + 76 < stream.Length
            stream.Seek(position, System.IO.SeekOrigin.Begin)
            stream.Read(buffer, 0, buffer.Length)

            Utilities.ReadStructOffset(buffer, 0, header)
            WriteLog("Label data @{0:X}: {1}",
                     position,
                     header.ToString)

            ' Records the payload span between the end of this label and the next label. For
            ' example, a label at 0x100 with NextOffset 0x300 gives a span starting at 0x14C of
            ' 0x1B4 bytes.
            ranges.Include(position + 76, header.NextOffset - position - 76)

            Select Case header.Type
                Case "ZFS_REC_BLS_03",
                     "ZFS_REC_BLS_04"

                    ' The index payload follows its label. Only Marshal.SizeOf(index), 94 bytes,
                    ' is read into the front of buffer; the rest of buffer keeps older bytes that
                    ' the struct does not cover.
                    Dim index As IndexHeader = New IndexHeader
                    stream.Seek(position + 76, System.IO.SeekOrigin.Begin)
                    stream.Read(buffer, 0, System.Runtime.InteropServices.Marshal.SizeOf(index))

                    Utilities.ReadStructOffset(buffer, 0, index)
                    WriteLog("VDEV ID {0}",
                             index.ToString)

                    ' If several index labels appear, the last one read wins.
                    blockSize = index.GetBlockSize()
                    uncompressedBytes = index.GetTotalSize()
            End Select

            ' A link that does not move forward ends the walk, so a zero or backward NextOffset
            ' cannot loop forever.
            If header.NextOffset <= position Then
                Exit While
            End If

            position = header.NextOffset
        End While

        '
        ' Attach all DS regions
        '
        position = 13
        ' Second pass over the same chain; position was reset to 13 above.
        While position + 76 < stream.Length
            stream.Seek(position, System.IO.SeekOrigin.Begin)
            stream.Read(buffer, 0, buffer.Length)

            Utilities.ReadStructOffset(buffer, 0, header)
            WriteLog("Label data @{0:X}: {1}",
                     position,
                     header.ToString)

            Select Case header.Type
                Case "ZFS_REC_DS_RAW"

                    '
                    ' First UInt32 = uint16_t
                    '
                    stream.Seek(position + 76, System.IO.SeekOrigin.Begin)
                    ' The count is stored in 4 bytes, but only the low 16 bits are used, so one
                    ' table holds at most 65,535 entries.
                    stream.Read(buffer, 0, 4)

                    Dim cnt As Long = BitConverter.ToUInt16(buffer, 0)
                    WriteLog("Attaching {0} dataset(s)",
                             cnt)

                    ' With cnt = 0 both arrays are empty (upper bound -1) and the loop below adds
                    ' nothing.
                    Dim tableBytes(CInt(cnt * 4 - 1)) As Byte
                    Dim tableEntries(CInt(cnt - 1)) As UInteger

                    ' Entries start 24 bytes into the payload, after the count and the header
                    ' checksum that WriteChunkTable puts at byte 20.
                    stream.Seek(position + 76 + 24, System.IO.SeekOrigin.Begin)
                    stream.Read(tableBytes, 0, tableBytes.Length)

                    ' Each 4 bytes become one UInteger in the host byte order.
                    System.Buffer.BlockCopy(tableBytes, 0, tableEntries, 0, tableBytes.Length)

                    ' Chunk numbers continue from earlier tables and files, so the whole image
                    ' forms one sequence that ReadSectors indexes by offset divided by blockSize.
                    Dim firstChunk As Integer = chunkOffsets.Count
                    For chunk As Integer = firstChunk To (firstChunk + cnt) - 1
                        chunkFiles.Add(fileIndex)
                        Dim entry As ULong = tableEntries(chunk - firstChunk)
                        ' The top bit flags a deflated chunk and is masked off to leave the file
                        ' offset. For example, 0x80001000 is a compressed chunk at offset 0x1000.
                        chunkCompressed.Add((entry And 2147483648UL) <> 0UL)
                        entry = entry And Not 2147483648UL
                        chunkOffsets.Add(entry)

                        ' A chunk ends where the next entry of the same table begins. Offsets
                        ' 0x1000 and 0x1800 give a length of 0x800 bytes.
                        If chunk < (firstChunk + cnt) - 1 Then
                            chunkLengths.Add((tableEntries(chunk - firstChunk + 1) And Not 2147483648L) - CLng(entry))
                        Else
                            ' The last entry has no successor, so its length runs to the end of
                            ' the label payload that contains its offset.
                            Dim range As RangeIndex.SegmentRange = FindRange(ranges, CLng(entry))
                            If range IsNot Nothing Then
                                ' The length is the end of the span minus the chunk start. A span
                                ' starting at 0x2000 of 0x1000 bytes and a chunk at 0x2800 give
                                ' 0x800 bytes.
                                chunkLengths.Add(CLng(range.GetRangeStart() + range.GetRangeLength() - chunkOffsets(chunk)))
                            Else
                                ' The length stays zero when no span covers the offset.
                                chunkLengths.Add(0)
                                WriteLog("Extent not found for array index {0}",
                                         entry)
                            End If
                        End If

                        ' Rejects a negative length or one that reaches past the end of this file.
                        If chunkLengths(chunk) < 0 OrElse CLng(entry) + chunkLengths(chunk) > stream.Length Then
                            Throw New Utilities.LoadStateException(String.Format("Dataset #{0} lies outside of ""{1}"".", chunk, fileName))
                        End If
                    Next

            End Select

            If header.NextOffset <= position Then
                Exit While
            End If

            position = header.NextOffset
        End While
    End Sub

    ''' <summary>
    ''' Sets the source kind from the extension and attaches the matching files in the directory. It
    ''' then checks that the chunks cover the native size and sizes the read buffers.
    ''' </summary>
    Private Sub OpenSource(fileName As String)
        Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(fileName)

        '
        ' Determine source kind
        '
        If fileInfo.Extension.ToUpperInvariant = ".VDEV" Then
            sourceKind = StoreFormat.SingleFile
        ElseIf fileInfo.Extension.ToUpperInvariant = ".VDEV" Then
            sourceKind = StoreFormat.Concatenated
        Else
            Throw New Utilities.LoadStateException("Expecting .vdev as extension for single plain VDEV sources.")
        End If

        mainFile = fileName

        '
        ' Attach to (first) file
        '
        Dim index As Integer
        ' HostQueryLabel's result prefixes the file name. baseName is then used both for the
        ' search pattern and for the length comparison below.
        Dim baseName As String = Utilities.HostQueryLabel(fileInfo.Directory.FullName) & fileInfo.Name

        WriteLog("Source ""{0}"" in ""{1}""",
                 baseName,
                 fileInfo.Directory.FullName)

        ' Lists every file that shares the name without extension, whatever its extension.
        Dim files As System.IO.FileInfo() = fileInfo.Directory.GetFiles(System.IO.Path.GetFileNameWithoutExtension(baseName) & ".*")
        For index = 0 To files.Length - 1
            Dim candidate As System.IO.FileInfo = files(index)

            ' Only a candidate whose full path has exactly the length of baseName is attached, and
            ' each one takes the next media number as its file index.
            If candidate.FullName.Length - baseName.Length = 0 Then
                AttachFile(candidate.FullName, mediaCount)
                mediaCount += 1
            End If
        Next

        '
        ' Calculate necessary buffer size.
        '
        Dim largest As Long = 0
        Dim chunk As Integer

        ' Walks every chunk to find the longest stored length, which sizes rawBuffer.
        For chunk = 0 To chunkOffsets.Count - 1

            If DiagnosticLogger.IsFileLogging Then
                WriteLog("Dataset #{0:N0}{1}: @{{{2}}},{3}{4} byte(s), @{5:x}",
                         chunk,
                         chunkFiles(chunk),
                         chunkOffsets(chunk),
                         chunkLengths(chunk),
                         Formatter.FormatSize(chunkLengths(chunk)),
                         chunkCompressed(chunk))
            End If

            '
            ' Prepare common buffer with enough space for all extents
            '
            largest = Math.Max(largest, chunkLengths(chunk))
        Next

        WriteLog("Accessible data size {0} byte(s)",
                 blockSize * (chunkOffsets.Count))

        WriteLog("Native volume size {0} byte(s)",
                 UncompressedSize)

        ' The chunks must cover the native size. For example, 100 chunks of 32,768 bytes give
        ' 3,276,800 bytes, so a native size of 4,000,000 bytes is rejected.
        If blockSize * (chunkOffsets.Count) < UncompressedSize Then
            Throw New Utilities.LoadStateException("It appears as if some of the VDEV volume files are missing.")
        End If

        ' The upper bound keeps the CInt used to size inflateBuffer from overflowing.
        If blockSize <= 0 OrElse blockSize > Integer.MaxValue Then
            Throw New Utilities.LoadStateException("The VDEV block size is invalid.")
        End If

        '
        ' Set up buffers.
        '
        ReDim rawBuffer(CInt(largest - 1))
        ' inflateBuffer holds exactly one block. rawBuffer, sized just above, is the longest chunk
        ' and is empty if every length is zero.
        ReDim inflateBuffer(CInt(blockSize - 1))
    End Sub

    ''' <summary>
    ''' Provides the name suffix of a media file based on its index
    ''' </summary>
    ''' <param name="index">Index of a media file (first file having an index of zero)</param>
    ''' <returns>Name suffix (starting with one)</returns>
    Private Shared Function MediaSuffix(index As Integer) As String
        ' The index is shifted to start at one and formatted to two digits: index 0 gives "hd01"
        ' and index 9 gives "hd10". Index 98 and above would reach 99 and throw, so at most 98
        ' media are named.
        index += 1
        Dim suffix As String

        If index < 99 Then
            suffix = "hd" & index.ToString("00")
        Else
            Throw New NotImplementedException
        End If

        Return suffix
    End Function

    ''' <summary>
    ''' Creates, or overwrites, the media file for mediaIndex and writes its 13-byte leading header,
    ''' leaving the stream just after it. The name is the directory, then the base name without
    ''' extension, with the suffix appended directly.
    ''' </summary>
    Private Function CreateMedia(mediaIndex As Integer) As System.IO.FileStream
        Dim fileName As String = System.IO.Path.GetDirectoryName(targetBase) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(targetBase) & MediaSuffix(mediaIndex)
        Dim stream As New System.IO.FileStream(fileName,
                                               System.IO.FileMode.Create)

        WriteLog("Creating new media ""{0}""",
                 fileName)

        Dim header As FileHeader = New FileHeader
        header.SegmentNumber = CUShort(mediaIndex + 1)
        ' The layout must be exactly 13 bytes, because AttachFile starts its label walk at offset
        ' 13.
        System.Diagnostics.Trace.Assert(System.Runtime.InteropServices.Marshal.SizeOf(header) = 13)
        Utilities.WriteStruct(header, stream)

        Return stream
    End Function

    ''' <summary>
    ''' Writes the start of the first media: the file header, an index label with its 94-byte
    ''' payload, and a placeholder section header whose position is kept for WriteChunkTable.
    ''' </summary>
    Private Sub CreateDestination(fileName As String, size As Long)
        Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(fileName)

        '
        ' Determine source kind
        '
        If fileInfo.Extension.ToUpperInvariant <> ".VDEV" Then
            Throw New Utilities.LoadStateException("Expecting .vdev as extension for single plain VDEV destination.")
        End If

        sourceKind = StoreFormat.SingleFile
        mainFile = fileName
        targetBase = Utilities.HostQueryLabel(fileInfo.Directory.FullName) & fileInfo.Name

        WriteLog("Destination ""{0}"" in ""{1}""",
                 targetBase,
                 fileInfo.Directory.FullName)

        '
        ' Check whether there are existing files
        '
        Dim existing As System.IO.FileInfo() = fileInfo.Directory.GetFiles(System.IO.Path.GetFileNameWithoutExtension(targetBase) & ".*")
        mediaCount = 0

        If existing.Length = 0 Then
            '
            ' Prepare writing of first volume
            '
            System.Diagnostics.Trace.Assert(targetStream Is Nothing)
            targetStream = CreateMedia(0)

            Dim index As New IndexHeader
            With index
                .BytesPerSector = 512
                .SectorsPerChunk = 64
                ' Integer division drops a partial tail. A size of 1,000,000 bytes gives 1953
                ' sectors and 3 chunks.
                .TotalSectorCount = CUInt(size \ 512)
                .ChunkCount = CUInt(size \ 262144)
            End With

            Dim header As New ChunkHeader
            header.Type = "ZFS_REC_BLS_04"
            header.DataSize = System.Runtime.InteropServices.Marshal.SizeOf(index)
            ' Points past the label and its payload, which is where the placeholder section header
            ' goes.
            header.NextOffset = targetStream.Position + 76 + System.Runtime.InteropServices.Marshal.SizeOf(index)

            Dim headerBytes As Byte() = New Byte(76 - 1) {}
            System.Diagnostics.Trace.Assert(System.Runtime.InteropServices.Marshal.SizeOf(header) = headerBytes.Length)
            Utilities.WriteStructToBytes(header,
                                         headerBytes)
            ' The checksum covers the first 72 bytes and excludes its own 4-byte field at offset
            ' 72. The same pattern follows for the index payload.
            header.Checksum = Adler32(headerBytes, 0, headerBytes.Length - 4)

            Dim indexBytes As Byte() = New Byte(System.Runtime.InteropServices.Marshal.SizeOf(index) - 1) {}
            Utilities.WriteStructToBytes(index,
                                         indexBytes)
            index.Checksum = Adler32(indexBytes, 0, indexBytes.Length - 4)

            Utilities.WriteStruct(header,
                                  targetStream)
            Utilities.WriteStruct(index,
                                  targetStream)

            ' Recorded so that WriteChunkTable can seek back and rewrite this header once the
            ' section's end is known.
            sectionPosition = targetStream.Length
            Utilities.WriteStruct(sectionHeader, targetStream)

            WriteLog("Making room for {0} ({1}) after header",
                     size,
                     Formatter.FormatSize(size))

        Else
            '
            ' Prepare to add to last media
            '
            For Each existingFile As System.IO.FileInfo In existing
                Throw New NotImplementedException
            Next

            Throw New NotImplementedException

        End If
    End Sub

    Friend Overrides Sub Open(fileName As String, mode As DiskImage.EntryType, context As DiskImage.IoContext, size As Long, parent As DiskImage)
        ' The mode is stored so Unmount knows which resources to release. Any mode other than
        ' source or destination throws.
        openMode = mode

        Select Case mode
            Case DiskImage.EntryType.Source
                OpenSource(fileName)

            Case DiskImage.EntryType.Destination
                CreateDestination(fileName,
                                  size)

            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Sub

    Friend Overrides Sub Unmount()
        ' For a destination, the partial chunk must be flushed before the table is written, or its
        ' position would be missing from the final table.
        Select Case openMode
            Case DiskImage.EntryType.Source
                ' Closes every slot of sourceFiles.
                For Each stream As System.IO.FileStream In sourceFiles
                    stream.Close()
                Next

            Case DiskImage.EntryType.Destination
                If targetStream IsNot Nothing Then
                    FlushBuffer()
                    WriteChunkTable()
                    targetStream.Close()
                    targetStream = Nothing
                End If

            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Sub

    Friend Overrides Sub Mount()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Maps the logical offset to a chunk, reads the whole stored chunk into rawBuffer, inflates it
    ''' when flagged, and copies the wanted slice. A request spanning several chunks loops once per
    ''' chunk. Returns False for a request outside the native size or past the last chunk.
    ''' </summary>
    Friend Overrides Function ReadSectors(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, options As Integer) As Boolean
        Dim chunkIndex As Long
        Dim transfer As Long
        Dim remaining As Long

        ' The lock keeps the shared buffers and file positions from being used by two reads at
        ' once.
        SyncLock StreamLock

            If Not IsRequestInRange(offset, buffer, count, bufferOffset, DiskImage.EntryType.Source) Then
                FillBuffer(buffer, bufferOffset, count)
                Return False
            End If

            Dim started As DateTime = Now

            Try
                remaining = count
                While remaining > 0
                    '
                    ' Transfer chunk by chunk
                    '
                    Dim chunkBase As Long
                    Dim chunkOffset As Long
                    Dim stream As System.IO.FileStream

                    ' With a block size of 32,768 and an offset of 40,000, chunkBase is 32,768,
                    ' chunkOffset is 7,232 and chunkIndex is 1, so at most 25,536 bytes come from
                    ' this chunk.
                    chunkBase = Formatter.RoundDownToMultiple(offset, blockSize)
                    chunkOffset = offset - chunkBase
                    chunkIndex = chunkBase \ blockSize

                    transfer = Math.Min(blockSize - chunkOffset, remaining)
                    ' Returns False without filling the rest of buffer when the offset lies past
                    ' the last known chunk.
                    If chunkIndex >= chunkOffsets.Count Then
                        Return False
                    End If


                    '
                    ' Get volume
                    '
                    Dim fileIndex As Integer
                    fileIndex = chunkFiles(CInt(chunkIndex))

                    '
                    ' Position file & read raw data
                    '
                    stream = sourceFiles(fileIndex)
                    stream.Seek(CLng(chunkOffsets(CInt(chunkIndex))), System.IO.SeekOrigin.Begin)
                    ' The whole stored chunk is read even when only a slice is needed, because a
                    ' deflated chunk can only be inflated from its start.
                    stream.Read(rawBuffer, 0, CInt(chunkLengths(CInt(chunkIndex))))

                    '
                    ' Uncompress if necessary, skipping the 2 byte ZLIB prefix.
                    '
                    If chunkCompressed(CInt(chunkIndex)) Then
                        ' The two bytes skipped are the prefix that FlushBuffer writes before the
                        ' raw deflate data.
                        Using compressedData As New System.IO.MemoryStream(rawBuffer, 2, CInt(chunkLengths(CInt(chunkIndex)) - 2), False)
                            Using inflater As New System.IO.Compression.DeflateStream(compressedData, System.IO.Compression.CompressionMode.Decompress)
                                ' A read may return part of the block, so reading goes on
                                ' until the buffer is full or the stream ends.
                                Dim inflated As Integer = 0
                                Do
                                    Dim read As Integer = inflater.Read(inflateBuffer, inflated, inflateBuffer.Length - inflated)
                                    If read = 0 Then Exit Do
                                    inflated += read
                                Loop While inflated < inflateBuffer.Length
                            End Using
                        End Using

                        Array.Copy(inflateBuffer, chunkOffset, buffer, bufferOffset, transfer)
                    Else
                        Array.Copy(rawBuffer, chunkOffset, buffer, bufferOffset, transfer)
                    End If

                    ' Advancing all three values lets the next iteration start at the first byte
                    ' of the following chunk.
                    bufferOffset = CInt(bufferOffset + transfer)
                    offset += transfer
                    remaining -= transfer

                    ' Interlocked makes the addition to the shared counter atomic.
                    System.Threading.Interlocked.Add(_perf_TotalBytesRead,
                                                     transfer)
                End While

                Return True
            Finally
                ' This runs on every exit, including the early returns, so each call counts as one
                ' read. A call taking more than 750 ms also counts as slow.
                Dim elapsed As TimeSpan = DateTime.Now.Subtract(started)
                Dim milliseconds As Long

                SyncLock _perf_Lock
                    _perf_TotalElapsed = _perf_TotalElapsed.Add(elapsed)
                    milliseconds = CLng(elapsed.TotalMilliseconds)
                    If milliseconds > _perf_MaximumElapsedMs Then
                        _perf_MaximumElapsedMs = CULng(milliseconds)
                    End If
                    If milliseconds > 750 Then
                        _perf_NumSlowResponses += 1
                    End If
                    _perf_NumReads += 1
                End SyncLock
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' Closes the current section and appends a table section. It first patches the placeholder
    ''' header at sectionPosition with the current end and the section's size. It then appends a
    ''' label of the table type with the table, then a fresh placeholder, and finally clears
    ''' chunkPositions.
    ''' </summary>
    Private Sub WriteChunkTable()
        sectionHeader.NextOffset = targetStream.Length
        ' The size counts from the placeholder's own start, so it includes the 76-byte header.
        sectionHeader.DataSize = targetStream.Length - sectionPosition

        '
        ' Prepare as much as possible prior to I/O barrier
        '
        Dim headerBytes As Byte() = New Byte(76 - 1) {}
        System.Diagnostics.Trace.Assert(System.Runtime.InteropServices.Marshal.SizeOf(sectionHeader) = headerBytes.Length)
        Utilities.WriteStructToBytes(sectionHeader,
                                     headerBytes)
        ' The checksum is taken over the first 72 bytes of the serialized header, as in
        ' CreateDestination.
        sectionHeader.Checksum = Adler32(headerBytes, 0, headerBytes.Length - 4)

        '
        ' Here goes I/O barrier
        '
        targetStream.Seek(sectionPosition, System.IO.SeekOrigin.Begin)
        Utilities.WriteStruct(sectionHeader, targetStream)
        targetStream.Seek(0, System.IO.SeekOrigin.End)

        ' Layout: the count at byte 0, a checksum of bytes 0-19 at byte 20, one 4-byte entry per
        ' chunk from byte 24, and a checksum of the entries in the last 4 bytes. At 16,375 chunks
        ' the table is 65,528 bytes.
        Dim table As Byte() = New Byte(24 + 4 * chunkPositions.Count + 4 - 1) {}

        PutUInt32(CUInt(chunkPositions.Count),
                  table,
                  0)

        PutUInt32(Adler32(table, 0, 20),
                  table,
                  20)

        For entry As Integer = 0 To chunkPositions.Count - 1
            ' Every entry is flagged as deflated, since FlushBuffer compresses every chunk.
            ' Offsets stay well below 2^31 because FlushBuffer rolls over to a new media past
            ' 1,572,864,000 bytes, which leaves the top bit free for the flag.
            PutUInt32(CUInt(chunkPositions(entry)) Or 2147483648UI,
                      table,
                      24 + 4 * entry)
        Next

        PutUInt32(Adler32(table, 24, chunkPositions.Count * 4),
                  table,
                  table.Length - 4)

        Dim tableHeader As New ChunkHeader
        tableHeader.Type = "ZFS_REC_DS_RAW"
        tableHeader.DataSize = table.Length
        ' The next label is the placeholder written right after the table.
        tableHeader.NextOffset = targetStream.Length + table.Length + 76

        Dim tableHeaderBytes As Byte() = New Byte(76 - 1) {}
        System.Diagnostics.Trace.Assert(System.Runtime.InteropServices.Marshal.SizeOf(tableHeader) = tableHeaderBytes.Length)
        Utilities.WriteStructToBytes(tableHeader,
                                     tableHeaderBytes)
        tableHeader.Checksum = Adler32(tableHeaderBytes, 0, tableHeaderBytes.Length - 4)

        Utilities.WriteStruct(tableHeader, targetStream)
        targetStream.Write(table, 0, table.Length)

        ' The fresh placeholder opens the next section, and later calls rely on sectionPosition
        ' pointing at it.
        sectionPosition = targetStream.Length
        Utilities.WriteStruct(sectionHeader, targetStream)

        chunkPositions.Clear()
    End Sub

    ''' <summary>
    ''' Deflates the bytes buffered since chunkStart into one chunk, appends it to the current media
    ''' and records its offset. Does nothing when no bytes are pending.
    ''' </summary>
    Private Sub FlushBuffer()
        Dim pending As Long = writePosition - chunkStart

        If pending = 0 Then
            Return
        End If

        Using compressed As New System.IO.MemoryStream
            ' The ZLIB prefix that the reader skips.
            compressed.WriteByte(&H78)
            compressed.WriteByte(&H9C)
            ' leaveOpen True keeps the MemoryStream usable after the deflater is disposed, and
            ' disposing the deflater first writes out the final deflate block.
            Using deflater As New System.IO.Compression.DeflateStream(compressed,
                                                                      System.IO.Compression.CompressionMode.Compress,
                                                                      True)

                deflater.Write(chunkBuffer, 0, CInt(pending))
            End Using

            ' GetBuffer may return more bytes than the data holds, so only compressed.Length bytes
            ' are written.
            Dim data As Byte() = compressed.GetBuffer()
            '
            ' Finish up region
            '
            chunkPositions.Add(targetStream.Length)
            targetStream.Write(data, 0, CInt(compressed.Length))
        End Using

        ' A table is written once 16,375 chunks are pending, which keeps the count within the 16
        ' bits AttachFile reads, or once the media passes 1,572,864,000 bytes.
        If chunkPositions.Count = 16375 Or targetStream.Length > 1572864000L Then
            WriteChunkTable()

            If targetStream.Length > 1572864000L Then
                targetStream.Close()
                mediaCount += 1
                ' The new media starts with its own file header and a placeholder, so its chunks
                ' form a section of their own.
                targetStream = CreateMedia(mediaCount)
                sectionPosition = targetStream.Length
                Utilities.WriteStruct(sectionHeader, targetStream)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies as much of the request as fits into chunkBuffer and advances position, count and
    ''' bufferOffset through ByRef, so the caller loops until count reaches zero. Writes must be
    ''' strictly sequential.
    ''' </summary>
    Friend Function AppendToBuffer(ByRef position As Long,
                                   buffer As Byte(),
                                   ByRef count As Long,
                                   ByRef bufferOffset As Integer) As Boolean
        WriteLog("Append @{0}, {1} byte(s) from buffer offset {2}",
                 position,
                 count,
                 bufferOffset)

        Dim used As Long = writePosition - chunkStart
        Dim free As Long = 262144 - used

        System.Diagnostics.Trace.Assert(free > 0, "Chunk buffer is full")
        System.Diagnostics.Trace.Assert(writePosition = position, "Write position is not sequential")

        ' For example, with 200,000 bytes used and 100,000 requested, 62,144 bytes fit. The buffer
        ' is then full and flushed, and the next call stores the remaining 37,856 bytes.
        Dim transfer As Long = Math.Min(count,
                                        free)
        System.Diagnostics.Trace.Assert(transfer <= 262144, "Transfer exceeds chunk buffer")

        Array.Copy(buffer,
                   CLng(bufferOffset),
                   chunkBuffer,
                   used,
                   transfer)

        writePosition += transfer
        position += transfer
        count -= transfer
        bufferOffset = CInt(bufferOffset + transfer)

        used = writePosition - chunkStart
        free = 262144 - used
        If free = 0 Then
            FlushBuffer()
            ' The next chunk begins at the first byte not yet buffered, which equals writePosition
            ' here.
            chunkStart = position
        End If

        WriteLog("Buffered up to {0}, chunk start {1}",
                 writePosition,
                 chunkStart)

        Return True
    End Function

    Friend Overrides Function WriteSectors(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, options As Integer) As Boolean
        ' Each call to AppendToBuffer advances offset, count and bufferOffset by the bytes it
        ' took, which ends the loop.
        While count > 0
            AppendToBuffer(offset, buffer, count, bufferOffset)
        End While

        Return True
    End Function

    Friend Overrides Function CanSeek() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The rows at level 1 repeat the value above them in bytes.
    ''' </summary>
    Friend Overrides Sub FillDetailsView(list As System.Windows.Forms.ListView)
        MyBase.FillDetailsView(list)

        AddDetailsRow(list, 0, "Main data file", thePath, String.Empty)
        AddDetailsRow(list, 0, "Native volume size", Formatter.FormatSize(UncompressedSize), String.Empty)
        AddDetailsRow(list, 1, "Native volume size (bytes)", UncompressedSize.ToString, String.Empty)
        AddDetailsRow(list, 0, "Native volume alignment", Formatter.FormatSize(CompressedSize), String.Empty)
        AddDetailsRow(list, 1, "Native volume alignment (bytes)", CompressedSize.ToString, String.Empty)
        AddDetailsRow(list, 0, "Overall data", Formatter.FormatSize(blockSize), String.Empty)
        AddDetailsRow(list, 1, "Overall data (bytes)", blockSize.ToString, String.Empty)
    End Sub

    Friend Overrides ReadOnly Property IsStreamed As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Rejects a negative offset or a request ending past the native size; for a source, the target
    ''' range is filled first. For example, with a native size of 1,048,576, offset 1,048,000 and
    ''' count 1,024 end at 1,049,024 and are rejected.
    ''' </summary>
    Private Function IsRequestInRange(offset As Long, buffer As Byte(), count As Long, bufferOffset As Long, mode As DiskImage.EntryType) As Boolean
        Dim size As Long = UncompressedSize
        Dim outOfRange As Boolean

        System.Diagnostics.Trace.Assert(buffer IsNot Nothing, "Buffer must not be empty")
        System.Diagnostics.Trace.Assert(count > 0, "Count must be positive")
        System.Diagnostics.Trace.Assert(bufferOffset >= 0, "Buffer offset must not be negative")
        System.Diagnostics.Trace.Assert(bufferOffset + count <= buffer.Length, "Request exceeds buffer size")

        outOfRange = False
        If offset < 0 Then
            outOfRange = True
        End If
        If offset + count > size Then
            outOfRange = True
        End If

        If outOfRange Then
            If mode = DiskImage.EntryType.Source Then
                FillBuffer(buffer, bufferOffset, count)
            End If
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An empty pattern means a zero fill. Otherwise the pattern repeats from its first byte at
    ''' offset, so a 3-byte pattern ABC over 7 bytes gives ABCABCA.
    ''' </summary>
    Private Shared Sub FillBuffer(buffer As Byte(), offset As Long, count As Long)
        If FillPattern.PatternBytes.Length = 0 Then
            NativeMethods.ZeroFill(buffer, CInt(offset), CInt(count))
        Else
            Dim patternIndex As Integer = 0
            For position As Long = offset To offset + count - 1
                buffer(CInt(position)) = FillPattern.PatternBytes(patternIndex)
                patternIndex = (patternIndex + 1) Mod FillPattern.PatternBytes.Length
            Next
        End If
    End Sub

    ''' <summary>
    ''' Bounds holds sorted pairs, with even indexes starting a range and odd ones ending it. An
    ''' exact hit is resolved by the parity of its index. Otherwise the complement of BinarySearch
    ''' is the insertion point, which is odd when the offset falls between a start and its end. With
    ''' bounds 100, 199, 300, 399, offset 150 gives insertion point 1 and the range from 100 of 100
    ''' bytes, while offset 250 gives 2 and Nothing.
    ''' </summary>
    Private Shared Function FindRange(ranges As RangeIndex, offset As Long) As RangeIndex.SegmentRange
        If ranges.Bounds.Count = 0 Then
            Return Nothing
        End If

        ' The bounds are each range's first and last byte, so a range holds last - first + 1 bytes,
        ' whether the offset is one of its bounds or lies between them.
        Dim found As Integer = ranges.Bounds.BinarySearch(offset)
        If found >= 0 Then
            If found Mod 2 = 0 Then
                Return New RangeIndex.SegmentRange(ranges.Bounds(found), ranges.Bounds(found + 1) - ranges.Bounds(found) + 1)
            Else
                Return New RangeIndex.SegmentRange(ranges.Bounds(found - 1), ranges.Bounds(found) - ranges.Bounds(found - 1) + 1)
            End If
        End If

        found = Not found
        If found Mod 2 = 0 Then
            Return Nothing
        End If

        Return New RangeIndex.SegmentRange(ranges.Bounds(found - 1), ranges.Bounds(found) - ranges.Bounds(found - 1) + 1)
    End Function

    ''' <summary>
    ''' Adler-32 over count bytes from offset. low starts at 1 and sums the bytes, high sums the
    ''' running values of low, both modulo 65521, and high goes in the upper 16 bits. Empty input
    ''' gives 1.
    ''' </summary>
    Private Shared Function Adler32(data As Byte(), offset As Integer, count As Integer) As UInteger
        Dim low As UInteger = 1
        Dim high As UInteger = 0

        For position As Integer = offset To offset + count - 1
            low = (low + data(position)) Mod 65521UI
            high = (high + low) Mod 65521UI
        Next

        Return (high << 16) Or low
    End Function

    ''' <summary>
    ''' Stores the value little-endian, so 0x12345678 becomes the bytes 78 56 34 12.
    ''' </summary>
    Private Shared Sub PutUInt32(value As UInteger, data As Byte(), offset As Integer)
        data(offset) = CByte(value And &HFFUI)
        data(offset + 1) = CByte((value >> 8) And &HFFUI)
        data(offset + 2) = CByte((value >> 16) And &HFFUI)
        data(offset + 3) = CByte((value >> 24) And &HFFUI)
    End Sub

    ''' <summary>
    ''' Writes only when file logging is on. A formatting error becomes a fallback line, and any
    ''' other failure is swallowed, so logging never interrupts I/O.
    ''' </summary>
    Private Shared Sub WriteLog(format As String,
                                Optional arg0 As Object = Nothing,
                                Optional arg1 As Object = Nothing,
                                Optional arg2 As Object = Nothing,
                                Optional arg3 As Object = Nothing,
                                Optional arg4 As Object = Nothing,
                                Optional arg5 As Object = Nothing,
                                Optional arg6 As Object = Nothing,
                                Optional arg7 As Object = Nothing,
                                Optional arg8 As Object = Nothing,
                                Optional arg9 As Object = Nothing)
        If DiagnosticLogger.IsFileLogging Then
            Try
                SyncLock DiagnosticLogger.LogLock
                    Dim writer As System.IO.StreamWriter = DiagnosticLogger.LogWriter
                    Dim line As String

                    Try
                        Dim elapsed As TimeSpan = DateTime.Now.Subtract(DiagnosticLogger.StartTime)
                        Dim prefix As String = String.Empty

                        If DiagnosticLogger.IncludeTimingInfo Then
                            ' The prefix is the elapsed time since the logger started, as
                            ' days.hh:mm:ss.mmm, then the thread id in brackets.
                            prefix = String.Format("{0}.{1:00}:{2:00}:{3:00}.{4:000} [{5}] ",
                                                   New Object() {elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, System.Threading.Thread.CurrentThread.ManagedThreadId})
                        End If

                        line = prefix & String.Format(format, New Object() {arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9})
                    Catch ex As Exception
                        line = String.Format("Failed to format log entry ({0}): ""{1}"" {2}", ex.Message, format, ex.StackTrace)
                    End Try

                    writer.WriteLine(line)
                End SyncLock
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The 13-byte leading header of every media file. SegmentNumber, at offset 9, is its only
    ''' field open to the rest of the class.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class FileHeader
        <Runtime.InteropServices.FieldOffset(0)>
        Private ReadOnly Signature As ULong = &HFF0A0D09465645UL

        <Runtime.InteropServices.FieldOffset(8)>
        Private ReadOnly FieldsStart As Byte = &H1

        <Runtime.InteropServices.FieldOffset(9)>
        Friend SegmentNumber As UShort = 0

        <Runtime.InteropServices.FieldOffset(11)>
        Private ReadOnly FieldsEnd As UShort = 0

        Public Overrides Function ToString() As String
            Return String.Format("Leading ID {{2, 0, {0:D}, {0:D}, 0, 0}}", SegmentNumber)
        End Function
    End Class

    ''' <summary>
    ''' The 76-byte label: a 16-character type, NextOffset at 16, DataSize at 24, 40 reserved bytes,
    ''' and the checksum in the last 4 bytes. This is why 76 appears throughout the label
    ''' arithmetic.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ChunkHeader
        <Runtime.InteropServices.FieldOffset(0)>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=16)>
        Friend [Type] As String

        <Runtime.InteropServices.FieldOffset(16)>
        Friend NextOffset As Long

        <Runtime.InteropServices.FieldOffset(24)>
        Friend DataSize As Long

        <Runtime.InteropServices.FieldOffset(32)>
        Private ReadOnly Reserved1 As ULong

        <Runtime.InteropServices.FieldOffset(40)>
        Private ReadOnly Reserved2 As ULong

        <Runtime.InteropServices.FieldOffset(48)>
        Private ReadOnly Reserved3 As ULong

        <Runtime.InteropServices.FieldOffset(56)>
        Private ReadOnly Reserved4 As ULong

        <Runtime.InteropServices.FieldOffset(64)>
        Private ReadOnly Reserved5 As ULong

        <Runtime.InteropServices.FieldOffset(72)>
        Friend Checksum As UInteger

        Public Overrides Function ToString() As String
            Return String.Format("{{""{0}"", LSN = {1:D}, {2:D} = {3} byte(s)}}",
                                 [Type],
                                 NextOffset,
                                 DataSize,
                                 Formatter.FormatSize(DataSize))
        End Function
    End Class

    ''' <summary>
    ''' The 94-byte index payload. Its checksum sits at offset 90, after reserved fields that narrow
    ''' down to single bytes.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class IndexHeader
        <Runtime.InteropServices.FieldOffset(0)>
        Private ReadOnly Version As UInteger = &H1UI

        <Runtime.InteropServices.FieldOffset(4)>
        Friend ChunkCount As UInteger

        <Runtime.InteropServices.FieldOffset(8)>
        Friend SectorsPerChunk As UInteger

        <Runtime.InteropServices.FieldOffset(12)>
        Friend BytesPerSector As UInteger

        <Runtime.InteropServices.FieldOffset(16)>
        Friend TotalSectorCount As UInteger

        <Runtime.InteropServices.FieldOffset(20)>
        Private ReadOnly Reserved1 As ULong

        <Runtime.InteropServices.FieldOffset(28)>
        Private ReadOnly Reserved2 As ULong

        <Runtime.InteropServices.FieldOffset(36)>
        Private ReadOnly Reserved3 As UInteger

        <Runtime.InteropServices.FieldOffset(40)>
        Private ReadOnly Reserved4 As ULong

        <Runtime.InteropServices.FieldOffset(48)>
        Private ReadOnly Reserved5 As ULong

        <Runtime.InteropServices.FieldOffset(56)>
        Private ReadOnly Reserved6 As ULong

        <Runtime.InteropServices.FieldOffset(64)>
        Private ReadOnly Reserved7 As ULong

        <Runtime.InteropServices.FieldOffset(72)>
        Private ReadOnly Reserved8 As ULong

        <Runtime.InteropServices.FieldOffset(80)>
        Private ReadOnly Reserved9 As UInteger

        <Runtime.InteropServices.FieldOffset(84)>
        Private ReadOnly Reserved10 As Byte

        <Runtime.InteropServices.FieldOffset(85)>
        Private ReadOnly Reserved11 As UInteger

        <Runtime.InteropServices.FieldOffset(89)>
        Private ReadOnly Reserved12 As Byte

        <Runtime.InteropServices.FieldOffset(90)>
        Friend Checksum As UInteger

        ''' <summary>
        ''' Both factors are widened before multiplying, so large values cannot overflow UInteger;
        ''' 512 sectors of 64 give 32,768 bytes.
        ''' </summary>
        Friend Function GetBlockSize() As Long
            Return CLng(BytesPerSector) * CLng(SectorsPerChunk)
        End Function

        ''' <summary>
        ''' Also widened before multiplying; 1953 sectors of 512 bytes give 999,936 bytes.
        ''' </summary>
        Friend Function GetTotalSize() As Long
            Return CLng(TotalSectorCount) * CLng(BytesPerSector)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Data limit {0}-{1}-{2}-{3} ({4} byte(s))",
                                 ChunkCount,
                                 SectorsPerChunk,
                                 BytesPerSector,
                                 TotalSectorCount,
                                 Formatter.FormatSize(CLng(TotalSectorCount) * CLng(BytesPerSector)))
        End Function
    End Class
End Class
