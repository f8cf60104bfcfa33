''' <summary>
''' Pools the program reuses objects and arrays from, and the growing record list.
''' </summary>
Friend MustInherit Class ArrayPoolBase(Of T)

    Friend MustOverride Sub ReleaseArray(arr() As T, amount As Integer, Optional zero As Boolean = True)
    Friend MustOverride Sub ReleaseArrayRange(arr()() As T, firstIndex As Integer, lastIndex As Integer, dim2 As Integer)
    Friend MustOverride Sub ReleaseArrays(arr()() As T, dim2 As Integer)
    Friend MustOverride Function RentArrays(dim1 As Integer, len As Integer, pos As Integer) As T()()
    Friend MustOverride Function RentArray(dim1 As Integer, len As Integer) As T()
    Friend MustOverride Sub Clear()
End Class

''' <summary>
''' One shared stack of reusable objects. Rent locks SyncRoot itself; callers that release a run of
''' objects hold SyncRoot and stop once CachedCount reaches MaxCount.
''' </summary>
Friend NotInheritable Class ObjectPool(Of T As New)

    Friend ReadOnly SyncRoot As New Formatter.LockHandle
    Private ReadOnly cached As New List(Of T)
    Private ReadOnly maxCached As Integer

    Friend Sub New(Optional ByVal maxCount As Integer = 100000)
        maxCached = maxCount
    End Sub

    ''' <summary>
    ''' The most recently released object, or a new one when none is cached. The object keeps
    ''' whatever it held when released.
    ''' </summary>
    Friend Function Rent() As T
        SyncLock SyncRoot
            If cached.Count > 0 Then
                Dim item As T = cached(cached.Count - 1)
                cached.RemoveAt(cached.Count - 1)
                Return item
            End If
        End SyncLock
        Return New T
    End Function

    Friend Sub Release(ByVal item As T)
        SyncLock SyncRoot
            cached.Add(item)
        End SyncLock
    End Sub

    Friend Function CachedCount() As Integer
        Return cached.Count
    End Function

    Friend Function MaxCount() As Integer
        Return maxCached
    End Function
End Class

''' <summary>
''' Objects kept per slot (the ParallelLoop thread number), so threads renting at the same time
''' mostly take different locks. Slot numbers beyond the shard count share shards (slot Mod count).
''' </summary>
Friend NotInheritable Class ShardedObjectPool(Of T As New)
    Inherits ObjectPoolBase(Of T)

    Private ReadOnly slots As ShardedBuffer(Of T)

    Friend Sub New(ByVal slotCount As Integer)
        slots = New ShardedBuffer(Of T)(slotCount)
    End Sub

    Friend Overrides Function Rent(slot As Integer) As T
        Dim shard As Integer = slot Mod slots.ShardCount
        SyncLock slots.Locks(shard)
            Dim bucket As List(Of T) = slots.Buckets(shard)
            If bucket.Count > 0 Then
                Dim item As T = bucket(bucket.Count - 1)
                bucket.RemoveAt(bucket.Count - 1)
                slots.Counts(shard) = bucket.Count
                Return item
            End If
        End SyncLock
        Return New T
    End Function

    Friend Overrides Sub Release(items As List(Of T), slot As Integer)
        For Each item As T In items
            Release(item, slot)
        Next
    End Sub

    Friend Overrides Sub Release(item As T, slot As Integer)
        Dim shard As Integer = slot Mod slots.ShardCount
        SyncLock slots.Locks(shard)
            slots.Buckets(shard).Add(item)
            slots.Counts(shard) = slots.Buckets(shard).Count
        End SyncLock
    End Sub

    Friend Overrides Sub Clear()
        For shard As Integer = 0 To slots.ShardCount - 1
            SyncLock slots.Locks(shard)
                slots.Buckets(shard).Clear()
                slots.Counts(shard) = 0
            End SyncLock
        Next
    End Sub

    Friend Overrides Function Count() As Integer
        Return slots.TotalCount()
    End Function
End Class

''' <summary>
''' A collection that can be emptied or trimmed when memory runs short, and can estimate its size.
''' </summary>
Friend Interface IMemoryReportable
    Sub EmptyAll()
    Sub Shrink()
    Function EstimateBytes() As Long
End Interface

''' <summary>
''' A list that only grows: items are appended and read back by index, which is their id.
''' </summary>
Friend NotInheritable Class AppendOnlyList(Of T)

    Private ReadOnly items As List(Of T)

    Friend Sub New(ByVal seed As IEnumerable(Of T))
        items = New List(Of T)(seed)
    End Sub

    Default Friend ReadOnly Property Item(ByVal index As Integer) As T
        Get
            Return items(index)
        End Get
    End Property

    Friend Function GetCount() As Long
        Return items.Count
    End Function

    Friend Sub Append(ByVal value As T)
        items.Add(value)
    End Sub
End Class
