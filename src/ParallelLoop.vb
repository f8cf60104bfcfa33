' Runs a loop body over a list of items or an index range on a pool of reusable loop instances,
' each owning one below-normal-priority thread per processor, and separately hands single actions
' to a growing set of long-lived worker threads. A caller takes an instance from the shared pool
' under its lock, fills the instance's fields, resets the countdown to the number of threads that
' will signal and sets each wake event. Each woken thread runs its share and signals the
' countdown. Release waits on that countdown, clears the instance's references and puts it back in
' the pool, which is the only way an instance returns there. Small ranges and the round-robin and
' single-thread modes run on the caller's thread and leave the countdown already at zero.
Imports System.Threading

Friend NotInheritable Class ParallelLoop

    ''' <summary>
    ''' Default and Parallel share the value 0, so both select the threaded path in SplitRange.
    ''' </summary>
    Friend Enum ExecutionMode As Integer
        [Default] = 0
        Parallel = 0
        RoundRobin = 1
        SingleThread = 2
    End Enum

    Private Enum LoopPhase As Integer
        Items = 0
        Range = 1
    End Enum

    Private ReadOnly defaultMode As ExecutionMode = ExecutionMode.Parallel
    ''' <summary>
    ''' Set while the instance is out of the pool; the acquire paths assert it is clear and Release
    ''' asserts it is set.
    ''' </summary>
    Friend InUse As Boolean = False
    Private currentLabel As String = StringTable.bea(2078605356)
    ''' <summary>
    ''' These empty arrays are replaced in the constructor with one slot per processor, indexed by
    ''' thread number.
    ''' </summary>
    Private ReadOnly threads As Thread() = New Thread(-1) {}
    Private ReadOnly wakeEvents As AutoResetEvent() = New AutoResetEvent(-1) {}
    ''' <summary>
    ''' Holds each thread's state from itemInit, which is passed to every itemAction call on that
    ''' thread and cleared by Release.
    ''' </summary>
    Private ReadOnly threadResults As Object() = New Object(-1) {}
    Private items As List(Of Object)
    Private currentRange As RangeAction
    Private itemAction As ObjectIndexAction
    Private itemInit As IndexFunc
    ''' <summary>
    ''' Reset to the number of threads that will signal before any of them is woken; Release blocks
    ''' on it until it reaches zero.
    ''' </summary>
    Private ReadOnly countdown As New CountdownEvent(Utilities.ProcessorCount)
    ''' <summary>
    ''' Shared claim counter for the items phase, advanced atomically by every thread.
    ''' </summary>
    Private nextItem As Integer = 0
    Private phase As LoopPhase
    Private rangeStart As Integer = 0
    Private rangeEnd As Integer = 0
    Private chunkSize As Integer = 0
    ''' <summary>
    ''' Either this flag or Utilities.StopRequested ends a worker thread's loop after its next wake.
    ''' </summary>
    Private stopping As Boolean = False
    Private ReadOnly instanceId As Integer = Interlocked.Increment(instanceCount)
    Private Shared instanceCount As Integer = 0
    ''' <summary>
    ''' Idle instances, used as a stack by taking the last entry; every access is under SyncLock
    ''' pool.
    ''' </summary>
    Private Shared ReadOnly pool As New List(Of ParallelLoop)
    ''' <summary>
    ''' Only grows: a worker is reused once its Busy flag is cleared but never removed, and its
    ''' position is the index its thread was started with.
    ''' </summary>
    Private Shared ReadOnly workers As New List(Of WorkerItem)
    Private Shared stopWorkers As Boolean = False

    Public Sub New()
        threads = New Thread(Utilities.ProcessorCount - 1) {}
        wakeEvents = New AutoResetEvent(Utilities.ProcessorCount - 1) {}
        threadResults = New Object(Utilities.ProcessorCount - 1) {}
        For i As Integer = 0 To Utilities.ProcessorCount - 1
            wakeEvents(i) = New AutoResetEvent(False)
            ' Each thread gets its slot number as the start argument and blocks in WorkerLoop
            ' until its wake event is set, so a new instance starts ProcessorCount idle threads.
            threads(i) = New Thread(Sub(arg As Object) WorkerLoop(CInt(arg))) With {.Priority = ThreadPriority.BelowNormal}
            threads(i).Name = String.Format(StringTable.bea(2078605338), instanceId, i)
            threads(i).Start(i)
        Next
    End Sub

    Private Sub ProcessItems(ByVal threadNo As Integer)
        ' Threads numbered at or above Utilities.MaxThreads skip the work but still return to
        ' WorkerLoop, which signals the countdown, so the countdown total stays ProcessorCount.
        If threadNo < Utilities.MaxThreads Then
            If itemInit IsNot Nothing Then
                threadResults(threadNo) = itemInit.Invoke(threadNo)
            End If
            Do
                ' Interlocked.Increment returns the new value, so each index goes to exactly one
                ' thread even when threads race; a thread stops once its index is at or past the
                ' end.
                Dim index As Integer = Interlocked.Increment(nextItem)
                ' Claiming also stops once Utilities.StopRequested, leaving the remaining items
                ' unprocessed.
                If index >= items.Count OrElse Utilities.StopRequested Then
                    Exit Do
                End If
                itemAction.Invoke(threadResults(threadNo), items(index), threadNo)
            Loop
        End If
    End Sub

    Private Sub WorkerLoop(ByVal threadNo As Integer)
        Do
            ' An AutoResetEvent lets one WaitOne through per Set, so each Set in SplitRange starts
            ' one pass of this thread.
            wakeEvents(threadNo).WaitOne()
            If Utilities.StopRequested Or stopping Then
                Exit Do
            End If
            ' The phase field, written before the wake events are set, chooses which shared fields
            ' this pass reads.
            Select Case phase
                Case LoopPhase.Items
                    ProcessItems(threadNo)
                Case LoopPhase.Range
                    ProcessRange(threadNo)
                Case Else
                    Throw New Utilities.UnsupportedPlatformException
            End Select
            ' Signaled after every completed pass, even one that did no work, so Release can
            ' return once all ProcessorCount threads have finished.
            countdown.Signal()
        Loop Until Utilities.StopRequested Or stopping
    End Sub

    ''' <summary>
    ''' Returns while the work may still be running. The caller owns the instance and must pass it
    ''' to Release. Returns Nothing once Utilities.StopRequested.
    ''' </summary>
    Friend Shared Function RunItems(ByVal label As String, ByVal items As List(Of Object), ByVal init As IndexFunc, ByVal action As ObjectIndexAction, ByVal mode As ExecutionMode) As ParallelLoop
        ' The acquire block below is repeated in every Run and Start function: take the most
        ' recently released instance or build a new one, then mark it in use and store the label,
        ' all under the pool lock so no two callers get the same instance.
        If Utilities.StopRequested Then
            Return Nothing
        End If
        Dim result As ParallelLoop
        SyncLock pool
            If pool.Count = 0 Then
                result = New ParallelLoop()
            Else
                Dim last As Integer = pool.Count - 1
                result = pool(last)
                pool.RemoveAt(last)
            End If
            Trace.Assert(Not result.InUse)
            result.InUse = True
            result.currentLabel = label
        End SyncLock
        result.StartItems(items, init, action, mode)
        Return result
    End Function

    ''' <summary>
    ''' Same acquire as RunItems, but the instance goes straight to Release, which waits on the
    ''' countdown before returning it to the pool.
    ''' </summary>
    Friend Shared Sub RunItemsAndRelease(ByVal label As String, ByVal items As List(Of Object), ByVal init As IndexFunc, ByVal action As ObjectIndexAction, ByVal mode As ExecutionMode)
        If Not Utilities.StopRequested Then
            Dim result As ParallelLoop
            SyncLock pool
                If pool.Count = 0 Then
                    result = New ParallelLoop()
                Else
                    Dim last As Integer = pool.Count - 1
                    result = pool(last)
                    pool.RemoveAt(last)
                End If
                Trace.Assert(Not result.InUse)
                result.InUse = True
                result.currentLabel = label
            End SyncLock
            result.StartItems(items, init, action, mode)
            Release(result)
        End If
    End Sub

    Private Sub StartItems(ByVal items As List(Of Object), ByVal init As IndexFunc, ByVal action As ObjectIndexAction, ByVal mode As ExecutionMode)
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiE6J:'p", New Object() {Me, items, init, action, mode})
    End Sub

    ''' <summary>
    ''' Blocking form of the range loop; unlike StartRange it handles the small case itself without
    ''' taking an instance.
    ''' </summary>
    Friend Shared Sub RunRange(ByVal label As String, ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal action As RangeAction, ByVal mode As ExecutionMode)
        If Not Utilities.StopRequested Then
            Dim count As Integer = toIndex - fromIndex
            If count > 0 Then
                ' Ranges shorter than ten per processor run inline on the calling thread with
                ' thread number 0; with 8 processors, 79 indices run inline and 80 go to the pool.
                If count < 10 * Utilities.ProcessorCount Then
                    For i As Integer = fromIndex To toIndex - 1
                        action.Invoke(i, 0)
                    Next
                    Return
                End If
                Dim result As ParallelLoop
                SyncLock pool
                    If pool.Count = 0 Then
                        result = New ParallelLoop()
                    Else
                        Dim last As Integer = pool.Count - 1
                        result = pool(last)
                        pool.RemoveAt(last)
                    End If
                    Trace.Assert(Not result.InUse)
                    result.InUse = True
                    result.currentLabel = label
                End SyncLock
                result.StartRangeCore(fromIndex, toIndex, action, mode)
                Release(result)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Non-blocking form; the caller must pass the result to Release, which waits for the threads.
    ''' StartRangeCore still runs small ranges inline before this returns.
    ''' </summary>
    Friend Shared Function StartRange(ByVal label As String, ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal action As RangeAction, ByVal mode As ExecutionMode) As ParallelLoop
        If Utilities.StopRequested Then
            Return Nothing
        End If
        Dim result As ParallelLoop
        SyncLock pool
            If pool.Count = 0 Then
                result = New ParallelLoop()
            Else
                Dim last As Integer = pool.Count - 1
                result = pool(last)
                pool.RemoveAt(last)
            End If
            Trace.Assert(Not result.InUse)
            result.InUse = True
            result.currentLabel = label
        End SyncLock
        result.StartRangeCore(fromIndex, toIndex, action, mode)
        Return result
    End Function

    Private Sub StartRangeCore(ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal action As RangeAction, ByVal mode As ExecutionMode)
        Dim count As Integer = toIndex - fromIndex
        If count <= 0 Then
            ' Resetting to 1 and signalling once leaves the countdown at zero, so a later Release
            ' returns at once without any thread signalling.
            countdown.Reset(1)
            countdown.Signal()
            Return
        End If
        If count < 10 * Utilities.ProcessorCount Then
            For i As Integer = fromIndex To toIndex - 1
                action.Invoke(i, 0)
            Next
            countdown.Reset(1)
            countdown.Signal()
            Return
        End If
        SplitRange(fromIndex, toIndex, action, mode)
    End Sub

    ''' <summary>
    ''' Unlike StartRange, this skips the small-range shortcut and hands even a short range to
    ''' SplitRange.
    ''' </summary>
    Friend Shared Function BeginRangeSplit(ByVal label As String, ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal action As RangeAction, ByVal mode As ExecutionMode) As ParallelLoop
        If Utilities.StopRequested Then
            Return Nothing
        End If
        Dim result As ParallelLoop
        SyncLock pool
            If pool.Count = 0 Then
                result = New ParallelLoop()
            Else
                Dim last As Integer = pool.Count - 1
                result = pool(last)
                pool.RemoveAt(last)
            End If
            Trace.Assert(Not result.InUse)
            result.InUse = True
            result.currentLabel = label
        End SyncLock
        result.SplitRange(fromIndex, toIndex, action, mode)
        Return result
    End Function

    Private Sub SplitRange(ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal action As RangeAction, ByVal mode As ExecutionMode)
        If fromIndex >= toIndex Then
            countdown.Reset(1)
            countdown.Signal()
            Return
        End If
        ' defaultMode is Parallel, value 0, so the maximum is the caller's mode, and Default lands
        ' in the Parallel case.
        Select Case Math.Max(CInt(defaultMode), CInt(mode))
            Case ExecutionMode.RoundRobin
                For i As Integer = fromIndex To toIndex - 1
                    ' Runs in order on the caller's thread but spreads the thread number over 0 to
                    ' ProcessorCount - 1, so a body keyed by thread number uses all its slots.
                    action.Invoke(i, i Mod Utilities.ProcessorCount)
                Next
                countdown.Reset(1)
                countdown.Signal()
                Return
            Case ExecutionMode.SingleThread
                For i As Integer = fromIndex To toIndex - 1
                    action.Invoke(i, 0)
                Next
                countdown.Reset(1)
                countdown.Signal()
                Return
            Case ExecutionMode.Parallel
                ' All shared fields are written before any wake event is set, since a woken thread
                ' reads phase, currentRange, rangeStart, rangeEnd and chunkSize right away.
                phase = LoopPhase.Range
                currentRange = action
                rangeStart = fromIndex
                rangeEnd = toIndex
                ' ProcessRange gives thread t the chunkSize indices starting at rangeStart + t *
                ' chunkSize and clips at rangeEnd, so chunkSize must be at least count /
                ' ProcessorCount rounded up for every index to be covered.
                chunkSize = CInt(Formatter.RoundUpToMultiple(rangeEnd - rangeStart, Utilities.ProcessorCount) \ Utilities.ProcessorCount)
                ' The countdown is reset before the first Set so no thread's signal can land on
                ' the previous total.
                countdown.Reset(Utilities.ProcessorCount)
                For t As Integer = 0 To Utilities.ProcessorCount - 1
                    wakeEvents(t).Set()
                Next
                Return
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
    End Sub

    Private Sub ProcessRange(ByVal threadNo As Integer)
        Dim first As Integer = rangeStart + threadNo * chunkSize
        ' Math.Min clips the last chunk: with chunkSize 13 over 100 indices on 8 threads, thread 7
        ' covers 91 to 99. A thread whose first index is past rangeEnd gets an empty loop.
        Dim last As Integer = Math.Min(first + chunkSize, rangeEnd)
        For i As Integer = first To last - 1
            currentRange.Invoke(i, threadNo)
        Next
    End Sub

    ''' <summary>
    ''' Waits for every thread, then drops items, delegates and per-thread results so a pooled
    ''' instance holds no references. Does nothing once Utilities.StopRequested, and the instance then
    ''' stays out of the pool.
    ''' </summary>
    Friend Shared Sub Release(ByVal instance As ParallelLoop)
        ' The wait comes first so no worker still reads items, delegates or its result slot when
        ' they are cleared; InUse is cleared before the instance re-enters the pool under its
        ' lock.
        If Not Utilities.StopRequested Then
            Trace.Assert(instance.InUse)
            instance.countdown.Wait()
            instance.items = Nothing
            instance.InUse = False
            instance.itemAction = Nothing
            instance.itemInit = Nothing
            instance.currentRange = Nothing
            Array.Clear(instance.threadResults, 0, instance.threadResults.Length)
            SyncLock pool
                pool.Add(instance)
            End SyncLock
        End If
    End Sub

    Friend Shared Sub Startup()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQALtULE", Nothing)
    End Sub

    Friend Shared Sub Shutdown()
        ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtCQAa4]/Y", Nothing)
    End Sub

    ''' <summary>
    ''' Looks up its WorkerItem by the index passed at Start; the Queue methods start the thread
    ''' while holding the workers lock and add the item before releasing it, so this lookup waits
    ''' until the item is in the list.
    ''' </summary>
    Private Shared Sub WorkerMain(ByVal index As Integer)
        Dim item As WorkerItem
        SyncLock workers
            item = workers(index)
        End SyncLock
        Do
            item.WakeEvent.WaitOne()
            ' The flag is checked only after a wake, so a worker ends only when woken with
            ' stopWorkers set.
            If stopWorkers Then
                Exit Do
            End If
            Trace.Assert(item.Busy)
            ' With a debugger attached the work runs without a handler so an exception stops at
            ' its source; otherwise it is logged with the worker's label and stack trace and
            ' rethrown out of this thread's loop.
            If Debugger.IsAttached Then
                With item
                    ' The slots are checked in this order, and each is cleared after running so a
                    ' stale delegate is not picked again ahead of new work on the next wake.
                    If .VoidWork IsNot Nothing Then
                        .VoidWork.Invoke()
                        .VoidWork = Nothing
                    ElseIf .IndexWork IsNot Nothing Then
                        .IndexWork.Invoke(.IndexArg)
                        .IndexWork = Nothing
                    ElseIf .ObjectWork IsNot Nothing Then
                        .ObjectWork.Invoke(.ObjectArg)
                        .ObjectWork = Nothing
                        .ObjectArg = Nothing
                    Else
                        Throw New Utilities.UnsupportedPlatformException
                    End If
                End With
            Else
                Try
                    With item
                        If .VoidWork IsNot Nothing Then
                            .VoidWork.Invoke()
                            .VoidWork = Nothing
                        ElseIf .IndexWork IsNot Nothing Then
                            .IndexWork.Invoke(.IndexArg)
                            .IndexWork = Nothing
                        ElseIf .ObjectWork IsNot Nothing Then
                            .ObjectWork.Invoke(.ObjectArg)
                            .ObjectWork = Nothing
                            .ObjectArg = Nothing
                        Else
                            Throw New Utilities.UnsupportedPlatformException
                        End If
                    End With
                Catch ex As Exception
                    DiagnosticLogger.LogMessage(StringTable.bea(2078605751), item.Label, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Throw
                End Try
            End If
            SyncLock workers
                ' Cleared under the workers lock, the same lock the Queue methods claim a worker
                ' under, so no two callers can take the same idle worker.
                item.Busy = False
            End SyncLock
        Loop
    End Sub

    ''' <summary>
    ''' Claims the first idle worker or starts a new one, marking it Busy inside the lock; the work
    ''' fields are written after the lock and before WakeEvent.Set, which the worker waits on before
    ''' reading them.
    ''' </summary>
    Friend Shared Sub QueueAction(ByVal label As String, ByVal action As VoidAction)
        Dim worker As WorkerItem = Nothing
        SyncLock workers
            For i As Integer = 0 To workers.Count - 1
                If Not workers(i).Busy Then
                    workers(i).Busy = True
                    worker = workers(i)
                    Exit For
                End If
            Next
            If worker Is Nothing Then
                Dim newItem As New WorkerItem
                newItem.WorkerThread = New Thread(Sub(arg As Object) WorkerMain(CInt(arg)))
                ' The new thread's index is workers.Count before Add, the position the item then
                ' takes; this lock is held until after Add, so WorkerMain cannot read the list too
                ' early.
                newItem.WorkerThread.Start(workers.Count)
                newItem.Busy = True
                workers.Add(newItem)
                worker = newItem
            End If
        End SyncLock
        worker.VoidWork = action
        worker.Label = label
        ' An AutoResetEvent stays set until a wait consumes it, so a Set made before the new
        ' thread reaches WaitOne is not lost.
        worker.WakeEvent.Set()
    End Sub

    ''' <summary>
    ''' Same claim-and-wake sequence as QueueAction, storing the index for IndexWork.
    ''' </summary>
    Friend Shared Sub QueueIndexed(ByVal label As String, ByVal action As IndexAction, ByVal index As Integer)
        Dim worker As WorkerItem = Nothing
        SyncLock workers
            For i As Integer = 0 To workers.Count - 1
                If Not workers(i).Busy Then
                    workers(i).Busy = True
                    worker = workers(i)
                    Exit For
                End If
            Next
            If worker Is Nothing Then
                Dim newItem As New WorkerItem
                newItem.WorkerThread = New Thread(Sub(arg As Object) WorkerMain(CInt(arg)))
                newItem.WorkerThread.Start(workers.Count)
                newItem.Busy = True
                workers.Add(newItem)
                worker = newItem
            End If
        End SyncLock
        worker.IndexWork = action
        worker.Label = label
        worker.IndexArg = index
        worker.WakeEvent.Set()
    End Sub

    ''' <summary>
    ''' Same sequence with ObjectWork; WorkerMain clears the state reference after the call.
    ''' </summary>
    Friend Shared Sub QueueObject(ByVal label As String, ByVal action As ObjectAction, ByVal state As Object)
        Dim worker As WorkerItem = Nothing
        SyncLock workers
            For i As Integer = 0 To workers.Count - 1
                If Not workers(i).Busy Then
                    workers(i).Busy = True
                    worker = workers(i)
                    Exit For
                End If
            Next
            If worker Is Nothing Then
                Dim newItem As New WorkerItem
                newItem.WorkerThread = New Thread(Sub(arg As Object) WorkerMain(CInt(arg)))
                newItem.WorkerThread.Start(workers.Count)
                newItem.Busy = True
                workers.Add(newItem)
                worker = newItem
            End If
        End SyncLock
        worker.ObjectWork = action
        worker.Label = label
        worker.ObjectArg = state
        worker.WakeEvent.Set()
    End Sub

    ''' <summary>
    ''' One long-lived worker: its thread, its wake event, the pending delegate with its argument,
    ''' and the Busy flag guarded by the workers lock.
    ''' </summary>
    Private NotInheritable Class WorkerItem
        Friend WorkerThread As Thread
        Friend Label As String = String.Empty
        Friend WakeEvent As New AutoResetEvent(False)
        Friend VoidWork As VoidAction
        Friend IndexWork As IndexAction
        Friend IndexArg As Integer
        Friend ObjectWork As ObjectAction
        Friend ObjectArg As Object
        Friend Busy As Boolean
    End Class

    ''' <summary>
    ''' RangeAction gets the loop index and the running thread's number from 0 to ProcessorCount -
    ''' 1; IndexFunc builds a thread's state, and ObjectIndexAction receives that state with each
    ''' item.
    ''' </summary>
    Friend Delegate Sub IndexAction(ByVal index As Integer)
    Friend Delegate Sub VoidAction()
    Friend Delegate Sub ObjectAction(ByVal state As Object)
    Friend Delegate Sub RangeAction(ByVal index As Integer, ByVal threadNo As Integer)
    Friend Delegate Function IndexFunc(ByVal threadNo As Integer) As Object
    Friend Delegate Sub ObjectIndexAction(ByVal threadState As Object, ByVal item As Object, ByVal threadNo As Integer)

End Class
