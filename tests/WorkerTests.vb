Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' The scan as the main window starts it (RunWorkerWithProgress: a thread on Worker.ScanPool, started
''' with the pool's path), on the shared pool image (tests/data/pool.img.gz, made with zfs-fuse).
''' </summary>
Public Class WorkerTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "worker-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
        Catalog.Devices.Clear()
        ' What earlier tests learned of the same image's blocks is forgotten, so the scan knows only
        ' what it reads itself.
        For Each name As String In {"Statuses", "Indirect", "Leaves", "AttributeSets", "Metadata"}
            Dim known As Object = GetType(BlockMetadataStore).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
            known.GetType().GetMethod("Clear").Invoke(known, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Closes the disks and lets the disk workers that ScanPool started see the end flag. The scan
    ''' marked every block it could not read (no device known) Bad for the life of the process; the
    ''' marks go, so later tests on the same image can read those blocks.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WorkerPool.CompleteAll()
        Utilities.StopRequested = True
        Thread.Sleep(100)
        Utilities.StopRequested = False
        Catalog.PoolDisks.Clear()
        Dim statuses As Object = GetType(BlockMetadataStore).GetField("Statuses", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        statuses.GetType().GetMethod("Clear").Invoke(statuses, Nothing)
        Directory.Delete(folder, True)
    End Sub

    Private Shared Sub RunScan(pool As String)
        Worker.ErrorMessage = String.Empty
        Dim workerThread As New Thread(AddressOf Worker.ScanPool)
        workerThread.Start(pool)
        Assert.True(workerThread.Join(120000))
    End Sub

    ''' <summary>
    ''' All seven steps run. The search finds the object-set headers with every copy: the newest is
    ''' the pool's own object set of txg 26 at zdb's rootbp DVAs 84a00, c04a00 and 1784a00 (plus the
    ''' 4 MiB before the data area). The label keys are hidden, so no device is known: no uberblock
    ''' root becomes a pending chunk, the naming pass has nothing to do, and no block tree loads.
    ''' </summary>
    <Fact>
    Public Sub FullScanOfThePoolImageFindsTheObjectSetHeaders()
        Dim image As String = Path.Combine(folder, "pool.img")
        Dim packed As String = Path.Combine(Path.GetDirectoryName(GetType(WorkerTests).Assembly.Location), "..", "..", "..", "data", "pool.img.gz")
        Using source As New GZipStream(IO.File.OpenRead(packed), CompressionMode.Decompress), target As FileStream = IO.File.Create(image)
            source.CopyTo(target)
        End Using

        RunScan(image)

        Assert.Equal(String.Empty, Worker.ErrorMessage)
        Assert.Equal(7, Worker.CurrentStep)
        Assert.Equal(1, Catalog.PoolDisks.Count)
        Assert.Equal(New Long() {64 * 1048576L}, Progress.DiskBytesRead.ToArray())
        Assert.Equal(New Long() {64 * 1048576L}, Progress.DiskBytesSearched.ToArray())

        Assert.Equal(19, DependencyIndex.Chunks.Count)
        Assert.Equal(DependencyIndex.Chunks.Count, DependencyIndex.ChunkIds.Count)
        Dim newest As ChildRef = DependencyIndex.Chunks(0)
        Assert.Equal(Catalog.CompressionType.ZIO_COMPRESS_LZJB, newest.CompressionCode)
        Assert.Equal(&H484A00L, newest.DiskOffset)
        Assert.Equal(26UL, Catalog.Container.ReadRoot(newest).Txg)
        Assert.Equal(New ULong() {&H484A00UL, &H1004A00UL, &H1B84A00UL}, DependencyIndex.ChunkLinks(DependencyIndex.ChunkIds(0)).Select(Function(link) link.Low).ToArray())
        Dim txgs As ULong() = DependencyIndex.Chunks.Select(Function(chunk) Catalog.Container.ReadRoot(chunk).Txg).ToArray()
        Assert.Equal(txgs.OrderByDescending(Function(txg) txg).ToArray(), txgs)

        Assert.Empty(Catalog.Devices)
        Assert.NotEmpty(NameValueListReader.rootPointers)
        Assert.Empty(DependencyIndex.PendingChunks)
        Assert.Equal(DependencyIndex.Chunks.Count, Catalog.DatasetLabels.Count)
        Assert.Equal(19L, Progress.ObjectSetsFound)
        Assert.Equal(19L, Progress.ObjectSetsScanned)
        Assert.Equal(Progress.ObjectSlotsFound, Progress.ObjectSlotsScanned)
        Assert.Empty(Catalog.Archives)
    End Sub

    <Fact>
    Public Sub MissingImageEndsTheRunWithAMessage()
        RunScan(Path.Combine(folder, "absent.img"))

        Assert.NotEqual(String.Empty, Worker.ErrorMessage)
        Assert.Equal(1, Worker.CurrentStep)
        Assert.Empty(Catalog.PoolDisks)
    End Sub
End Class
