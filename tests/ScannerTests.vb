Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' The scan side: disk labels (NameValueListReader.ResolveEntries), block trees (TreeSolver,
''' Catalog.BlockReader), directory name lists and folder trees (ObjectScanner, Catalog.CatalogNode),
''' first on the shared pool image (tests/data/pool.img.gz, made with zfs-fuse), then on data the
''' tests make. Keys the program compares with hidden texts are written as StringTable gives them.
''' </summary>
Public Class ScannerTests
    Implements IDisposable

    ''' <summary>Where the data area of every disk starts (ResolveEntries sets it so).</summary>
    Private Const DataStart As Long = 4194304L

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "scanner-tests-" & Guid.NewGuid().ToString("N"))
    Private Shared workersStarted As Boolean

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The label reader keeps what it found for the life of the process; each test starts as
        ' the program does.
        For Each name As String In {"diskByGuid", "entries", "rootPointers"}
            Dim found As Object = GetType(NameValueListReader).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            found.GetType().GetMethod("Clear").Invoke(found, Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each disk As DiskImage In Catalog.PoolDisks
            disk.Unmount()
        Next
        Catalog.PoolDisks.Clear()
        Catalog.Devices.Clear()
        Catalog.DiskDataOffsets = New Long() {}
        Catalog.DiskMirrors = New List(Of Integer)() {}
        Catalog.DatasetLabels.Clear()
        Catalog.Archives.Clear()
        Directory.Delete(folder, True)
    End Sub

#Region "Disks and devices"

    Private Function PoolImage() As String
        Dim packed As String = Path.Combine(Path.GetDirectoryName(GetType(ScannerTests).Assembly.Location), "..", "..", "..", "data", "pool.img.gz")
        Dim image As String = Path.Combine(folder, "pool.img")
        Using source As New GZipStream(IO.File.OpenRead(packed), CompressionMode.Decompress), target As FileStream = IO.File.Create(image)
            source.CopyTo(target)
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Opens the image as the pool's only disk, with the block reader threads the scan runs on.
    ''' </summary>
    Private Shared Sub OpenDisk(image As String)
        Catalog.PoolDisks.Add(FillPattern.OpenDiskImage(image, DiskImage.EntryType.None))
        ' The worker threads run until the program ends, so they are started once.
        If Not workersStarted Then WorkerPool.StartWorkers()
        workersStarted = True
    End Sub

    ''' <summary>
    ''' The single disk as top-level device 0, which ResolveEntries would make from the label were
    ''' its keys not hidden texts.
    ''' </summary>
    Private Shared Sub UseDiskAsDevice0()
        Dim device As New Catalog.Dnode(Catalog.VdevKind.Simple, 1, 512)
        device.ChildDisks(0) = 0
        Catalog.Devices(0) = device
        Catalog.DiskDataOffsets = New Long() {DataStart}
        Catalog.DiskMirrors = New List(Of Integer)() {New List(Of Integer) From {0}}
    End Sub

    ''' <summary>
    ''' The root object of the object set whose header block zdb shows at offset (lzjb, 0x200 bytes
    ''' on disk), as the scan reads it.
    ''' </summary>
    Private Shared Function ObjectSetRoot(offset As Long) As Catalog.Container
        Dim reference As New ChildRef()
        reference.CompressionCode = Catalog.CompressionType.ZIO_COMPRESS_LZJB
        reference.DiskNumber = 0
        reference.DiskOffset = DataStart + offset
        Return Catalog.Container.ReadRoot(reference)
    End Function

    Private Shared Function Solve(obj As Catalog.Container, failFast As Boolean) As List(Of BlockRecord)
        Dim blocks As New List(Of BlockRecord)
        Dim complete As Boolean = TreeSolver.SolveRoot(obj, blocks, failFast)
        If failFast Then Assert.True(complete)
        Return blocks
    End Function

    ''' <summary>
    ''' Loads a dataset's root object and scans the dataset as its only one (index 0), the way the
    ''' scan passes join TryLoadObject and ScanDataset.
    ''' </summary>
    Private Shared Function ScanOnlyDataset(root As Catalog.Container) As CacheEntry
        Catalog.DatasetLabels.Add(Nothing)
        Assert.True(ObjectScanner.TryLoadObject(root))
        ObjectScanner.AllBlocks.Clear()
        ObjectScanner.AllBlocks.AddRange(ObjectScanner.FallbackBlocks)
        ObjectScanner.FallbackBlocks.Clear()
        ObjectScanner.ScanDataset(0, root)
        Return Assert.Single(Catalog.Archives)
    End Function

    Private Shared Function Files(node As Catalog.CatalogNode) As String()
        Return Enumerable.Range(0, node.RecordIds.Count).Select(Function(i) node.FileNameAt(i)).ToArray()
    End Function

    Private Shared Function FileSize(node As Catalog.CatalogNode, index As Integer) As Long
        Return CacheRecord.Pool(node.RecordIds(index)).FileLength
    End Function

#End Region

#Region "The pool image"

    ' From `zdb -e -p <dir> -dddd testpool`: testpool/comp (gzip) has its object set header at
    ' 0:17200; in it object 1 is the master node (ROOT = 3), 3 the root folder (numbers.txt = 5,
    ' nested = 6, its own parent), 5 numbers.txt (2 levels, two 128K blocks, 228894 bytes), 6 the
    ' folder nested (n.txt = 7), 7 n.txt (7 bytes).
    Private Const CompObjectSet As Long = &H17200

    <Fact>
    Public Sub LabelRingOfThePoolDiskIsRead()
        OpenDisk(PoolImage())

        NameValueListReader.ResolveEntries()

        ' The uberblocks of the first label's ring, each with its object set pointer; the newest
        ' (txg 26) points at the pool's object set, at 0:84a00 as zdb -uuu prints it.
        Dim newest As BlockPointer = NameValueListReader.rootPointers.OrderByDescending(Function(p) p.BirthTxg).First()
        Assert.Equal(26UL, newest.BirthTxg)
        Assert.Equal("0:84a00:200", newest.GetAddress(0).ToString())
        ' The disk is its own mirror group and its data starts after the labels and boot area.
        Assert.Equal(New Integer() {0}, Catalog.DiskMirrors(0).ToArray())
        Assert.Equal(New Long() {DataStart}, Catalog.DiskDataOffsets)
    End Sub

    <Fact>
    Public Sub BlockTreeOfACompressedFileBecomesItsExtents()
        OpenDisk(PoolImage())
        UseDiskAsDevice0()
        Dim objects As List(Of BlockRecord) = Solve(ObjectSetRoot(CompObjectSet), True)

        Dim numbers As Catalog.Container = ObjectScanner.FindObjectAt(5, 512, objects, Nothing)
        Dim extents As List(Of BlockRecord) = Solve(numbers, True)

        Assert.Equal(Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, numbers.Kind)
        Assert.Equal(228894L, numbers.FileLength)
        Assert.Equal(New Long() {0, 131072}, extents.Select(Function(b) b.Offset).ToArray())
        Assert.Equal(New Long() {131072, 131072}, extents.Select(Function(b) b.Length).ToArray())
        Assert.All(extents, Sub(b) Assert.Equal(Catalog.BlockStatus.Good, b.Status))
        Assert.All(extents, Sub(b) Assert.Equal(Catalog.CompressionType.ZIO_COMPRESS_GZIP_6, b.Pointer.CompressionMethod))
    End Sub

    <Fact>
    Public Sub DirectoryNameListIsRead()
        OpenDisk(PoolImage())
        UseDiskAsDevice0()
        Dim objects As List(Of BlockRecord) = Solve(ObjectSetRoot(CompObjectSet), True)
        Dim names As New List(Of String)
        Dim values As New List(Of ULong)

        ObjectScanner.ReadObjectAttributes(ObjectScanner.FindObjectAt(3, 512, objects, Nothing), names, values, Nothing)

        ' An entry's value is the object id, with the entry's type in the top bits.
        Assert.Equal(New String() {"nested", "numbers.txt"}, names.OrderBy(Function(n) n).ToArray())
        Assert.Equal(6UL, values(names.IndexOf("nested")) And &HFFFFFFFFUL)
        Assert.Equal(5UL, values(names.IndexOf("numbers.txt")) And &HFFFFFFFFUL)
    End Sub

    ''' <summary>
    ''' The master node's keys are hidden texts, so the root folder's id stays at its default 4.
    ''' The real root folder 3 is its own parent and is then passed over like any self-parented
    ''' object: its entries (numbers.txt, and the name of nested) are not read. What remains hangs
    ''' under the unplaced items: folder 3, in it folder 6 (unnamed), in it n.txt.
    ''' </summary>
    <Fact>
    Public Sub DatasetScanBuildsItsFolderTree()
        OpenDisk(PoolImage())
        UseDiskAsDevice0()

        Dim dataset As CacheEntry = ScanOnlyDataset(ObjectSetRoot(CompObjectSet))

        Assert.Empty(dataset.GetPrimary().Children)
        Dim top As Catalog.CatalogNode = Assert.Single(dataset.Secondary.Children)
        Assert.Equal(3L, top.Id)
        Assert.Empty(top.RecordIds)
        Dim nested As Catalog.CatalogNode = Assert.Single(top.Children)
        Assert.Equal("6", nested.GetDisplayName())
        Assert.Equal({"n.txt"}, Files(nested))
        Assert.Equal(7L, FileSize(nested, 0))
        Assert.Same(dataset, nested.Owner)

        ' A newer object set that shares these object blocks (as a file system shares them with
        ' its snapshot) takes them from what the first scan stored, without reading them.
        Catalog.Archives.Clear()
        Catalog.DatasetLabels.Clear()
        Dim newer As Catalog.Container = ObjectSetRoot(CompObjectSet)
        newer.Txg += 1UL
        Dim again As Catalog.CatalogNode = Assert.Single(ScanOnlyDataset(newer).Secondary.Children)
        Assert.Equal({"n.txt"}, Files(Assert.Single(again.Children)))
    End Sub

#End Region

#Region "Disk labels made by the tests"

    ' The keys and type names ResolveEntries compares with, by the part they play there.
    Private Shared ReadOnly GuidKey As String = StringTable.bea(2078617433)
    Private Shared ReadOnly IdKey As String = StringTable.bea(2078614211)
    Private Shared ReadOnly ParityKey As String = StringTable.bea(2078617428)
    Private Shared ReadOnly ShiftKey As String = StringTable.bea(2078617410)
    Private Shared ReadOnly TypeKey As String = StringTable.bea(2078615690)
    Private Shared ReadOnly DiskType As String = StringTable.bea(2078615743)
    Private Shared ReadOnly ParityType As String = StringTable.bea(2078615990)
    Private Shared ReadOnly MirrorType As String = StringTable.bea(2078615970)

    Private Shared Function Word(value As Long) As Byte()
        Return {CByte((value >> 24) And 255), CByte((value >> 16) And 255), CByte((value >> 8) And 255), CByte(value And 255)}
    End Function

    Private Shared Function Padded(text As String) As Byte()
        Dim bytes(CInt(Formatter.RoundUpToMultiple(text.Length, 4)) - 1) As Byte
        System.Text.Encoding.ASCII.GetBytes(text).CopyTo(bytes, 0)
        Return Word(text.Length).Concat(bytes).ToArray()
    End Function

    ''' <summary>
    ''' A list in the labels' encoding: big-endian words, a version and a flags word, the pairs
    ''' (both sizes, the name, type, count and value), then two zero words.
    ''' </summary>
    Private Shared Function NvList(ParamArray pairs As Byte()()) As Byte()
        Return Word(0).Concat(Word(1)).Concat(pairs.SelectMany(Function(p) p)).Concat(Word(0)).Concat(Word(0)).ToArray()
    End Function

    Private Shared Function Pair(name As String, type As NameValueListReader.DataType, count As Integer, value As Byte()) As Byte()
        Dim body As Byte() = Padded(name).Concat(Word(type)).Concat(Word(count)).Concat(value).ToArray()
        Return Word(8 + body.Length).Concat(Word(8 + body.Length)).Concat(body).ToArray()
    End Function

    Private Shared Function Number(name As String, value As ULong) As Byte()
        Return Pair(name, NameValueListReader.DataType.DATA_TYPE_UINT64, 1, Word(CLng(value >> 32)).Concat(Word(CLng(value And &HFFFFFFFFUL))).ToArray())
    End Function

    Private Shared Function Text(name As String, value As String) As Byte()
        Return Pair(name, NameValueListReader.DataType.DATA_TYPE_STRING, 1, Padded(value))
    End Function

    Private Shared Function Lists(name As String, ParamArray values As Byte()()) As Byte()
        If values.Length = 1 Then Return Pair(name, NameValueListReader.DataType.DATA_TYPE_NVLIST, 1, values(0))
        Return Pair(name, NameValueListReader.DataType.DATA_TYPE_NVLIST_ARRAY, values.Length, values.SelectMany(Function(v) v).ToArray())
    End Function

    ''' <summary>
    ''' A member disk: its label (at 16 KiB, after a 4-byte header) names the disk's guid and the
    ''' top-level device it belongs to, with that device's members by guid. An array of numbers
    ''' that the reader passes over comes first.
    ''' </summary>
    Private Sub AddMemberDisk(guid As ULong, tree As Byte())
        Dim data(262143) As Byte
        Dim unread As Byte() = Pair("holes", NameValueListReader.DataType.DATA_TYPE_UINT64_ARRAY, 2, New Byte(15) {})
        Dim label As Byte() = New Byte() {1, 1, 0, 0}.Concat(NvList(unread, Number(GuidKey, guid), Lists("tree", tree))).ToArray()
        label.CopyTo(data, 16384)
        Dim image As String = Path.Combine(folder, "disk" & Catalog.PoolDisks.Count & ".img")
        IO.File.WriteAllBytes(image, data)
        Catalog.PoolDisks.Add(FillPattern.OpenDiskImage(image, DiskImage.EntryType.None))
    End Sub

    Private Shared Function Members(ParamArray guids As ULong()) As Byte()()
        Return guids.Select(Function(g) NvList(Text(TypeKey, DiskType), Number(GuidKey, g))).ToArray()
    End Function

    ''' <summary>
    ''' A three-way mirror whose first member is missing: the device reads from the first member
    ''' there, and the members there are each other's copies.
    ''' </summary>
    <Fact>
    Public Sub MirrorMembersMakeOneDeviceAndCopiesOfEachOther()
        Dim tree As Byte() = NvList(Text(TypeKey, MirrorType), Number(IdKey, 7), Number(ShiftKey, 12), Lists("children", Members(101, 102, 103)))
        AddMemberDisk(102, tree)
        AddMemberDisk(103, tree)

        NameValueListReader.ResolveEntries()

        Dim device As Catalog.Dnode = Assert.Single(Catalog.Devices).Value
        Assert.Equal(7L, Catalog.Devices.Keys.Single())
        Assert.Equal(Catalog.VdevKind.Simple, device.ParityCount)
        Assert.Equal(New Long() {0}, device.ChildDisks)
        Assert.Equal(12, device.GetSectorShift())
        Assert.Equal(New Integer() {0, 1}, Catalog.DiskMirrors(0).ToArray())
        Assert.Equal(New Integer() {1, 0}, Catalog.DiskMirrors(1).ToArray())
        Assert.Equal(New Long() {DataStart, DataStart}, Catalog.DiskDataOffsets)
    End Sub

    ''' <summary>
    ''' A parity device keeps one column per member, in the label's order, -1 for a missing one.
    ''' </summary>
    <Fact>
    Public Sub ParityDeviceKeepsAColumnPerMember()
        Dim tree As Byte() = NvList(Text(TypeKey, ParityType), Number(IdKey, 2), Number(ParityKey, 1), Number(ShiftKey, 9), Lists("children", Members(201, 202, 203)))
        AddMemberDisk(203, tree)
        AddMemberDisk(202, tree)

        NameValueListReader.ResolveEntries()

        Dim device As Catalog.Dnode = Catalog.Devices(2)
        Assert.Equal(1, CInt(device.ParityCount))
        Assert.Equal(3, device.ChildCount)
        Assert.Equal(New Long() {-1, 1, 0}, device.ChildDisks)
        Assert.Equal(New Integer() {0}, Catalog.DiskMirrors(0).ToArray())
    End Sub

#End Region

#Region "Block trees made by the tests"

    ''' <summary>
    ''' A disk image whose data area the test fills: each block stored gets a 128-byte block
    ''' pointer (one copy on device 0, uncompressed, SHA-256 checked, birth txg 5).
    ''' </summary>
    Private NotInheritable Class PoolBuilder
        Private ReadOnly stream As FileStream
        Private nextSector As Long = 0

        Friend Sub New(image As String)
            stream = IO.File.Create(image)
            stream.SetLength(DataStart + 1048576L)
        End Sub

        ''' <summary>
        ''' Stores data (a multiple of 512 bytes) and returns its pointer; a damaged block is
        ''' stored with one byte changed after its checksum was taken.
        ''' </summary>
        Friend Function Store(data As Byte(), type As Catalog.ObjectType, level As Integer, Optional damaged As Boolean = False) As Byte()
            Dim sectors As Long = data.Length \ 512
            Dim pointer(127) As Byte
            BitConverter.GetBytes(CULng(sectors)).CopyTo(pointer, 0)
            BitConverter.GetBytes(CULng(nextSector)).CopyTo(pointer, 8)
            Dim properties As ULong = CULng(sectors - 1) Or CULng(sectors - 1) << 16 Or CULng(Catalog.CompressionType.ZIO_COMPRESS_OFF) << 32 Or
                CULng(ChildWriter.CompressionKind.ZIO_CHECKSUM_SHA256) << 40 Or CULng(type) << 48 Or CULng(level) << 56
            BitConverter.GetBytes(properties).CopyTo(pointer, &H30)
            BitConverter.GetBytes(5UL).CopyTo(pointer, &H50)
            Dim digest As Byte()
            Using hash As SHA256 = SHA256.Create()
                digest = hash.ComputeHash(data)
            End Using
            ' The checksum words hold the digest big-endian, 8 bytes each.
            For i As Integer = 0 To 31
                pointer(&H60 + (i \ 8) * 8 + 7 - i Mod 8) = digest(i)
            Next

            Dim written As Byte() = DirectCast(data.Clone(), Byte())
            If damaged Then written(0) = CByte(written(0) Xor 255)
            stream.Position = DataStart + nextSector * 512
            stream.Write(written, 0, written.Length)
            nextSector += sectors
            Return pointer
        End Function

        Friend Sub Close()
            stream.Dispose()
        End Sub
    End Class

    Private Shared ReadOnly Hole(127) As Byte

    Private Shared Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    ''' <summary>
    ''' One 512-byte object: its type, levels and indirect block shift, block size in sectors, the
    ''' number of its last block, its block pointers and an optional file bonus (size and parent).
    ''' </summary>
    Private Shared Function ObjectBytes(kind As Catalog.ObjectType, levels As Integer, indirectShift As Integer, blockSectors As Integer, lastBlock As Long, pointers As Byte()(), Optional size As Long = -1, Optional parent As Long = 0) As Byte()
        Dim data(511) As Byte
        data(0) = CByte(kind)
        data(1) = CByte(indirectShift)
        data(2) = CByte(levels)
        data(3) = CByte(pointers.Length)
        BitConverter.GetBytes(CUShort(blockSectors)).CopyTo(data, 8)
        BitConverter.GetBytes(lastBlock).CopyTo(data, 16)
        Concat(pointers).CopyTo(data, 64)
        If size >= 0 Then
            Dim bonus As Integer = 64 + pointers.Length * 128
            data(4) = 17
            BitConverter.GetBytes(CUShort(264)).CopyTo(data, 10)
            BitConverter.GetBytes(size).CopyTo(data, bonus + 80)
            BitConverter.GetBytes(parent).CopyTo(data, bonus + 88)
        End If
        Return data
    End Function

    Private Shared Function Filled(length As Integer, value As Byte) As Byte()
        Return Enumerable.Repeat(value, length).ToArray()
    End Function

    ''' <summary>
    ''' A file of 16 blocks of 512 bytes under two levels (1 KiB indirect blocks of 8 pointers): the
    ''' first indirect block holds block 0, a hole, block 2 (damaged) and holes; the second indirect
    ''' block is damaged, so its 8 blocks cannot be found.
    ''' </summary>
    Private Function FileWithHoleAndBadBlocks() As Catalog.Container
        Dim image As String = Path.Combine(folder, "tree.img")
        Dim pool As New PoolBuilder(image)
        Dim first As Byte() = pool.Store(Filled(512, 1), Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 0)
        Dim third As Byte() = pool.Store(Filled(512, 3), Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 0, True)
        Dim left As Byte() = pool.Store(Concat(first, Hole, third, Hole, Hole, Hole, Hole, Hole), Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 1)
        Dim right As Byte() = pool.Store(Concat(first, first, first, first, first, first, first, first), Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 1, True)
        pool.Close()
        OpenDisk(image)
        UseDiskAsDevice0()
        Return Catalog.Container.Parse(ObjectBytes(Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 2, 10, 1, 15, {left, right}), 0, Catalog.Container.ReadMode.Normal, False)
    End Function

    ''' <summary>
    ''' Every block gets an extent: found blocks with their pointer and checked status, holes as
    ''' good extents without pointer, and the blocks under an unreadable indirect block as one bad
    ''' extent as long as all of them.
    ''' </summary>
    <Fact>
    Public Sub BlockTreeListsHolesAndBadBlocks()
        Dim file As Catalog.Container = FileWithHoleAndBadBlocks()

        Dim extents As List(Of BlockRecord) = Solve(file, False)

        Assert.Equal({0L, 512, 1024, 1536, 2048, 2560, 3072, 3584, 4096}, extents.Select(Function(b) b.Offset).ToArray())
        Assert.Equal(4096L, extents.Last().Length)
        Assert.Equal({True, False, True, False, False, False, False, False, False}, extents.Select(Function(b) b.Pointer IsNot Nothing).ToArray())
        Assert.Equal({Catalog.BlockStatus.Good, Catalog.BlockStatus.Good, Catalog.BlockStatus.Bad, Catalog.BlockStatus.Good, Catalog.BlockStatus.Good,
                      Catalog.BlockStatus.Good, Catalog.BlockStatus.Good, Catalog.BlockStatus.Good, Catalog.BlockStatus.Bad}, extents.Select(Function(b) b.Status).ToArray())
    End Sub

    ''' <summary>
    ''' An empty entry among a leaf level's pointers stands for a hole, as it does on the levels
    ''' above.
    ''' </summary>
    <Fact>
    Public Sub EmptyLeafPointerIsAHole()
        Dim file As Catalog.Container = Catalog.Container.Parse(ObjectBytes(Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 1, 10, 1, 1, {Hole, Hole}), 0, Catalog.Container.ReadMode.Normal, False)
        file.block_pointers(1) = Nothing

        Dim extents As List(Of BlockRecord) = Solve(file, False)

        Assert.Equal({0L, 512}, extents.Select(Function(b) b.Offset).ToArray())
        Assert.All(extents, Sub(b) Assert.Null(b.Pointer))
        Assert.All(extents, Sub(b) Assert.Equal(Catalog.BlockStatus.Good, b.Status))
    End Sub

    ''' <summary>
    ''' With fail-fast the solve reports the unreadable indirect block, and an object with one is
    ''' not loaded as a dataset root.
    ''' </summary>
    <Fact>
    Public Sub BadIndirectBlockFailsTheFailFastSolve()
        Dim file As Catalog.Container = FileWithHoleAndBadBlocks()

        Assert.False(TreeSolver.SolveRoot(file, New List(Of BlockRecord), True))
        Assert.False(ObjectScanner.TryLoadObject(file))
        Assert.Empty(ObjectScanner.FallbackBlocks)
    End Sub

    ''' <summary>
    ''' The reader that walks the tree as blocks are asked for hands out the same extents, with the
    ''' found blocks left unchecked.
    ''' </summary>
    <Fact>
    Public Sub BlockReaderWalksTheSameExtents()
        Dim file As Catalog.Container = FileWithHoleAndBadBlocks()
        Dim reader As New Catalog.BlockReader()
        Dim walked As New List(Of String)

        reader.StartObject(file, False)
        Dim extent As New BlockRecord()
        While reader.ReadNext(extent)
            walked.Add(extent.Offset & "+" & extent.Length & " " & (extent.Pointer IsNot Nothing) & " " & extent.Status.ToString())
        End While

        Assert.Equal(Solve(file, False).Select(Function(b) b.Offset & "+" & b.Length & " " & (b.Pointer IsNot Nothing) & " " & If(b.Pointer IsNot Nothing, "Unknown", b.Status.ToString())), walked)
    End Sub

#End Region

#Region "Folder trees"

    Private Shared Function Microzap(ParamArray entries As KeyValuePair(Of String, Long)()) As Byte()
        Dim data(511) As Byte
        BitConverter.GetBytes(CULng(FeatureFlag.ZapMicro)).CopyTo(data, 0)
        For i As Integer = 0 To entries.Length - 1
            BitConverter.GetBytes(entries(i).Value).CopyTo(data, 64 + i * 64)
            System.Text.Encoding.UTF8.GetBytes(entries(i).Key).CopyTo(data, 64 + i * 64 + 14)
        Next
        Return data
    End Function

    Private Shared Function Entry(name As String, id As Long) As KeyValuePair(Of String, Long)
        Return New KeyValuePair(Of String, Long)(name, id)
    End Function

    ''' <summary>
    ''' A dataset whose master node names folder 2 as the root (under the key the program looks
    ''' for): 2 holds a.txt (100 bytes) and folder sub, sub holds b.txt (50) and folder deep, deep
    ''' holds c.txt (25). The root folder is its own parent, as on a real pool.
    ''' </summary>
    <Fact>
    Public Sub MasterNodeRootPutsTheTreeUnderTheDataset()
        Dim image As String = Path.Combine(folder, "dataset.img")
        Dim pool As New PoolBuilder(image)
        Dim zap As Func(Of KeyValuePair(Of String, Long)(), Byte()) = Function(e) pool.Store(Microzap(e), Catalog.ObjectType.DMU_OT_DIRECTORY_CONTENTS, 0)
        Dim folderObject As Func(Of Byte(), Long, Byte()) = Function(z, parent) ObjectBytes(Catalog.ObjectType.DMU_OT_DIRECTORY_CONTENTS, 1, 14, 1, 0, {z}, 3, parent)
        Dim fileObject As Func(Of Long, Long, Byte()) = Function(size, parent) ObjectBytes(Catalog.ObjectType.DMU_OT_PLAIN_FILE_CONTENTS, 1, 14, 1, 0, {Hole}, size, parent)
        Dim objects As Byte() = Concat(New Byte(511) {},
            ObjectBytes(Catalog.ObjectType.DMU_OT_MASTER_NODE, 1, 14, 1, 0, {zap({Entry(StringTable.Get(2078654445), 2)})}),
            folderObject(zap({Entry("a.txt", 3), Entry("sub", 4)}), 2),
            fileObject(100, 2),
            folderObject(zap({Entry("b.txt", 6), Entry("deep", 5)}), 2),
            folderObject(zap({Entry("c.txt", 7)}), 4),
            fileObject(50, 4),
            fileObject(25, 5))
        Dim root As Catalog.Container = Catalog.Container.Parse(ObjectBytes(Catalog.ObjectType.DMU_OT_DNODE, 1, 14, 8, 0, {pool.Store(objects, Catalog.ObjectType.DMU_OT_DNODE, 0)}), 0, Catalog.Container.ReadMode.Normal, False)
        pool.Close()
        OpenDisk(image)
        UseDiskAsDevice0()

        Dim dataset As CacheEntry = ScanOnlyDataset(root)

        Dim top As Catalog.CatalogNode = dataset.GetPrimary()
        Assert.Equal(2L, top.Id)
        Assert.Empty(dataset.Secondary.Children)
        Assert.Equal({"a.txt"}, Files(top))
        Dim [sub] As Catalog.CatalogNode = Assert.Single(top.Children)
        Assert.Equal("sub", [sub].GetDisplayName())
        Assert.Equal({"b.txt"}, Files([sub]))
        Dim deep As Catalog.CatalogNode = Assert.Single([sub].Children)
        Assert.Equal("sub" & Path.DirectorySeparatorChar & "deep", deep.GetPath())
        Assert.Equal({"c.txt"}, Files(deep))
        Assert.Equal(25L, FileSize(deep, 0))
        ' The figures of the whole tree: folders, files, bytes, largest file, depth.
        Assert.Equal({2L, 3, 175, 100, 2}, {top.FolderCount, top.FileCount, top.FileBytes, top.LargestFileBytes, top.MaxDepth})
    End Sub

    ''' <summary>
    ''' The naming pass over a pool's object set (LabelCache.ProcessContainer, which UpdateEntries
    ''' runs for each pending chunk): a dataset named in a child map whose head object number is
    ''' damaged past the signed range is logged as having no head, and the pass goes on.
    ''' </summary>
    <Fact>
    Public Sub NamingPassLogsADamagedHeadObjectNumber()
        Dim image As String = Path.Combine(folder, "mos.img")
        Dim pool As New PoolBuilder(image)
        Dim zap As Func(Of KeyValuePair(Of String, Long)(), Byte()) = Function(e) pool.Store(Microzap(e), Catalog.ObjectType.DMU_OT_OBJECT_DIRECTORY, 0)
        Dim dataset As Byte() = ObjectBytes(Catalog.ObjectType.DMU_OT_DSL_DATASET, 1, 14, 1, 0, {Hole})
        BitConverter.GetBytes(&HFFFFFFFFFFFFFFF0UL).CopyTo(dataset, 64 + 128 + 8)
        Dim objects As Byte() = Concat(New Byte(511) {},
            ObjectBytes(Catalog.ObjectType.DMU_OT_OBJECT_DIRECTORY, 1, 14, 1, 0, {zap({})}),
            ObjectBytes(Catalog.ObjectType.DMU_OT_DSL_DATASET_CHILD_MAP, 1, 14, 1, 0, {zap({Entry("data", 3)})}),
            dataset)
        Dim root As Catalog.Container = Catalog.Container.Parse(ObjectBytes(Catalog.ObjectType.DMU_OT_DNODE, 1, 14, 4, 0, {pool.Store(objects, Catalog.ObjectType.DMU_OT_DNODE, 0)}), 0, Catalog.Container.ReadMode.Normal, False)
        pool.Close()
        OpenDisk(image)
        UseDiskAsDevice0()
        Dim trace As System.Text.StringBuilder = CType(GetType(DiagnosticLogger).GetField("TraceBuffer", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), System.Text.StringBuilder)
        Dim before As Integer = trace.Length

        GetType(LabelCache).GetMethod("ProcessContainer", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {root})

        Assert.Contains(StringTable.bea(2078650952), trace.ToString(before, trace.Length - before))
    End Sub

    ''' <summary>
    ''' A folder with files b (50) and a (100) and a folder deep with c (25), under the root.
    ''' </summary>
    Private Shared Function NestedFolders(dataset As CacheEntry) As Catalog.CatalogNode()
        Dim root As Catalog.CatalogNode = dataset.GetPrimary()
        root.Owner = dataset
        Dim docs As New Catalog.CatalogNode With {.Id = 5, .Owner = dataset}
        Dim deep As New Catalog.CatalogNode With {.Id = 6, .Owner = dataset}
        docs.SetName("docs")
        deep.SetName("deep")
        docs.SetParent(root)
        deep.SetParent(docs)
        root.Children.Add(docs)
        docs.Children.Add(deep)
        For Each file As Tuple(Of Catalog.CatalogNode, String, Long) In {Tuple.Create(docs, "b", 50L), Tuple.Create(docs, "a", 100L), Tuple.Create(deep, "c", 25L)}
            CacheRecord.Pool.Append(New CacheRecord With {.FileLength = file.Item3, .ParentFolder = file.Item1})
            file.Item1.RecordIds.Add(CInt(CacheRecord.Pool.GetCount() - 1))
            file.Item1.NameIds.Add(NameTable.Intern(file.Item2))
        Next
        Return {root, docs, deep}
    End Function

    ''' <summary>
    ''' Checking a folder checks all below it; the folders above become partly checked, and every
    ''' level counts the checked bytes below it.
    ''' </summary>
    <Fact>
    Public Sub CheckStatesPropagateAndSizesAddUp()
        Dim dataset As New CacheEntry()
        Dim nodes As Catalog.CatalogNode() = NestedFolders(dataset)
        Dim root As Catalog.CatalogNode = nodes(0), docs As Catalog.CatalogNode = nodes(1), deep As Catalog.CatalogNode = nodes(2)

        deep.SetCheckState(Catalog.CheckStateValue.Checked, True)
        Assert.Equal({Catalog.CheckStateValue.Checked, Catalog.CheckStateValue.Indeterminate, Catalog.CheckStateValue.Indeterminate, Catalog.CheckStateValue.Indeterminate},
                     {deep.GetCheckState(), docs.GetCheckState(), root.GetCheckState(), dataset.GetCheckState()})
        Assert.Equal({25L, 25, 25, 25}, {deep.GetSize(), docs.GetSize(), root.GetSize(), dataset.GetSize()})

        docs.OverrideDefaultStateAt(0, True, True)
        docs.OverrideDefaultStateAt(1, True, True)
        Assert.Equal(Catalog.CheckStateValue.Checked, dataset.GetCheckState())
        Assert.Equal(175L, dataset.GetSize())

        dataset.SetCheckState(Catalog.CheckStateValue.Unchecked, True)
        Assert.Equal({Catalog.CheckStateValue.Unchecked, Catalog.CheckStateValue.Unchecked, Catalog.CheckStateValue.Unchecked},
                     {deep.GetCheckState(), docs.GetCheckState(), dataset.GetCheckState()})
        Assert.Equal(0L, dataset.GetSize())
        Assert.False(deep.IsFileChecked(0))
    End Sub

    ''' <summary>
    ''' Completing the tree sorts files by name, and a file's check mark moves with it.
    ''' </summary>
    <Fact>
    Public Sub SortingFilesKeepsTheirCheckMarks()
        Dim dataset As New CacheEntry()
        Dim docs As Catalog.CatalogNode = NestedFolders(dataset)(1)
        docs.OverrideDefaultStateAt(0, True, True)

        dataset.GetPrimary().Complete()

        Assert.Equal({"a", "b"}, Files(docs))
        Assert.Equal({False, True}, {docs.IsFileChecked(0), docs.IsFileChecked(1)})
        Assert.Equal(50L, docs.GetSize())
    End Sub

#End Region

End Class
