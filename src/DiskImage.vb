Imports System.IO
Imports System.Threading

''' <summary>
''' Base of every source the program reads: disks, image files and partitions. Reads go through
''' ReadSectors; the read statistics below are kept per instance and summed by GetTotalBytesRead and GetTotalReadTime.
''' </summary>
Public MustInherit Class DiskImage

    ''' <summary>
    ''' How a source is opened. None lets FillPattern.OpenDiskImage choose the usual read mode.
    ''' </summary>
    Friend Enum EntryType
        None
        Source
        Destination
        ReadOnlyNormal
    End Enum

    ''' <summary>
    ''' Passed through Open; no reader looks into it.
    ''' </summary>
    Friend NotInheritable Class IoContext
    End Class

    Friend Enum ImageFormat
        None
        Ewf
        Partition
        StartEndPartition
    End Enum

    ''' <summary>
    ''' One queued read: ReadLength bytes at offset ReadOffset into TargetBuffer from TargetOffset on.
    ''' </summary>
    Friend NotInheritable Class ReadRequest
        Friend ReadOffset As Long
        Friend ReadLength As Long
        Friend TargetBuffer As Byte()
        Friend TargetOffset As Long
        Friend UserState As Object
    End Class

    ''' <summary>
    ''' Request pool shared by all disks, and this disk's queue. Both are also the locks for
    ''' themselves.
    ''' </summary>
    Friend Shared ReadOnly RequestPool As New ShardedObjectPool(Of ReadRequest)(64)
    Friend ReadOnly QueuedRequests As New List(Of ReadRequest)

    ''' <summary>
    ''' Path of the source; empty for a partition, which reads through its child.
    ''' </summary>
    Friend thePath As String = String.Empty
    ''' <summary>
    ''' Type name of a partition (from the partition tables).
    ''' </summary>
    Friend PartitionTypeName As String = String.Empty
    ''' <summary>
    ''' Logical and physical sector size in bytes.
    ''' </summary>
    Friend LogicalSectorSize As Long = 512
    Friend PhysicalSectorSize As Long = 512
    ''' <summary>
    ''' RetryingReader notes the last aligned offset (a multiple of ProbeAlignment) that read well in LastGoodOffset;
    ''' below zero means none yet.
    ''' </summary>
    Friend ProbeAlignment As Long = 512
    Friend LastGoodOffset As Long = -1

    Friend ReadOnly StreamLock As New Object()

    ''' <summary>
    ''' Read statistics: bytes, total time, longest read in ms, reads over 750 ms and reads. The
    ''' time counters change only under _perf_Lock.
    ''' </summary>
    Friend _perf_TotalBytesRead As Long
    Friend ReadOnly _perf_Lock As New Object()
    Friend _perf_TotalElapsed As TimeSpan
    Friend _perf_MaximumElapsedMs As ULong
    Friend _perf_NumSlowResponses As Long
    Friend _perf_NumReads As Long

    Public Overridable Property Details As String
        Get
            Return thePath
        End Get
        Set(value As String)
            thePath = value
        End Set
    End Property

    Public Overridable Property DisplayName As String

    Public MustOverride Property KindName As String

    Friend MustOverride ReadOnly Property Summary As String

    Protected MustOverride ReadOnly Property ShortKindName As String

    Friend MustOverride ReadOnly Property UncompressedSize As Long

    ''' <summary>
    ''' Bytes the source takes where it is stored; the same as UncompressedSize unless a reader
    ''' knows better.
    ''' </summary>
    Friend Overridable ReadOnly Property CompressedSize As Long
        Get
            Return UncompressedSize
        End Get
    End Property

    Friend MustOverride ReadOnly Property FormatKind As ImageFormat

    Friend Overridable ReadOnly Property ImageType As Kernel32Methods.MediaKind
        Get
            Return Nothing
        End Get
    End Property

    Friend Overridable ReadOnly Property IsAvailable As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overridable ReadOnly Property IsStreamed As Boolean
        Get
            Return False
        End Get
    End Property

    Friend Overridable Sub Open(fileName As String, mode As EntryType, context As IoContext, size As Long, parent As DiskImage)
    End Sub

    Friend Overridable Sub Mount()
    End Sub

    ''' <summary>
    ''' Lets go of the source, for example before a replacement takes its place.
    ''' </summary>
    Friend Overridable Sub Unmount()
    End Sub

    ''' <summary>
    ''' Reads count bytes at offset into buffer from bufferOffset on. False when the range could
    ''' not be read.
    ''' </summary>
    Friend MustOverride Function ReadSectors(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, options As Integer) As Boolean

    Friend Overridable Function WriteSectors(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, options As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' True when the whole range is known to read as zeros without touching the source.
    ''' </summary>
    Friend Overridable Function IsRangeZero(offset As Long, count As Long) As Boolean
        Return False
    End Function

    Friend Overridable Function CanSeek() As Boolean
        Return True
    End Function

    Friend Overridable Function IsDirectory() As Boolean
        Return False
    End Function

    Friend Overridable Function IsLoaded() As Boolean
        Return True
    End Function

    Friend Overridable Function AreAllChildrenValid() As Boolean
        Return True
    End Function

    Friend Overridable Sub FillDetailsView(list As ListView)
        AddDetailsRow(list, 0, "Type:", KindName, String.Empty)
        AddDetailsRow(list, 0, "Location:", Details, String.Empty)
    End Sub

    ''' <summary>
    ''' Adds one caption/value row; level 1 indents a row that details the one above.
    ''' </summary>
    Friend Shared Sub AddDetailsRow(list As ListView, level As Integer, caption As String, value As String, extra As String)
        Dim item As New ListViewItem(caption)
        item.IndentCount = level
        item.SubItems.Add(value)
        item.SubItems.Add(extra)
        list.Items.Add(item)
    End Sub

    ''' <summary>
    ''' The key FillPattern.OpenDiskImage opens this source again from.
    ''' </summary>
    Friend Function GetSourcePath() As String
        Return thePath
    End Function

    ''' <summary>
    ''' Runs on this disk's worker thread (WorkerPool): does every queued read, through
    ''' RetryingReader, and hands the requests back to the pool. A source that RetryingReader
    ''' replaced also takes this one's place in Catalog.PoolDisks.
    ''' </summary>
    Friend Sub ProcessQueuedReads()
        Dim container As DiskImage = Me
        Dim requests As ReadRequest()
        SyncLock QueuedRequests
            requests = QueuedRequests.ToArray()
            QueuedRequests.Clear()
        End SyncLock
        For Each request As ReadRequest In requests
            RetryingReader.TryReadWithRecovery(container, request.ReadOffset, request.TargetBuffer, request.ReadLength, CInt(request.TargetOffset), 0)
            SyncLock RequestPool
                RequestPool.Release(request, 0)
            End SyncLock
        Next
        If container IsNot Me Then
            Dim index As Integer = Catalog.PoolDisks.IndexOf(Me)
            If index >= 0 Then
                Catalog.PoolDisks(index) = container
            End If
        End If
    End Sub

    Friend Sub ReleaseSource()
        Unmount()
    End Sub

    ''' <summary>
    ''' Logs this disk's read statistics and starts the longest-read and slow-read counts afresh.
    ''' The byte and time totals keep running for GetTotalBytesRead and GetTotalReadTime.
    ''' </summary>
    Friend Sub LogReadStatistics()
        SyncLock _perf_Lock
            DiagnosticLogger.LogMessage("{0}: {1} read(s), {2} byte(s) in {3}, longest {4} ms, {5} over 750 ms", Summary, _perf_NumReads, Interlocked.Read(_perf_TotalBytesRead), _perf_TotalElapsed, _perf_MaximumElapsedMs, _perf_NumSlowResponses)
            _perf_MaximumElapsedMs = 0
            _perf_NumSlowResponses = 0
        End SyncLock
    End Sub

    Friend Shared Function GetTotalBytesRead(images As List(Of DiskImage)) As Long
        Dim total As Long = 0
        For Each image As DiskImage In images
            total += Interlocked.Read(image._perf_TotalBytesRead)
        Next
        Return total
    End Function

    Friend Shared Function GetTotalReadTime(images As List(Of DiskImage)) As TimeSpan
        Dim total As TimeSpan = TimeSpan.Zero
        For Each image As DiskImage In images
            SyncLock image._perf_Lock
                total = total.Add(image._perf_TotalElapsed)
            End SyncLock
        Next
        Return total
    End Function

End Class

''' <summary>
''' A disk or any file read as one: opened by OpenDevice, read directly with whole sectors.
''' </summary>
Friend MustInherit Class DeviceBase
    Inherits DiskImage

    Private deviceStream As FileStream
    Private sectorBuffer As Byte() = New Byte() {}
    ''' <summary>
    ''' Capacity in bytes.
    ''' </summary>
    Friend DeviceCapacity As Long

    ''' <summary>
    ''' Opens the device or file read-only. Windows device names (\\.\...) need CreateFile; any
    ''' other path opens as a file. The capacity is where the stream ends.
    ''' </summary>
    Protected Sub OpenDevice(path As String, mode As EntryType, context As IoContext, size As Long, parent As DiskImage)
        thePath = path
        If path.StartsWith("\\.\") Then
            Const FILE_SHARE_READ As UInteger = 1
            Const FILE_SHARE_WRITE As UInteger = 2
            Const GENERIC_READ As UInteger = &H80000000UI
            Const OPEN_EXISTING As UInteger = 3
            Dim h As IntPtr = Kernel32Methods.CreateFile(path, GENERIC_READ, FILE_SHARE_READ + FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            If h = Kernel32Methods.InvalidHandleValue Then
                Throw New IOException(String.Format("Cannot open ""{0}"".", path))
            End If
            deviceStream = New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(h, True), FileAccess.Read)
        Else
            deviceStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End If
        DeviceCapacity = deviceStream.Seek(0, SeekOrigin.End)
    End Sub

    Friend Overrides Sub Unmount()
        SyncLock StreamLock
            If deviceStream IsNot Nothing Then
                deviceStream.Close()
                deviceStream = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The default rows plus the capacity.
    ''' </summary>
    Protected Sub FillDeviceDetails(list As ListView)
        MyBase.FillDetailsView(list)
        AddDetailsRow(list, 0, "Size:", Formatter.FormatSize(DeviceCapacity), String.Empty)
        AddDetailsRow(list, 1, "Size (bytes):", DeviceCapacity.ToString(), String.Empty)
    End Sub

    ''' <summary>
    ''' Devices read whole sectors only, so a request is widened to sector bounds and the wanted
    ''' part copied out. A range outside the device is filled like the other readers do.
    ''' </summary>
    Friend Overrides Function ReadSectors(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, options As Integer) As Boolean
        If offset < 0 OrElse offset + count > DeviceCapacity OrElse deviceStream Is Nothing Then
            If FillPattern.PatternBytes.Length = 0 Then
                Array.Clear(buffer, bufferOffset, CInt(count))
            Else
                For position As Long = 0 To count - 1
                    buffer(CInt(bufferOffset + position)) = FillPattern.PatternBytes(CInt(position Mod FillPattern.PatternBytes.Length))
                Next
            End If
            Return False
        End If

        Dim started As DateTime = Now
        Try
            Dim first As Long = Formatter.RoundDownToMultiple(offset, LogicalSectorSize)
            Dim last As Long = Formatter.RoundUpToMultiple(offset + count, LogicalSectorSize)
            Dim wanted As Long = offset + count - first
            SyncLock StreamLock
                If sectorBuffer.Length < last - first Then
                    sectorBuffer = New Byte(CInt(last - first - 1)) {}
                End If
                deviceStream.Seek(first, SeekOrigin.Begin)
                Dim done As Long = 0
                ' The last sector of a file whose size is no multiple of the sector size ends
                ' early; only the wanted bytes have to arrive.
                Do While done < last - first
                    Dim n As Integer = deviceStream.Read(sectorBuffer, CInt(done), CInt(last - first - done))
                    If n <= 0 Then Exit Do
                    done += n
                Loop
                If done < wanted Then
                    Return False
                End If
                Array.Copy(sectorBuffer, offset - first, buffer, bufferOffset, count)
            End SyncLock
            Interlocked.Add(_perf_TotalBytesRead, count)
            Return True
        Catch ex As IOException
            DiagnosticLogger.LogMessage("Read error on {0} at {1}: {2}", thePath, offset, ex.Message)
            Return False
        Finally
            Dim elapsed As TimeSpan = Now.Subtract(started)
            SyncLock _perf_Lock
                _perf_TotalElapsed = _perf_TotalElapsed.Add(elapsed)
                Dim ms As Long = CLng(elapsed.TotalMilliseconds)
                If ms > _perf_MaximumElapsedMs Then
                    _perf_MaximumElapsedMs = CULng(ms)
                End If
                If ms > 750 Then
                    _perf_NumSlowResponses += 1
                End If
                _perf_NumReads += 1
            End SyncLock
        End Try
    End Function

End Class

Friend Enum StoreFormat
    SingleFile
    Concatenated
End Enum
