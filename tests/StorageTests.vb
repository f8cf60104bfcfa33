Imports System.Reflection
Imports System.Threading

''' <summary>
''' The readers of disks, images and partitions, through FillPattern.OpenDiskImage, Partition.ScanDisk,
''' WorkerPool.QueueWork with DiskImage.ProcessQueuedReads and the readers' own ReadSectors, on images the tests write.
''' </summary>
Public Class StorageTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "storage-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly opened As New List(Of DiskImage)

    Public Sub New()
        Directory.CreateDirectory(folder)
        FillPattern.PatternBytes = New Byte() {}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each image As DiskImage In opened
            image.Unmount()
        Next
        FillPattern.PatternBytes = New Byte() {}
        Catalog.PoolDisks.Clear()
        Directory.Delete(folder, True)
    End Sub

    Private Function Open(path As String, Optional mode As DiskImage.EntryType = DiskImage.EntryType.None) As DiskImage
        Dim image As DiskImage = FillPattern.OpenDiskImage(path, mode)
        If image IsNot Nothing Then opened.Add(image)
        Return image
    End Function

    Private Shared Function Text(value As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(value)
    End Function

    Private Shared Sub PutAt(data As Byte(), offset As Long, value As Byte())
        Array.Copy(value, 0, data, offset, value.Length)
    End Sub

    ''' <summary>
    ''' One 16-byte MBR entry (type, first LBA, sector count) in the record at recordOffset.
    ''' </summary>
    Private Shared Sub PutMbrEntry(disk As Byte(), recordOffset As Long, index As Integer, type As Byte, lba As UInteger, sectors As UInteger)
        Dim entry As Long = recordOffset + 446 + index * 16
        disk(CInt(entry + 4)) = type
        PutAt(disk, entry + 8, BitConverter.GetBytes(lba))
        PutAt(disk, entry + 12, BitConverter.GetBytes(sectors))
        disk(CInt(recordOffset + 510)) = &H55
        disk(CInt(recordOffset + 511)) = &HAA
    End Sub

    Private Function WriteFile(name As String, data As Byte()) As String
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    Private Shared Function Scan(disk As DiskImage, Optional reopenDisk As Boolean = False) As List(Of CompositeStorage)
        Dim results As New List(Of CompositeStorage)
        Using finished As New AutoResetEvent(False)
            Partition.ScanDisk(disk, finished, results, reopenDisk)
            Assert.True(finished.WaitOne(0))
        End Using
        Return results
    End Function

    <Fact>
    Public Sub RawImageOpensAsDeviceAndReadsBackBytes()
        Dim data(4 * 1048576 - 1) As Byte
        PutAt(data, 123457, Text("written here"))
        Dim disk As DiskImage = Open(WriteFile("disk.dd", data))

        Assert.IsType(Of StorageDevice)(disk)
        Assert.Equal(4L * 1048576, disk.UncompressedSize)
        Dim buffer(19) As Byte
        Assert.True(disk.ReadSectors(123457, buffer, 12, 3, 0))
        Assert.Equal("written here", System.Text.Encoding.ASCII.GetString(buffer, 3, 12))
        Assert.Equal(0, buffer(2))
        Assert.Equal(0, buffer(15))
    End Sub

    ''' <summary>
    ''' A path under /dev/ opens as a device before its name is looked at. /dev/shm holds a plain
    ''' file there, so no real device (a loop device needs root and a host that offers one) is needed.
    ''' </summary>
    <Fact>
    Public Sub DevicePathOpensAsStorageDevice()
        Dim device As String = "/dev/shm/" & Path.GetFileName(folder) & ".vdev"
        IO.File.WriteAllBytes(device, New Byte(8191) {})
        Try
            Dim disk As DiskImage = Open(device)

            Assert.IsType(Of StorageDevice)(disk)
            Assert.Equal(8192L, disk.UncompressedSize)
        Finally
            IO.File.Delete(device)
        End Try
    End Sub

    <Fact>
    Public Sub ReadPastTheEndFailsAndFillsWithThePattern()
        Dim disk As DiskImage = Open(WriteFile("small.dd", New Byte(4095) {}))
        Dim buffer As Byte() = {9, 9, 9, 9, 9, 9}
        Assert.False(disk.ReadSectors(4094, buffer, 4, 1, 0))
        Assert.Equal(New Byte() {9, 0, 0, 0, 0, 9}, buffer)

        FillPattern.PatternBytes = New Byte() {1, 2, 3}
        Assert.False(disk.ReadSectors(-1, buffer, 5, 0, 0))
        Assert.Equal(New Byte() {1, 2, 3, 1, 2, 9}, buffer)
    End Sub

    <Fact>
    Public Sub MissingSourceOpensAsNothing()
        Assert.Null(Open(Path.Combine(folder, "absent.dd")))
        Assert.Null(Open(String.Empty))
    End Sub

    <Fact>
    Public Sub MbrPartitionsAreListedWithTheirOffsets()
        Dim data(16 * 1048576 - 1) As Byte
        PutMbrEntry(data, 0, 0, 131, 2048, 4096)       ' primary at 1 MiB, 2 MiB long
        PutMbrEntry(data, 0, 1, 7, 6144, 2048)         ' primary at 3 MiB, 1 MiB long
        PutMbrEntry(data, 0, 2, 5, 10240, 16384)       ' extended from 5 MiB on
        PutMbrEntry(data, 5 * 1048576, 0, 131, 2048, 2048) ' logical 1 MiB into the extended one
        PutAt(data, 1048576, Text("first"))
        PutAt(data, 3 * 1048576 + 10, Text("second"))
        PutAt(data, 6 * 1048576, Text("logical"))
        Dim disk As DiskImage = Open(WriteFile("mbr.dd", data))

        Dim found As List(Of Partition) = Scan(disk).Cast(Of Partition)().ToList()

        Assert.Equal(3, found.Count)
        Assert.Equal(New Long() {1048576, 3 * 1048576, 6 * 1048576}, found.Select(Function(p) p.StartOffset).ToArray())
        Assert.Equal(New Long() {2 * 1048576, 1048576, 1048576}, found.Select(Function(p) p.UncompressedSize).ToArray())
        Assert.Equal(Partition.PartitionKind.Primary, found(0).Kind)
        Assert.Equal(Partition.PartitionKind.Extended, found(2).Kind)
        Assert.Equal("Linux filesystem", found(0).PartitionTypeName)
        Assert.Equal("NTFS, exFAT or HPFS", found(1).PartitionTypeName)
        Assert.Same(disk, found(0).GetChildren()(0))

        Dim buffer(6) As Byte
        Assert.True(found(0).ReadSectors(0, buffer, 5, 0, 0))
        Assert.Equal("first", System.Text.Encoding.ASCII.GetString(buffer, 0, 5))
        Assert.True(found(1).ReadSectors(10, buffer, 6, 1, 0))
        Assert.Equal("second", System.Text.Encoding.ASCII.GetString(buffer, 1, 6))
        Assert.True(found(2).ReadSectors(0, buffer, 7, 0, 0))
        Assert.Equal("logical", System.Text.Encoding.ASCII.GetString(buffer, 0, 7))
    End Sub

    ''' <summary>
    ''' A GPT disk: protective MBR entry, header at LBA 1, one Linux entry (LBA 2048-4095) at LBA 2.
    ''' The GPT signature (2078645804) and the type keys (2078642486 and on, with 2078619679 and
    ''' 2078619732 in TypeGuidText) are hidden, so the GPT pass lists nothing here; whatever it
    ''' lists must be that entry, and neither the protective nor the empty MBR entry may show up.
    ''' </summary>
    <Fact>
    Public Sub GptDiskListsNoMbrEntries()
        Dim data(4 * 1048576 - 1) As Byte
        PutMbrEntry(data, 0, 0, 238, 1, 8191)
        PutMbrEntry(data, 0, 1, 131, 0, 100)
        PutAt(data, 512, Text("EFI PART"))
        PutAt(data, 512 + 24, BitConverter.GetBytes(1L))
        PutAt(data, 512 + 72, BitConverter.GetBytes(2L))
        PutAt(data, 512 + 80, BitConverter.GetBytes(128))
        PutAt(data, 512 + 84, BitConverter.GetBytes(128))
        PutAt(data, 1024, New Guid("0FC63DAF-8483-4772-8E79-3D69D8477DE4").ToByteArray())
        PutAt(data, 1024 + 16, Guid.NewGuid().ToByteArray())
        PutAt(data, 1024 + 32, BitConverter.GetBytes(2048L))
        PutAt(data, 1024 + 40, BitConverter.GetBytes(4095L))
        PutAt(data, 1024 + 56, System.Text.Encoding.Unicode.GetBytes("data"))
        Dim disk As DiskImage = Open(WriteFile("gpt.dd", data))

        For Each found As Partition In Scan(disk)
            Assert.Equal(Partition.PartitionKind.GPT, found.Kind)
            Assert.Equal(1048576L, found.StartOffset)
            Assert.Equal(1048576L, found.UncompressedSize)
        Next
    End Sub

    ''' <summary>
    ''' Under 1 MiB only the MBR is read; scanned for writing, a partition reads through its own
    ''' copy of the disk, opened again from the disk's path.
    ''' </summary>
    <Fact>
    Public Sub SmallDiskScannedForWritingReadsThroughItsOwnCopy()
        Dim data(524287) As Byte
        PutMbrEntry(data, 0, 0, 11, 64, 128)
        PutAt(data, 32768 + 100, Text("own copy"))
        Dim disk As DiskImage = Open(WriteFile("floppy.dd", data))

        Dim part As Partition = DirectCast(Scan(disk, True).Single(), Partition)
        opened.Add(part)

        Assert.Equal(32768L, part.StartOffset)
        Assert.NotSame(disk, part.GetChildren()(0))
        Assert.IsType(Of StorageDevice)(part.GetChildren()(0))
        Dim buffer(7) As Byte
        Assert.True(part.ReadSectors(100, buffer, 8, 0, 0))
        Assert.Equal("own copy", System.Text.Encoding.ASCII.GetString(buffer))
    End Sub

    ''' <summary>
    ''' The page map: an 8-byte header, then per 4 KiB page its offset in the data file (0 = hole).
    ''' The data file's name is hidden (2078622535); the test writes it where the string table says.
    ''' </summary>
    <Fact>
    Public Sub SparseImageReadsHolesAsZeros()
        Dim map(8 + 4 * 8 - 1) As Byte
        PutAt(map, 8, BitConverter.GetBytes(4096L))
        PutAt(map, 24, BitConverter.GetBytes(8192L))
        Dim pages(12287) As Byte
        For i As Integer = 0 To pages.Length - 1
            pages(i) = CByte(1 + i Mod 250)
        Next
        Dim dataFile As String = StringTable.bea(2078622535)
        IO.File.WriteAllBytes(dataFile, pages)
        Try
            Dim image As DiskImage = Open(WriteFile("sparse.map", map), DiskImage.EntryType.ReadOnlyNormal)

            Assert.IsType(Of SparseImageReader)(image)
            Assert.Equal(16384L, image.UncompressedSize)
            Dim buffer As Byte() = Enumerable.Repeat(CByte(255), 200).ToArray()
            Assert.True(image.ReadSectors(4000, buffer, 200, 0, 0))
            For i As Integer = 0 To 95
                Assert.Equal(pages(4096 + 4000 + i), buffer(i))
            Next
            For i As Integer = 96 To 199
                Assert.Equal(0, buffer(i))
            Next
            Assert.True(image.ReadSectors(8192 + 5, buffer, 10, 0, 0))
            Assert.Equal(pages(8192 + 5), buffer(0))
            Assert.True(image.IsRangeZero(4096, 4096))
            Assert.False(image.IsRangeZero(4000, 200))

            FillPattern.PatternBytes = New Byte() {7}
            Assert.False(image.ReadSectors(16380, buffer, 8, 0, 0))
            Assert.Equal(7, buffer(7))

            ' A read error fails its own call only: the next read, of a hole, gives zeros.
            Dim dataStream As FieldInfo = GetType(SparseImageReader).GetField("vdevStream", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim data As Object = dataStream.GetValue(image)
            dataStream.SetValue(image, New FailingStream())
            Assert.Throws(Of IOException)(Function() image.ReadSectors(0, buffer, 200, 0, 0))
            dataStream.SetValue(image, data)
            Assert.True(image.ReadSectors(4096, buffer, 200, 0, 0))
            Assert.Equal(New Byte(199) {}, buffer)
        Finally
            For Each image As DiskImage In opened
                image.Unmount()
            Next
            IO.File.Delete(dataFile)
        End Try
    End Sub

    ''' <summary>
    ''' A data file whose every read fails, as a disk with a bad sector does.
    ''' </summary>
    Private NotInheritable Class FailingStream
        Inherits MemoryStream

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Throw New IOException("read error")
        End Function
    End Class

    ''' <summary>
    ''' Reads queued by WorkerPool.QueueWork are done by the disk's ProcessQueuedReads through RetryingReader,
    ''' which notes the last read at a multiple of ProbeAlignment in LastGoodOffset.
    ''' </summary>
    <Fact>
    Public Sub QueuedReadsAreDoneByTheDiskWorker()
        Dim data(65535) As Byte
        PutAt(data, 1000, Text("queued"))
        PutAt(data, 1024, Text("next"))
        Dim disk As DiskImage = Open(WriteFile("queue.dd", data))
        Catalog.PoolDisks.Add(disk)
        Dim buffer(9) As Byte
        Dim aligned(3) As Byte

        WorkerPool.QueueWork(0, 1024, 4, aligned, 0)
        WorkerPool.QueueWork(0, 1000, 6, buffer, 2)
        disk.ProcessQueuedReads()

        Assert.Empty(disk.QueuedRequests)
        Assert.Equal("queued", System.Text.Encoding.ASCII.GetString(buffer, 2, 6))
        Assert.Equal("next", System.Text.Encoding.ASCII.GetString(aligned))
        Assert.Equal(1024L, disk.LastGoodOffset)
        Assert.Equal(10L, DiskImage.GetTotalBytesRead(Catalog.PoolDisks))
    End Sub

    <Fact>
    Public Sub RangeIndexMergesTouchingRanges()
        Dim ranges As New RangeIndex
        ranges.Include(10, 5)
        ranges.Include(15, 5)
        ranges.Include(30, 1)
        ranges.Include(0, 3)
        ranges.Include(2, 9)

        Assert.Equal(New Long() {0, 19, 30, 30}, ranges.Bounds.ToArray())
        Assert.Equal(2, ranges.RangeCount())
        Assert.Equal(30L, ranges.LastEnd)
    End Sub

    Private Shared Function Header(type As String, nextOffset As Long, size As Long) As Byte()
        Dim b(75) As Byte
        PutAt(b, 0, Text(type))
        PutAt(b, 16, BitConverter.GetBytes(nextOffset))
        PutAt(b, 24, BitConverter.GetBytes(size))
        Return b
    End Function

    ''' <summary>
    ''' One segment file: file header, the index section (first segment only), a data section with
    ''' the chunks, then the chunk table laid out as the writer does it (high bit = deflated).
    ''' </summary>
    Private Function WriteSegment(name As String, number As Byte, index As Byte(), chunks As Byte()(), deflated As Integer) As String
        Dim f As New List(Of Byte)(New Byte() {&H45, &H56, &H46, 9, &HD, &HA, &HFF, 0, 1, number, 0, 0, 0})
        If index IsNot Nothing Then
            f.AddRange(Header("ZFS_REC_BLS_04", f.Count + 76 + index.Length, index.Length))
            f.AddRange(index)
        End If
        Dim dataPos As Integer = f.Count
        Dim table(24 + 4 * chunks.Length + 3) As Byte
        PutAt(table, 0, BitConverter.GetBytes(CUInt(chunks.Length)))
        Dim pos As Integer = dataPos + 76
        For i As Integer = 0 To chunks.Length - 1
            PutAt(table, 24 + 4 * i, BitConverter.GetBytes(CUInt(pos) Or If(i = deflated, &H80000000UI, 0UI)))
            pos += chunks(i).Length
        Next
        f.AddRange(Header("ZFS_REC_DS_01", pos, pos - dataPos))
        For Each c As Byte() In chunks
            f.AddRange(c)
        Next
        f.AddRange(Header("ZFS_REC_DS_RAW", f.Count + 76 + table.Length, table.Length))
        f.AddRange(table)
        Return WriteFile(name, f.ToArray())
    End Function

    ''' <summary>
    ''' FillPattern.OpenDiskImage takes a .vdev as PackedFileStore, but OpenSource finds the segment files
    ''' through the hidden Utilities.HostQueryLabel and then stops ("The VDEV block size is
    ''' invalid."), so the segments are attached and the buffers sized as OpenSource does.
    ''' </summary>
    Private Function AttachSegments(blockSize As Integer, ParamArray segments As String()) As PackedFileStore
        Dim store As New PackedFileStore()
        Dim t As Type = GetType(PackedFileStore)
        Dim bf As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        For number As Integer = 0 To segments.Length - 1
            t.GetMethod("AttachFile", bf).Invoke(store, New Object() {segments(number), number})
        Next
        Dim lengths = DirectCast(t.GetField("chunkLengths", bf).GetValue(store), List(Of Long))
        t.GetField("rawBuffer", bf).SetValue(store, New Byte(CInt(lengths.Max()) - 1) {})
        t.GetField("inflateBuffer", bf).SetValue(store, New Byte(blockSize - 1) {})
        t.GetField("openMode", bf).SetValue(store, DiskImage.EntryType.Source)
        opened.Add(store)
        Return store
    End Function

    ''' <summary>
    ''' 32 KiB chunks: a plain and a deflated one in the first segment, a short last one in the
    ''' second.
    ''' </summary>
    <Fact>
    Public Sub PackedImageReadsChunksAcrossSegments()
        Dim blockSize As Integer = 32768
        Dim total As Integer = blockSize * 2 + 1000
        Dim plain(total - 1) As Byte
        Call New Random(5).NextBytes(plain)
        For i As Integer = blockSize To 2 * blockSize - 1 : plain(i) = CByte(i Mod 7) : Next

        Dim index(93) As Byte
        PutAt(index, 0, BitConverter.GetBytes(1UI))
        PutAt(index, 4, BitConverter.GetBytes(3UI))
        PutAt(index, 8, BitConverter.GetBytes(64UI))
        PutAt(index, 12, BitConverter.GetBytes(512UI))
        PutAt(index, 16, BitConverter.GetBytes(CUInt(total \ 512 + 1)))
        Dim c0(blockSize + 3) As Byte
        Array.Copy(plain, 0, c0, 0, blockSize)
        Dim c1 As Byte()
        Using ms As New MemoryStream()
            ms.WriteByte(&H78) : ms.WriteByte(&H9C)
            Using d As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Compress, True)
                d.Write(plain, blockSize, blockSize)
            End Using
            ms.Write(New Byte() {0, 0, 0, 0}, 0, 4)
            c1 = ms.ToArray()
        End Using
        Dim c2(blockSize + 3) As Byte
        Array.Copy(plain, 2 * blockSize, c2, 0, total - 2 * blockSize)

        Dim store As PackedFileStore = AttachSegments(blockSize, WriteSegment("packed.vdev", 1, index, {c0, c1}, 1), WriteSegment("packed.vde2", 2, Nothing, {c2}, -1))

        ' Each chunk runs to the next one, or to the end of its section.
        Assert.Equal(New Long() {c0.Length, c1.Length, c2.Length}, DirectCast(GetType(PackedFileStore).GetField("chunkLengths", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(store), List(Of Long)).ToArray())
        Assert.Equal(CLng(total \ 512 + 1) * 512, store.UncompressedSize)
        Dim buf(total - 1) As Byte
        Assert.True(store.ReadSectors(0, buf, total, 0, 0))
        Assert.Equal(plain, buf)
        Dim b2(99) As Byte
        Assert.True(store.ReadSectors(2 * blockSize - 50, b2, 100, 0, 0))
        Assert.Equal(plain.Skip(2 * blockSize - 50).Take(100).ToArray(), b2)
        Assert.False(store.ReadSectors(store.UncompressedSize - 1, b2, 2, 0, 0))
    End Sub

    ''' <summary>
    ''' A packed image written as a destination (one 32 KiB block, deflated) reads back as it was
    ''' written, and its index section carries the Adler-32 of its own 90 bytes. The segment's
    ''' folder comes from the hidden Utilities.HostQueryLabel, so the writer puts it at the top of
    ''' the file system, under the name's stem and the suffix hd01; the test removes it.
    ''' </summary>
    <Fact>
    Public Sub PackedImageWrittenAsDestinationReadsBack()
        Dim stem As String = Path.GetFileName(folder)
        Dim segment As String = Path.DirectorySeparatorChar & stem & "hd01"
        Dim plain(32767) As Byte
        For i As Integer = 0 To plain.Length - 1
            plain(i) = CByte((i Mod 7) + i \ 4096)
        Next
        Try
            Dim written As New PackedFileStore()
            written.Open(Path.Combine(folder, stem & ".vdev"), DiskImage.EntryType.Destination, Nothing, plain.Length, Nothing)
            Assert.True(written.WriteSectors(0, plain, plain.Length, 0, 0))
            written.Unmount()

            ' The index section follows the 13-byte file header and its 76-byte section header.
            Dim bytes As Byte() = IO.File.ReadAllBytes(segment)
            Dim adler32 As MethodInfo = GetType(PackedFileStore).GetMethod("Adler32", BindingFlags.NonPublic Or BindingFlags.Static)
            Assert.Equal(adler32.Invoke(Nothing, New Object() {bytes, 13 + 76, 90}), BitConverter.ToUInt32(bytes, 13 + 76 + 90))

            Dim buffer(plain.Length - 1) As Byte
            Assert.True(AttachSegments(plain.Length, segment).ReadSectors(0, buffer, buffer.Length, 0, 0))
            Assert.Equal(plain, buffer)
        Finally
            IO.File.Delete(segment)
        End Try
    End Sub
End Class
