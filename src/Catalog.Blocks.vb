''' <summary>
''' The block side of the pool's shared state: on-disk codes, block addresses, read buffers and the
''' top-level devices that blocks are read from.
''' </summary>
Partial Module Catalog

    ''' <summary>
    ''' Top-level devices by their id in the pool configuration, which is the device number of a
    ''' block address.
    ''' </summary>
    Friend Devices As New Dictionary(Of Long, Dnode)

    ''' <summary>
    ''' Compression codes of the properties word. DMU_OT_NEWTYPE is the embedded-data flag that
    ''' shares the byte with them.
    ''' </summary>
    Friend Enum CompressionType
        ZIO_COMPRESS_OFF = 2
        ZIO_COMPRESS_LZJB = 3
        ZIO_COMPRESS_GZIP_1 = 5
        ZIO_COMPRESS_GZIP_2 = 6
        ZIO_COMPRESS_GZIP_3 = 7
        ZIO_COMPRESS_GZIP_4 = 8
        ZIO_COMPRESS_GZIP_5 = 9
        ZIO_COMPRESS_GZIP_6 = 10
        ZIO_COMPRESS_GZIP_7 = 11
        ZIO_COMPRESS_GZIP_8 = 12
        ZIO_COMPRESS_GZIP_9 = 13
        ZIO_COMPRESS_ZLE = 14
        ZIO_COMPRESS_LZ4 = 15
        ZIO_COMPRESS_ZSTD = 16
        DMU_OT_NEWTYPE = &H80
    End Enum

    ''' <summary>
    ''' On-disk object type codes. DMU_OT_DSL_DATASET is the dataset directory object (its bonus
    ''' starts with the creation time and the head object number), DMU_OT_DSL_OBJSET the head object
    ''' whose block pointer sits 128 bytes into its bonus, and DMU_OTN_ZAP_METADATA the metadata name/value
    ''' object type that either of them becomes once it carries attributes.
    ''' </summary>
    Friend Enum ObjectType
        DMU_OT_OBJECT_DIRECTORY = 1
        DMU_OT_DNODE = 10
        DMU_OT_DSL_DATASET = 12
        DMU_OT_DSL_DATASET_CHILD_MAP = 13
        DMU_OT_OBJSET_SNAP_MAP = 14
        DMU_OT_DSL_PROPS = 15
        DMU_OT_DSL_OBJSET = 16
        DMU_OT_PLAIN_FILE_CONTENTS = 19
        DMU_OT_DIRECTORY_CONTENTS = 20
        DMU_OT_MASTER_NODE = 21
        DMU_OT_ZVOL = 23
        DMU_OT_ZVOL_PROP = 24
        DMU_OT_SA = 44
        DMU_OT_SA_ATTR_REGISTRATION = 46
        DMU_OT_SA_ATTR_LAYOUTS = 47
        DMU_OTN_ZAP_METADATA = &HC4
    End Enum

    Friend Enum DataSecurity
        Plain
        Authenticated
        Encrypted
    End Enum

    Friend Enum BlockStatus
        Unknown
        Good
        Bad
    End Enum

    ''' <summary>
    ''' Layout of a top-level device: Simple for a single disk or a mirror, otherwise the value is
    ''' the number of parity columns.
    ''' </summary>
    Friend Enum VdevKind
        Simple = 0
    End Enum

    ''' <summary>
    ''' One column of a block on a top-level device: ChildIndex is the child column, ChildOffset the byte offset on
    ''' that child, ParityFlag 0 for a data column and 1 for a parity column, Size the bytes it holds.
    ''' </summary>
    Friend Structure ObjectSlot
        Friend ChildIndex As Integer
        Friend ChildOffset As Long
        Friend ParityFlag As Integer
        Friend Size As Long
    End Structure

    ''' <summary>
    ''' One 16-byte block address: device number, allocated size and offset, both in 512-byte
    ''' sectors, and the gang flag.
    ''' </summary>
    Friend Structure DiskAddress
        Friend DeviceId As Long
        Friend AllocatedSize As Long
        Friend Offset As Long
        Friend IsGang As Boolean

        Friend Sub Read(data() As Byte, offset As Long)
            Dim word0 As UInt64 = BitConverter.ToUInt64(data, CInt(offset))
            Dim word1 As UInt64 = BitConverter.ToUInt64(data, CInt(offset + 8))

            DeviceId = CLng(word0 >> 32)
            AllocatedSize = CLng(word0 And &HFFFFFFUL)
            Me.Offset = CLng(word1 And &H7FFFFFFFFFFFFFFFUL)
            IsGang = (word1 >> 63) <> 0
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}:{1:x}:{2:x}", DeviceId, Offset << 9, AllocatedSize << 9)
        End Function
    End Structure

    ''' <summary>
    ''' A block read: the bytes as read from disk (RawData, Length of them asked for) and the bytes
    ''' once decompressed (Data, at least the pointer's decompressed size).
    ''' </summary>
    Friend NotInheritable Class BlockChecksum
        Friend Pointer As BlockPointer
        Friend Data() As Byte
        Friend RawData() As Byte
        Friend Length As Long
        Friend IsGang As Boolean
        Friend GangValid As Boolean
    End Class

    ''' <summary>
    ''' A block that needs no read: Data holds the pointer's decompressed size when there is a pointer.
    ''' </summary>
    Friend Function NewBlock(pointer As BlockPointer) As BlockChecksum
        Dim block As New BlockChecksum

        block.Pointer = pointer
        If pointer IsNot Nothing Then block.Data = RentBuffer(CInt(pointer.GetDecompressedSize()))
        Return block
    End Function

    ''' <summary>
    ''' Returns a block's buffers to BufferPool. Releasing the same block again does nothing.
    ''' </summary>
    Friend Sub ReleaseResidual(block As BlockChecksum)
        If block Is Nothing Then Return

        SyncLock BufferPool.PoolLock
            BufferPool.ReturnBuffer(block.Data)
            BufferPool.ReturnBuffer(block.RawData)
            block.Data = Nothing
            block.RawData = Nothing
        End SyncLock
    End Sub

    Private Function RentBuffer(size As Integer) As Byte()
        SyncLock BufferPool.PoolLock
            Return BufferPool.RentBuffer(size)
        End SyncLock
    End Function

    ''' <summary>
    ''' Compression codes that Decompressor handles.
    ''' </summary>
    Friend Function SupportedCompression(kind As Integer) As Boolean
        Select Case CType(kind, CompressionType)
            Case CompressionType.ZIO_COMPRESS_OFF, CompressionType.ZIO_COMPRESS_LZJB,
                 CompressionType.ZIO_COMPRESS_GZIP_1 To CompressionType.ZIO_COMPRESS_GZIP_9,
                 CompressionType.ZIO_COMPRESS_ZLE, CompressionType.ZIO_COMPRESS_LZ4, CompressionType.ZIO_COMPRESS_ZSTD
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Checksum kinds that Dnode.Validate checks, with or without the folded flag.
    ''' </summary>
    Friend Function SupportedKinds(kind As Integer) As Boolean
        Select Case CType(kind And Not ChildWriter.CompressionKind.ZIO_CHECKSUM_FOLDED, ChildWriter.CompressionKind)
            Case ChildWriter.CompressionKind.ZIO_CHECKSUM_OFF, ChildWriter.CompressionKind.ZIO_CHECKSUM_FLETCHER_2,
                 ChildWriter.CompressionKind.ZIO_CHECKSUM_FLETCHER_4, ChildWriter.CompressionKind.ZIO_CHECKSUM_SHA256
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The two zlib header bytes, first byte low: deflate method, a window of at most 32 KiB, no
    ''' preset dictionary, and the check bits that make the pair a multiple of 31.
    ''' </summary>
    Friend Function GzipSupported(header As Integer) As Boolean
        Dim method As Integer = header And &HFF
        Dim flags As Integer = (header >> 8) And &HFF

        If (method And &HF) <> 8 OrElse (method >> 4) > 7 Then Return False
        If (flags And &H20) <> 0 Then Return False
        Return (method * 256 + flags) Mod 31 = 0
    End Function

    ''' <summary>
    ''' Columns of a block of size bytes at a device offset, on a device of the given columns,
    ''' parity columns and sector shift. Parity columns come first; the data columns after them hold
    ''' the block in order. A device without parity gives one data column at the offset itself.
    ''' </summary>
    Friend Function MapColumns(offset As Long, size As Long, columns As Integer, parity As Integer, shift As Integer) As List(Of ObjectSlot)
        Dim slots As New List(Of ObjectSlot)
        Dim unit As Long = 1L << shift
        Dim firstSector As Long = offset >> shift
        Dim sectors As Long = (size + unit - 1L) >> shift
        Dim dataColumns As Integer = columns - parity
        Dim firstColumn As Integer = CInt(firstSector Mod columns)
        Dim rowOffset As Long = (firstSector \ columns) << shift
        Dim rows As Long = sectors \ dataColumns
        Dim remainder As Long = sectors - rows * dataColumns
        Dim longColumns As Long = If(remainder = 0, 0L, remainder + parity)
        Dim usedColumns As Long = If(rows = 0, longColumns, CLng(columns))

        For c As Integer = 0 To CInt(usedColumns) - 1
            Dim slot As ObjectSlot
            slot.ChildIndex = firstColumn + c
            slot.ChildOffset = rowOffset
            If slot.ChildIndex >= columns Then
                slot.ChildIndex -= columns
                slot.ChildOffset += unit
            End If
            slot.ParityFlag = If(c < parity, 1, 0)
            slot.Size = If(c < longColumns, rows + 1L, rows) << shift
            slots.Add(slot)
        Next

        ' With single parity, every other megabyte swaps the parity column with the first data
        ' column, so parity is spread over all children.
        If parity = 1 AndAlso slots.Count > 1 AndAlso (offset And (1L << 20)) <> 0 Then
            Dim parityColumn As ObjectSlot = slots(0)
            Dim dataColumn As ObjectSlot = slots(1)
            Dim swapped As Integer = parityColumn.ChildIndex
            Dim swappedOffset As Long = parityColumn.ChildOffset
            parityColumn.ChildIndex = dataColumn.ChildIndex
            parityColumn.ChildOffset = dataColumn.ChildOffset
            dataColumn.ChildIndex = swapped
            dataColumn.ChildOffset = swappedOffset
            slots(0) = parityColumn
            slots(1) = dataColumn
        End If

        Return slots
    End Function

    ''' <summary>
    ''' One top-level device of the pool: ParityCount its kind (the parity count), ChildCount its child count,
    ''' ChildDisks the disk index in PoolDisks of each child (-1 when missing).
    ''' </summary>
    Friend NotInheritable Class Dnode
        ''' <summary>
        ''' Bytes asked for by ReadBlock and the number of ReadBlock calls, since the last report.
        ''' </summary>
        Friend Shared RequestedBytes As Long
        Friend Shared RequestCount As Long

        Friend ParityCount As VdevKind
        Friend ChildCount As Integer
        Friend ChildDisks() As Long
        Private ReadOnly SectorShift As Integer

        Friend Sub New(kind As VdevKind, width As Integer, sectorSize As Integer)
            ParityCount = kind
            ChildCount = width
            ReDim ChildDisks(width - 1)
            Do While (1 << SectorShift) < sectorSize
                SectorShift += 1
            Loop
        End Sub

        ''' <summary>
        ''' The sector shift: 9 for 512-byte sectors, 12 for 4096-byte ones.
        ''' </summary>
        Friend Function GetSectorShift() As Integer
            Return SectorShift
        End Function

        ''' <summary>
        ''' Queues the read of size bytes at a device offset into RawData. The bytes are there after
        ''' the next WorkerPool.RunCycle. Children that are missing are not read.
        ''' </summary>
        Friend Function ReadBlock(offset As Long, pointer As BlockPointer, size As Long) As BlockChecksum
            Dim block As BlockChecksum = NewBlock(pointer)
            Dim slots As List(Of ObjectSlot) = MapColumns(offset, size, ChildCount, ParityCount, GetSectorShift())
            Dim position As Long = 0

            ' The data columns may hold more than size: the block rounded up to whole sectors.
            For Each slot As ObjectSlot In slots
                If slot.ParityFlag = 0 Then position += slot.Size
            Next

            block.RawData = RentBuffer(CInt(Math.Max(size, position)))
            block.Length = size
            Threading.Interlocked.Add(RequestedBytes, size)
            Threading.Interlocked.Increment(RequestCount)

            position = 0
            For Each slot As ObjectSlot In slots
                If slot.ParityFlag <> 0 Then Continue For
                Dim disk As Integer = CInt(ChildDisks(slot.ChildIndex))
                If disk >= 0 Then WorkerPool.QueueWork(disk, slot.ChildOffset + DiskDataOffsets(disk), slot.Size, block.RawData, position)
                position += slot.Size
            Next

            Return block
        End Function

        ''' <summary>
        ''' RawData holds a gang header: reads, checks and joins the blocks its three pointers
        ''' name, checks the joined bytes against the gang block's own pointer and decompresses them
        ''' into Data.
        ''' </summary>
        Friend Function ReadGang(block As BlockChecksum) As Boolean
            Dim pointer As BlockPointer = block.Pointer
            Dim joined() As Byte = RentBuffer(CInt(pointer.GetStoredSize()))
            Dim position As Long = 0

            For index As Integer = 0 To 2
                Dim member As BlockPointer = BlockPointer.Decode(block.RawData, index * 128, True)
                If member Is BlockPointer.Empty OrElse member.IsHole() Then Continue For

                Dim part As BlockChecksum = member.PrepareRead()
                WorkerPool.RunCycle()
                Try
                    If Not (BlockPointer.TryReadFromCache(part, 0) OrElse BlockPointer.TryRepairFromMirror(part, 0)) Then Return False
                    Dim length As Long = Math.Min(member.GetDecompressedSize(), joined.Length - position)
                    Array.Copy(part.Data, 0L, joined, position, length)
                    position += length
                Finally
                    ReleaseResidual(part)
                End Try
            Next

            SyncLock BufferPool.PoolLock
                BufferPool.ReturnBuffer(block.RawData)
            End SyncLock
            block.RawData = joined

            If Not Validate(block, 0) Then Return False
            Return Decompressor.Decompress(pointer.CompressionMethod, joined, block.Data, CInt(pointer.GetDecompressedSize())) = pointer.GetDecompressedSize()
        End Function

        ''' <summary>
        ''' Checks RawData (the pointer's stored size of it) against the pointer's four checksum
        ''' words. With the folded flag, words 2 and 3 hold a MAC: only words 0 and 1 are compared,
        ''' and for fletcher sums they hold word 0 xor word 2 and word 1 xor word 3.
        ''' </summary>
        Friend Function Validate(block As BlockChecksum, mode As Integer) As Boolean
            Dim pointer As BlockPointer = block.Pointer
            If pointer Is Nothing OrElse block.RawData Is Nothing OrElse pointer.DataChecksum Is Nothing Then Return False

            Dim folded As Boolean = (pointer.ChecksumMethod And ChildWriter.CompressionKind.ZIO_CHECKSUM_FOLDED) <> 0
            Dim size As Integer = CInt(Math.Min(pointer.GetStoredSize(), block.RawData.Length))
            Dim words(3) As UInt64

            Select Case CType(pointer.ChecksumMethod And Not ChildWriter.CompressionKind.ZIO_CHECKSUM_FOLDED, ChildWriter.CompressionKind)
                Case ChildWriter.CompressionKind.ZIO_CHECKSUM_OFF
                    Return True

                Case ChildWriter.CompressionKind.ZIO_CHECKSUM_FLETCHER_2
                    For index As Integer = 0 To size - 16 Step 16
                        words(0) = AddWrapped(words(0), BitConverter.ToUInt64(block.RawData, index))
                        words(1) = AddWrapped(words(1), BitConverter.ToUInt64(block.RawData, index + 8))
                        words(2) = AddWrapped(words(2), words(0))
                        words(3) = AddWrapped(words(3), words(1))
                    Next
                    If folded Then
                        words(0) = words(0) Xor words(2)
                        words(1) = words(1) Xor words(3)
                    End If

                Case ChildWriter.CompressionKind.ZIO_CHECKSUM_FLETCHER_4
                    Dim foldedLow, foldedHigh As UInt64
                    NativeMethods.Fletcher4Folded(block.RawData, size, words(0), words(1), words(2), words(3), foldedLow, foldedHigh)
                    If folded Then
                        words(0) = foldedLow
                        words(1) = foldedHigh
                    End If

                Case ChildWriter.CompressionKind.ZIO_CHECKSUM_SHA256
                    Dim digest() As Byte
                    Using hash As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                        digest = hash.ComputeHash(block.RawData, 0, size)
                    End Using
                    For index As Integer = 0 To 31
                        words(index \ 8) = (words(index \ 8) << 8) Or digest(index)
                    Next

                Case Else
                    Return False
            End Select

            For index As Integer = 0 To If(folded, 1, 3)
                If words(index) <> pointer.DataChecksum(index) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' a + b modulo 2^64, in halves so that no overflow check fires.
        ''' </summary>
        Private Shared Function AddWrapped(a As UInt64, b As UInt64) As UInt64
            Dim low As UInt64 = (a And &HFFFFFFFFUL) + (b And &HFFFFFFFFUL)
            Dim high As UInt64 = ((a >> 32) + (b >> 32) + (low >> 32)) And &HFFFFFFFFUL
            Return (high << 32) Or (low And &HFFFFFFFFUL)
        End Function
    End Class

End Module
