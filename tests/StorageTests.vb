Imports System.Reflection
Imports System.Threading

''' <summary>
''' The readers of disks, images and partitions, through FillPattern.cbo, Partition.ScanDisk and
''' the readers' own ReadSectors, on images the tests write.
''' </summary>
Public Class StorageTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "storage-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly opened As New List(Of DiskImage)

    Public Sub New()
        Directory.CreateDirectory(folder)
        FillPattern.cbd = New Byte() {}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each image As DiskImage In opened
            image.Unmount()
        Next
        FillPattern.cbd = New Byte() {}
        Directory.Delete(folder, True)
    End Sub

    Private Function Open(path As String, Optional mode As DiskImage.EntryType = DiskImage.EntryType.None) As DiskImage
        Dim image As DiskImage = FillPattern.cbo(path, mode)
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

    Private Shared Function Scan(disk As DiskImage) As List(Of CompositeStorage)
        Dim results As New List(Of CompositeStorage)
        Using finished As New AutoResetEvent(False)
            Partition.ScanDisk(disk, finished, results, False)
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

    <Fact>
    Public Sub ReadPastTheEndFailsAndFillsWithThePattern()
        Dim disk As DiskImage = Open(WriteFile("small.dd", New Byte(4095) {}))
        Dim buffer As Byte() = {9, 9, 9, 9, 9, 9}
        Assert.False(disk.ReadSectors(4094, buffer, 4, 1, 0))
        Assert.Equal(New Byte() {9, 0, 0, 0, 0, 9}, buffer)

        FillPattern.cbd = New Byte() {1, 2, 3}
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
        Assert.Equal("Linux filesystem", found(0).gam)
        Assert.Equal("NTFS, exFAT or HPFS", found(1).gam)
        Assert.Same(disk, found(0).GetChildren()(0))

        Dim buffer(6) As Byte
        Assert.True(found(0).ReadSectors(0, buffer, 5, 0, 0))
        Assert.Equal("first", System.Text.Encoding.ASCII.GetString(buffer, 0, 5))
        Assert.True(found(1).ReadSectors(10, buffer, 6, 1, 0))
        Assert.Equal("second", System.Text.Encoding.ASCII.GetString(buffer, 1, 6))
        Assert.True(found(2).ReadSectors(0, buffer, 7, 0, 0))
        Assert.Equal("logical", System.Text.Encoding.ASCII.GetString(buffer, 0, 7))
    End Sub

    <Fact>
    Public Sub ProtectiveAndEmptyEntriesAreNotListed()
        Dim data(2 * 1048576 - 1) As Byte
        PutMbrEntry(data, 0, 0, 238, 1, 4095)
        PutMbrEntry(data, 0, 1, 131, 0, 100)
        Dim disk As DiskImage = Open(WriteFile("protective.dd", data))

        Assert.Empty(Scan(disk))
    End Sub

    <Fact>
    Public Sub SmallDiskStillGetsItsMbrScanned()
        Dim data(524287) As Byte
        PutMbrEntry(data, 0, 0, 11, 64, 128)
        Dim disk As DiskImage = Open(WriteFile("floppy.dd", data))

        Dim found As List(Of CompositeStorage) = Scan(disk)
        Assert.Single(found)
        Assert.Equal(32768L, DirectCast(found(0), Partition).StartOffset)
    End Sub

    <Fact>
    Public Sub PartitionReopensItsDiskWhenAsked()
        Dim data(1048575) As Byte
        PutAt(data, 4096, Text("own copy"))
        Dim disk As DiskImage = Open(WriteFile("whole.dd", data))

        Dim part As Partition = Partition.Create(4096, 8192, disk, True)
        opened.Add(part.GetChildren()(0))

        Assert.NotSame(disk, part.GetChildren()(0))
        Assert.IsType(Of StorageDevice)(part.GetChildren()(0))
        Dim buffer(7) As Byte
        Assert.True(part.ReadSectors(0, buffer, 8, 0, 0))
        Assert.Equal("own copy", System.Text.Encoding.ASCII.GetString(buffer))
    End Sub

    ''' <summary>
    ''' The page map: an 8-byte header, then per 4 KiB page its offset in the data file (0 = hole).
    ''' The data file is where the program's string table says.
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
            Dim buffer(199) As Byte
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

            FillPattern.cbd = New Byte() {7}
            Assert.False(image.ReadSectors(16380, buffer, 8, 0, 0))
            Assert.Equal(7, buffer(7))
        Finally
            For Each image As DiskImage In opened
                image.Unmount()
            Next
            IO.File.Delete(dataFile)
        End Try
    End Sub

    <Fact>
    Public Sub QueuedReadsAreDoneByTheDiskWorker()
        Dim data(65535) As Byte
        PutAt(data, 1000, Text("queued"))
        Dim disk As DiskImage = Open(WriteFile("queue.dd", data))
        Dim buffer(9) As Byte
        Dim request As New DiskImage.ph With {.gcp = 1000, .gcq = 6, .gcs = buffer, .gcr = 2}
        disk.gay.Add(request)

        disk.gcj()

        Assert.Empty(disk.gay)
        Assert.Equal("queued", System.Text.Encoding.ASCII.GetString(buffer, 2, 6))
        Assert.Equal(6L, DiskImage.GetCounter(New List(Of DiskImage) From {disk}))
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

    Private Shared Sub Put(data As List(Of Byte), value As Byte())
        data.AddRange(value)
    End Sub

    Private Shared Function Header(type As String, nextOffset As Long, size As Long) As Byte()
        Dim b(75) As Byte
        Dim t = System.Text.Encoding.ASCII.GetBytes(type)
        Array.Copy(t, b, t.Length)
        Array.Copy(BitConverter.GetBytes(nextOffset), 0, b, 16, 8)
        Array.Copy(BitConverter.GetBytes(size), 0, b, 24, 8)
        Return b
    End Function

    ''' <summary>
    ''' One segment: file header, geometry section (32 KiB chunks), data section with a plain, a
    ''' deflated and a short last chunk, then the chunk table. OpenSource finds the segment files
    ''' through the hidden Utilities.HostQueryLabel, so the test attaches the segment and sizes the
    ''' buffers as OpenSource does.
    ''' </summary>
    <Fact>
    Public Sub PackedImageReadsPlainAndDeflatedChunks()
        Dim blockSize As Integer = 32768
        Dim total As Integer = blockSize * 2 + 1000
        Dim plain(total - 1) As Byte
        Dim rnd As New Random(5)
        rnd.NextBytes(plain)
        For i As Integer = blockSize To 2 * blockSize - 1 : plain(i) = CByte(i Mod 7) : Next

        Dim f As New List(Of Byte)
        Put(f, New Byte() {&H45, &H56, &H46, 9, &HD, &HA, &HFF, 0, 1, 1, 0, 0, 0})
        Dim volPos = f.Count
        Put(f, Header("ZFS_REC_BLS_04", volPos + 76 + 94, 94))
        Dim idx(93) As Byte
        Array.Copy(BitConverter.GetBytes(1UI), 0, idx, 0, 4)
        Array.Copy(BitConverter.GetBytes(3UI), 0, idx, 4, 4)
        Array.Copy(BitConverter.GetBytes(64UI), 0, idx, 8, 4)
        Array.Copy(BitConverter.GetBytes(512UI), 0, idx, 12, 4)
        Array.Copy(BitConverter.GetBytes(CUInt(total \ 512 + 1)), 0, idx, 16, 4)
        Put(f, idx)
        Dim dataPos = f.Count
        Dim chunks As New List(Of Byte())
        ' chunk 0 raw + 4 checksum bytes, chunk 1 zlib, chunk 2 raw (short last)
        Dim c0(blockSize + 3) As Byte : Array.Copy(plain, 0, c0, 0, blockSize) : chunks.Add(c0)
        Using ms As New MemoryStream()
            ms.WriteByte(&H78) : ms.WriteByte(&H9C)
            Using d As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Compress, True)
                d.Write(plain, blockSize, blockSize)
            End Using
            ms.Write(New Byte() {0, 0, 0, 0}, 0, 4)
            chunks.Add(ms.ToArray())
        End Using
        Dim c2(blockSize + 3) As Byte : Array.Copy(plain, 2 * blockSize, c2, 0, total - 2 * blockSize) : chunks.Add(c2)
        Dim offsets As New List(Of UInteger)
        Dim pos = dataPos + 76
        For Each c In chunks
            offsets.Add(CUInt(pos)) : pos += c.Length
        Next
        Put(f, Header("ZFS_REC_DS_01", pos, pos - dataPos))
        For Each c In chunks : Put(f, c) : Next
        Dim tablePos = f.Count
        Dim table(24 + 4 * 3 + 3) As Byte
        Array.Copy(BitConverter.GetBytes(3UI), 0, table, 0, 4)
        For i = 0 To 2
            Dim e As UInteger = offsets(i)
            If i = 1 Then e = e Or &H80000000UI
            Array.Copy(BitConverter.GetBytes(e), 0, table, 24 + 4 * i, 4)
        Next
        Put(f, Header("ZFS_REC_DS_RAW", tablePos, table.Length))
        Put(f, table)
        Dim file = Path.Combine(folder, "packed.vdev")
        IO.File.WriteAllBytes(file, f.ToArray())

        Dim store As New PackedFileStore()
        Dim t = GetType(PackedFileStore)
        Dim bf = BindingFlags.NonPublic Or BindingFlags.Instance
        t.GetMethod("AttachFile", bf).Invoke(store, New Object() {file, 0})
        Dim lengths = DirectCast(t.GetField("chunkLengths", bf).GetValue(store), List(Of Long))
        t.GetField("rawBuffer", bf).SetValue(store, New Byte(CInt(lengths.Max()) - 1) {})
        t.GetField("inflateBuffer", bf).SetValue(store, New Byte(blockSize - 1) {})
        t.GetField("openMode", bf).SetValue(store, DiskImage.EntryType.Source)
        Assert.Equal(CLng(total \ 512 + 1) * 512, store.UncompressedSize)
        Dim buf(total - 1) As Byte
        Assert.True(store.ReadSectors(0, buf, total, 0, 0))
        Assert.Equal(plain, buf)
        Dim b2(99) As Byte
        Assert.True(store.ReadSectors(blockSize - 50, b2, 100, 0, 0))
        For i = 0 To 99 : Assert.Equal(plain(blockSize - 50 + i), b2(i)) : Next
        Assert.False(store.ReadSectors(store.UncompressedSize - 1, b2, 2, 0, 0))
        store.Unmount()
    End Sub
End Class
