' Runs one worker thread per pool disk, each paired with a start event and a done event at the
' same index. StartWorkers must run first to size the arrays and launch the threads. RunCycle then
' signals every worker and waits for each to process the requests that QueueWork appended to its
' disk's queue. ReportAndReset logs the statistics and zeroes the shared counters, and CompleteAll
' releases each disk's source.
Imports System.Threading

Friend Module WorkerPool
  Private StartSignals As AutoResetEvent() = New AutoResetEvent(-1) {}
  Private DoneSignals As AutoResetEvent() = New AutoResetEvent(-1) {}

  Friend Sub StartWorkers()
    Trace.Assert(Catalog.PoolDisks.Count > 0, StringTable.bea(2078647971))
    ' Index i of both arrays belongs to disk i, counted at this moment.
    StartSignals = New AutoResetEvent(Catalog.PoolDisks.Count - 1) {}
    DoneSignals = New AutoResetEvent(Catalog.PoolDisks.Count - 1) {}
    For i As Integer = 0 To Catalog.PoolDisks.Count - 1
      StartSignals(i) = New AutoResetEvent(False)
      DoneSignals(i) = New AutoResetEvent(False)
      ' Passing i through Thread.Start gives each thread its own index instead of sharing the loop
      ' variable.
      Dim worker As New Thread(Sub(index As Object) WorkerLoop(CInt(index)))
      worker.Start(i)
    Next
  End Sub

  ''' <summary>
  ''' Each Set releases one waiting worker; the waits stop early once Utilities.StopRequested is true.
  ''' </summary>
  Friend Sub RunCycle()
    For i As Integer = 0 To Catalog.PoolDisks.Count - 1
      StartSignals(i).Set()
    Next
    For i As Integer = 0 To Catalog.PoolDisks.Count - 1
      If Utilities.StopRequested Then Exit For
      DoneSignals(i).WaitOne()
    Next
  End Sub

  Friend Sub QueueWork(ByVal diskIndex As Integer, ByVal offset As Long, ByVal length As Long, ByVal buffer As Byte(), ByVal bufferOffset As Long)
    Dim disk As DiskImage = Catalog.PoolDisks(diskIndex)
    Dim request As DiskImage.ReadRequest = Nothing
    SyncLock DiskImage.RequestPool
      ' Only the rent is locked; the request is filled without a lock, and the disk queue is
      ' locked separately for the add.
      request = DiskImage.RequestPool.Rent(0)
    End SyncLock
    request.ReadOffset = offset
    request.ReadLength = length
    request.TargetBuffer = buffer
    request.TargetOffset = bufferOffset
    request.UserState = Nothing
    SyncLock disk.QueuedRequests
      disk.QueuedRequests.Add(request)
    End SyncLock
  End Sub

  Friend Sub ReportAndReset()
    For i As Integer = 0 To Catalog.PoolDisks.Count - 1
      Catalog.PoolDisks(i).LogReadStatistics()
    Next
    ' Adding 1 to the divisor avoids division by zero when RequestCount is 0; with RequestedBytes = 10 and RequestCount = 4,
    ' the logged value is 2.
    DiagnosticLogger.LogMessage(StringTable.bea(2078647965), Catalog.Dnode.RequestedBytes / (Catalog.Dnode.RequestCount + 1L), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    Catalog.Dnode.RequestedBytes = 0L
    Catalog.Dnode.RequestCount = 0L
  End Sub

  Friend Sub CompleteAll()
    For i As Integer = 0 To Catalog.PoolDisks.Count - 1
      Catalog.PoolDisks(i).ReleaseSource()
    Next
  End Sub

  Private Sub WorkerLoop(ByVal index As Integer)
    Do
      ' The 20 ms timeout lets the worker see Utilities.StopRequested even when no start signal
      ' arrives.
      If StartSignals(index).WaitOne(20) Then
        Catalog.PoolDisks(index).ProcessQueuedReads()
        DoneSignals(index).Set()
      End If
    Loop Until Utilities.StopRequested
    ' This final Set releases a RunCycle still waiting on this worker after a stop.
    DoneSignals(index).Set()
  End Sub

End Module
