Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' The restore: ArchiveWriter.ExtractAll, on its own thread as the main window starts it, writes
''' the checked files of a dataset that the scan found on the shared pool image
''' (tests/data/pool.img.gz: testpool's /docs/readme.txt and /docs/sub/data.bin); the rules for
''' files already there, the padding of unreadable ranges and cancelling; and the progress page.
''' </summary>
Public Class RestoreTests
    Implements IClassFixture(Of ScannedPool), IDisposable

    Private ReadOnly pool As ScannedPool
    Private ReadOnly target As String

    Public Sub New(pool As ScannedPool)
        Me.pool = pool
        target = Path.Combine(pool.Folder, Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Array.Clear(ArchiveWriter.DamagedBuffer, 0, ArchiveWriter.DamagedBuffer.Length)
        If Directory.Exists(target) Then Directory.Delete(target, True)
    End Sub

    ''' <summary>
    ''' Runs the job on a thread of its own, as OnSaveClick does, until ExtractAll ends.
    ''' </summary>
    Private Function Run(job As ArchiveWriter.ExtractJob) As ArchiveWriter.ExtractJob
        If job.DestinationRoot Is Nothing Then job.DestinationRoot = target
        job.Items.Add(pool.Dataset.Secondary)
        job.TotalBytes = pool.Dataset.Secondary.GetSize()
        ArchiveWriter.CurrentJob = job
        Dim worker As New Thread(AddressOf ArchiveWriter.ExtractAll) With {.IsBackground = True}
        worker.Start()
        Assert.True(worker.Join(60000))
        Assert.True(job.Finished)
        Return job
    End Function

    Private Function Restored(name As String) As String
        Return Directory.GetFiles(target, name, SearchOption.AllDirectories).Single()
    End Function

    Private Function DataBin() As Byte()
        Dim bytes(19999) As Byte
        Using stream As FileStream = IO.File.OpenRead(pool.Image)
            stream.Position = ScannedPool.DataBinOffset
            stream.Read(bytes, 0, bytes.Length)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' The file beside the given one that a restore added under another name.
    ''' </summary>
    Private Shared Function Beside(file As String) As String
        Return Directory.GetFiles(Path.GetDirectoryName(file)).Single(Function(other) other <> file)
    End Function

    ''' <summary>
    ''' The options dialog with its defaults (separate folders, skip when name and size match,
    ''' zeros) gives the job; the checked files come out with their bytes, their folders and the
    ''' time the pool gives them, and the progress reaches the total.
    ''' </summary>
    <Fact>
    Public Sub CheckedFilesOfTheScannedDatasetAreWrittenWithTheirBytes()
        Dim job As ArchiveWriter.ExtractJob
        Using dialog As New RestoreOptionsDialog
            dialog.Show()
            CType(dialog.Controls(0), TableLayoutPanel).GetControlFromPosition(1, 0).Text = target
            CType(dialog.AcceptButton, Button).PerformClick()
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            job = dialog.Job
        End Using
        Assert.Equal(target, job.DestinationRoot)

        Run(job)

        Dim readme As String = Restored("readme.txt")
        Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(readme))
        Assert.Equal(New Date(2026, 12, 15, 19, 47, 56), IO.File.GetLastWriteTimeUtc(readme), TimeSpan.FromSeconds(1))
        Dim data As String = Restored("data.bin")
        Assert.Equal(DataBin(), IO.File.ReadAllBytes(data))
        Assert.Equal(Path.Combine(Path.GetDirectoryName(readme), "sub"), Path.GetDirectoryName(data))
        Assert.Equal(20011L, job.TotalBytes)
        Assert.Equal(job.TotalBytes, job.ProgressBytes)
    End Sub

    ''' <summary>
    ''' Skip with verify, on a second restore into the same folder: by name and size a same-sized
    ''' file is kept and one of another size gets a renamed copy beside it; with a full compare a
    ''' same-sized file with other bytes gets the copy and an equal one is kept.
    ''' </summary>
    <Fact>
    Public Sub SkipKeepsOnlyFilesThatPassTheVerify()
        Run(New ArchiveWriter.ExtractJob With {.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Overwrite})
        Dim readme As String = Restored("readme.txt")
        Dim data As String = Restored("data.bin")
        IO.File.WriteAllText(readme, "HELLO POOL" & vbLf)
        IO.File.WriteAllBytes(data, New Byte(99) {})

        Run(New ArchiveWriter.ExtractJob With {.VerifyMode = RestoreOptionsDialog.VerifyLevel.NameSize, .FailedAction = RestoreOptionsDialog.ConflictPolicy.Rename})
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(readme)))
        Assert.Equal(100L, New FileInfo(data).Length)
        Assert.Equal(DataBin(), IO.File.ReadAllBytes(Beside(data)))

        IO.File.Delete(Beside(data))
        IO.File.WriteAllBytes(data, DataBin())
        Run(New ArchiveWriter.ExtractJob With {.VerifyMode = RestoreOptionsDialog.VerifyLevel.All, .FailedAction = RestoreOptionsDialog.ConflictPolicy.Rename})
        Assert.Equal("HELLO POOL" & vbLf, IO.File.ReadAllText(readme))
        Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(Beside(readme)))
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(data)))
    End Sub

    ''' <summary>
    ''' Rename writes the file beside one of the same name, which stays; Overwrite replaces it.
    ''' </summary>
    <Theory>
    <InlineData(CInt(RestoreOptionsDialog.ConflictPolicy.Rename))>
    <InlineData(CInt(RestoreOptionsDialog.ConflictPolicy.Overwrite))>
    Public Sub ExistingFilesAreRenamedOrOverwritten(policy As Integer)
        Run(New ArchiveWriter.ExtractJob With {.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Overwrite})
        Dim readme As String = Restored("readme.txt")
        IO.File.WriteAllText(readme, "old")

        Run(New ArchiveWriter.ExtractJob With {.ExistingAction = CType(policy, RestoreOptionsDialog.ConflictPolicy)})
        If policy = RestoreOptionsDialog.ConflictPolicy.Rename Then
            Assert.Equal("old", IO.File.ReadAllText(readme))
            Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(Beside(readme)))
        Else
            Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(readme))
            Assert.Single(Directory.GetFiles(Path.GetDirectoryName(readme)))
        End If
    End Sub

    ''' <summary>
    ''' Under Overwrite, a folder that lists two files whose names differ only in case (one name
    ''' where names ignore case) has both written, and the restore goes on past them.
    ''' </summary>
    <Fact>
    Public Sub OverwriteTakesTwoFilesOfOneName()
        Dim docs As Catalog.CatalogNode = pool.Dataset.Secondary
        Do Until Enumerable.Range(0, docs.RecordIds.Count).Any(Function(i) docs.FileNameAt(i) = "readme.txt")
            docs = docs.Children.Single()
        Loop
        docs.RecordIds.Add(docs.RecordIds(0))
        docs.NameIds.Add(NameTable.Intern("README.TXT"))
        docs.OverrideDefaultStateAt(docs.RecordIds.Count - 1, True, True)
        Try
            Run(New ArchiveWriter.ExtractJob With {.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Overwrite})
        Finally
            docs.RecordIds.RemoveAt(docs.RecordIds.Count - 1)
            docs.NameIds.RemoveAt(docs.NameIds.Count - 1)
            pool.Dataset.Secondary.SetCheckState(Catalog.CheckStateValue.Checked, True)
        End Try

        Assert.Equal(IO.File.ReadAllText(Restored("readme.txt")), IO.File.ReadAllText(Restored("README.TXT")))
        Assert.Equal(DataBin(), IO.File.ReadAllBytes(Restored("data.bin")))
    End Sub

    ''' <summary>
    ''' Files that cannot be written (on /dev/full, as on a full disk) are reported in the program's
    ''' log as failed, by the batch writer and by the direct writer that a verifying Skip uses, both
    ''' a large one (data.bin, whose write fails) and a small one (readme.txt, whose bytes wait in
    ''' the file's buffer until it is closed), and the restore goes on past them; the batch writer
    ''' does not count data.bin's bytes as restored.
    ''' </summary>
    <Theory>
    <InlineData(CInt(RestoreOptionsDialog.ConflictPolicy.Overwrite))>
    <InlineData(CInt(RestoreOptionsDialog.ConflictPolicy.Skip))>
    Public Sub AFileThatCannotBeWrittenIsReportedAsFailed(policy As Integer)
        Run(New ArchiveWriter.ExtractJob With {.ExistingAction = RestoreOptionsDialog.ConflictPolicy.Overwrite})
        Dim readme As String = Restored("readme.txt")
        Dim data As String = Restored("data.bin")
        For Each file As String In {readme, data}
            IO.File.Delete(file)
            Process.Start("ln", "-s /dev/full """ & file & """").WaitForExit()
        Next
        Dim trace As System.Text.StringBuilder = CType(GetType(DiagnosticLogger).GetField("TraceBuffer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), System.Text.StringBuilder)
        Dim before As Integer = trace.Length
        Try
            Dim job As ArchiveWriter.ExtractJob = Run(New ArchiveWriter.ExtractJob With {.ExistingAction = CType(policy, RestoreOptionsDialog.ConflictPolicy), .VerifyMode = RestoreOptionsDialog.VerifyLevel.All, .FailedAction = RestoreOptionsDialog.ConflictPolicy.Overwrite})

            Dim failed As String = StringTable.bea(2078606872)
            Dim logged As String = trace.ToString(before, trace.Length - before)
            Assert.Equal(2, (logged.Length - logged.Replace(failed, String.Empty).Length) \ failed.Length)
            If policy = RestoreOptionsDialog.ConflictPolicy.Overwrite Then Assert.True(job.ProgressBytes < job.TotalBytes)
        Finally
            IO.File.Delete(readme)
            IO.File.Delete(data)
        End Try
    End Sub

    ''' <summary>
    ''' A block that fails its checksum is written as padding of its length: zeros, or the damaged
    ''' pattern, by the batch writer and by the direct writer that verified restores use.
    ''' </summary>
    <Theory>
    <InlineData(CInt(RestoreOptionsDialog.PaddingMode.Zeros), CInt(RestoreOptionsDialog.VerifyLevel.NameSize))>
    <InlineData(CInt(RestoreOptionsDialog.PaddingMode.Damaged), CInt(RestoreOptionsDialog.VerifyLevel.All))>
    Public Sub UnreadableBlocksArePadded(padding As Integer, verify As Integer)
        Dim blocks As New List(Of BlockRecord)
        TreeSolver.SolveRoot(pool.Dataset.Meta, blocks, False)
        Dim pointer As BlockPointer = ObjectScanner.FindObjectAt(8, 512, blocks, Nothing).block_pointers(0)
        For index As Integer = 0 To ArchiveWriter.DamagedBuffer.Length - 1
            ArchiveWriter.DamagedBuffer(index) = CByte(index Mod 251)
        Next
        Flip(100)
        Try
            Run(New ArchiveWriter.ExtractJob With {.PaddingStyle = CType(padding, RestoreOptionsDialog.PaddingMode), .VerifyMode = CType(verify, RestoreOptionsDialog.VerifyLevel)})
        Finally
            ' The block is good again, and the program forgets that it was bad.
            Flip(100)
            BlockMetadataStore.SetStatus(pointer, Catalog.BlockStatus.Unknown)
        End Try

        Dim expected(19999) As Byte
        If padding = RestoreOptionsDialog.PaddingMode.Damaged Then Array.Copy(ArchiveWriter.DamagedBuffer, expected, expected.Length)
        Assert.Equal(expected, IO.File.ReadAllBytes(Restored("data.bin")))
        Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(Restored("readme.txt")))
    End Sub

    ''' <summary>
    ''' Inverts one byte of data.bin's block in the image.
    ''' </summary>
    Private Sub Flip(offset As Integer)
        Dim current As Byte = DataBin()(offset)
        Using stream As New FileStream(pool.Image, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            stream.Position = ScannedPool.DataBinOffset + offset
            stream.WriteByte(CByte(current Xor 255))
        End Using
    End Sub

    ''' <summary>
    ''' Cancelling while the first file is queued: that file is still written, no other starts,
    ''' the log is closed and the job ends as finished.
    ''' </summary>
    <Fact>
    Public Sub CancellingStopsBeforeTheNextFile()
        Directory.CreateDirectory(target)
        Dim log As New CancellingLog(Path.Combine(target, "restore.log"))
        Dim job As ArchiveWriter.ExtractJob = Run(New ArchiveWriter.ExtractJob With {.LogWriter = log})

        Assert.True(job.CancelRequested)
        Assert.Equal("hello pool" & vbLf, IO.File.ReadAllText(Restored("readme.txt")))
        Assert.Empty(Directory.GetFiles(target, "data.bin", SearchOption.AllDirectories))
        Assert.Null(job.LogWriter)
        Assert.Equal(1, IO.File.ReadAllLines(Path.Combine(target, "restore.log")).Length)
    End Sub

    ''' <summary>
    ''' A restore that fails (its folder cannot be made) still closes its log and ends as finished,
    ''' so the progress page can go back.
    ''' </summary>
    <Fact>
    Public Sub AFailedRestoreStillFinishes()
        Directory.CreateDirectory(target)
        IO.File.WriteAllText(Path.Combine(target, "file"), String.Empty)
        Dim log As New StreamWriter(Path.Combine(target, "restore.log"))
        Dim job As ArchiveWriter.ExtractJob = Run(New ArchiveWriter.ExtractJob With {.DestinationRoot = Path.Combine(target, "file", "out") & Path.DirectorySeparatorChar, .LogWriter = log})

        Assert.Null(job.LogWriter)
        Assert.Empty(Directory.GetFiles(target, "readme.txt", SearchOption.AllDirectories))
    End Sub

    ''' <summary>
    ''' A log that presses Abort once the first file is logged.
    ''' </summary>
    Private NotInheritable Class CancellingLog
        Inherits StreamWriter

        Sub New(path As String)
            MyBase.New(path)
        End Sub

        Public Overrides Sub WriteLine(format As String, ParamArray arg() As Object)
            MyBase.WriteLine(format, arg)
            ArchiveWriter.CurrentJob.CancelRequested = True
        End Sub
    End Class

    ''' <summary>
    ''' The progress page follows the job on each timer tick: the bar and the summary show the
    ''' bytes and the mode texts; once the job is finished the timer stops and the browse page
    ''' comes back.
    ''' </summary>
    <Fact>
    Public Sub ProgressPageShowsTheJobAndReturnsWhenFinished()
        Dim window As New MainForm()
        window.Show()
        Try
            Dim tick As Reflection.MethodInfo = GetType(MainForm).GetMethod("OnUpdateTimerTick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim job As New ArchiveWriter.ExtractJob With {.TotalBytes = 4000, .ProgressBytes = 1000, .Label = "restoring", .ExistingAction = RestoreOptionsDialog.ConflictPolicy.Skip, .Output = RestoreOptionsDialog.MergeMode.MergeObjectSets, .ProgressReporter = New ProgressHelper.ProgressTracker("restore", Catalog.PoolDisks)}
            ArchiveWriter.CurrentJob = job
            window.UpdateTimer.Start()
            Dim bar As ProgressBar = window.TotalProgress

            ' Before the job knows its total, the bar stands at its start.
            job.TotalBytes = 0
            tick.Invoke(window, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(bar.Minimum, bar.Value)
            job.TotalBytes = 4000

            tick.Invoke(window, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(bar.Minimum + (bar.Maximum - bar.Minimum) \ 4, bar.Value)
            Assert.Equal("restoring", window.StatusText.Text)
            Dim summary As String = window.SummaryLabel.Text
            Assert.Contains(Formatter.FormatSize(1000), summary)
            Assert.Contains(Formatter.FormatSize(4000), summary)
            Assert.EndsWith(StringTable.bea(2078635829) & StringTable.bea(2078635901) & StringTable.bea(2078635881), summary)
            Assert.True(window.UpdateTimer.Enabled)

            job.ProgressBytes = 4000
            job.Finished = True
            tick.Invoke(window, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(bar.Maximum, bar.Value)
            Assert.False(window.UpdateTimer.Enabled)
            Assert.True(window.SourceJob.Visible)
            Assert.False(window.AuditJob.Visible)
        Finally
            window.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The shared pool image, unpacked and mounted as the only disk, and its root dataset scanned once:
    ''' the program keeps what it learned of each block for the rest of the run, so a second scan of
    ''' the same dataset would be taken for a copy and dropped.
    ''' </summary>
    Public NotInheritable Class ScannedPool
        Implements IDisposable

        ' Where zdb puts the root dataset's object set and data.bin's only block (plus the 4 MiB of
        ' labels and boot area before the first sector the pool counts).
        Friend Const ObjectSetOffset As Long = &H5000L + 4194304L
        Friend Const DataBinOffset As Long = &H9400L + 4194304L

        Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "restore-tests-" & Guid.NewGuid().ToString("N"))
        Friend ReadOnly Image As String = Path.Combine(Folder, "pool.img")
        Friend ReadOnly Dataset As CacheEntry
        Private ReadOnly disk As DiskImage

        Public Sub New()
            Directory.CreateDirectory(Folder)
            Dim packed As String = Path.Combine(Path.GetDirectoryName(GetType(ScannedPool).Assembly.Location), "..", "..", "..", "data", "pool.img.gz")
            Using source As New GZipStream(IO.File.OpenRead(packed), CompressionMode.Decompress), copy As FileStream = IO.File.Create(Image)
                source.CopyTo(copy)
            End Using

            disk = FillPattern.OpenDiskImage(Image, DiskImage.EntryType.Source)
            Catalog.PoolDisks.Add(disk)
            WorkerPool.StartWorkers()
            ' The label keys are hidden, so the single disk is put in as device 0 by hand.
            Dim device As New Catalog.Dnode(Catalog.VdevKind.Simple, 1, 512)
            device.ChildDisks(0) = 0
            Catalog.Devices(0) = device
            Catalog.DiskDataOffsets = New Long() {4194304L}
            Catalog.DiskMirrors = New List(Of Integer)() {New List(Of Integer) From {0}}

            Dim reference As New ChildRef With {.CompressionCode = Catalog.CompressionType.ZIO_COMPRESS_LZJB, .DiskNumber = 0, .DiskOffset = ObjectSetOffset}
            Dim root As Catalog.Container = Catalog.Container.ReadRoot(reference)
            ' As the scan pass joins them: the root's blocks, and nothing left from an earlier run.
            ObjectScanner.TryLoadObject(root)
            ObjectScanner.AllBlocks.Clear()
            ObjectScanner.AllBlocks.AddRange(ObjectScanner.FallbackBlocks)
            ObjectScanner.FallbackBlocks.Clear()
            Catalog.DatasetLabels.Add(Nothing)
            ObjectScanner.ScanDataset(0, root)
            Dataset = CType(Catalog.Archives.Single(), CacheEntry)
            ' The master node's key for the root folder is hidden, so the root folder and all below it
            ' hang under Secondary: that is the part a restore of the dataset takes.
            Dataset.Secondary.SetCheckState(Catalog.CheckStateValue.Checked, True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The disk workers stop as they do when the program ends.
            Utilities.StopRequested = True
            Threading.Thread.Sleep(100)
            Utilities.StopRequested = False
            disk.Unmount()
            Catalog.PoolDisks.Clear()
            Catalog.DiskDataOffsets = New Long() {}
            Catalog.Devices.Clear()
            Catalog.Archives.Clear()
            Catalog.DatasetLabels.Clear()
            ArchiveWriter.CurrentJob = Nothing
            Directory.Delete(Folder, True)
        End Sub
    End Class
End Class
