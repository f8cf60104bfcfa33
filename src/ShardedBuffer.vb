''' <summary>
''' Keeps a fixed number of shards, each being a lock object, a list bucket, a count and a capacity
''' at the same index of four parallel arrays. The constructor sizes all four together and gives
''' each bucket room for 1024 items. TotalCount takes each shard's lock in turn, so its sum is not
''' one atomic snapshot across shards.
''' </summary>
Friend NotInheritable Class ShardedBuffer(Of T)
    Friend ReadOnly ShardCount As Integer
    Friend ReadOnly Locks() As Formatter.LockHandle = New Formatter.LockHandle(-1) {}
    Friend ReadOnly Buckets() As Generic.List(Of T) = New Generic.List(Of T)(-1) {}
    Friend ReadOnly Counts() As Integer = New Integer(-1) {}
    Friend ReadOnly Capacities() As Integer = New Integer(-1) {}
    Public Sub New(ByVal numOfLists As Integer)
        If numOfLists = -1 Then
            ' With -1, e.g. 8 processors and MaxThreads 6 give Min(4, 3) = 3 shards; the Max keeps
            ' at least one.
            Dim halfOfMaxNumOfThreads As Integer = Math.Min(Utilities.ProcessorCount \ 2, Utilities.MaxThreads \ 2)
            ShardCount = Math.Max(halfOfMaxNumOfThreads, 1)
        Else
            ShardCount = numOfLists
        End If
        ReDim Locks(ShardCount - 1)
        ReDim Buckets(ShardCount - 1)
        ReDim Counts(ShardCount - 1)
        ReDim Capacities(ShardCount - 1)
        For i As Integer = 0 To ShardCount - 1
            Locks(i) = New Formatter.LockHandle()
            Buckets(i) = New Generic.List(Of T)(1024)
            Counts(i) = 0
            Capacities(i) = 1024
        Next
    End Sub
    Friend Function TotalCount() As Integer
        Dim sum As Integer = 0
        For i As Integer = 0 To ShardCount - 1
            SyncLock Locks(i)
                sum += Counts(i)
            End SyncLock
        Next
        Return sum
    End Function
End Class
