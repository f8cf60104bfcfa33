Imports System.Reflection
Imports System.Threading

''' <summary>
''' The infrastructure the jobs stand on: the log, the platform calls, the pools, the parallel
''' range loop, the partitioned dictionary, the checksum and the rounding helpers.
''' </summary>
Public Class InfraTests

    ''' <summary>
    ''' A run's log line reaches the log file, and the platform memory compare (PlatformFiles'
    ''' Windows branch with its kernel32 stand-in, then memcmp) answers for zero and non-zero data.
    ''' The log file is named by a command-line option that the test runner's command line can't
    ''' carry, so the test gives the logger the writer its module constructor would open.
    ''' </summary>
    <Fact>
    Public Sub RunLogsToLogFileAndComparesThroughPlatformFiles()
        Dim logFile As String = Path.GetTempFileName()
        DiagnosticLogger.LogMessage("before the log file")
        Dim writerField As FieldInfo = GetType(DiagnosticLogger).GetField("LogWriter", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        Dim writer As New StreamWriter(New FileStream(logFile, FileMode.Create, FileAccess.Write, FileShare.Read)) With {.AutoFlush = True}
        writerField.SetValue(Nothing, writer)
        DiagnosticLogger.IsFileLogging = True
        Try
            Dim zero(4095) As Byte
            Dim marked(4095) As Byte
            marked(4095) = 1
            Assert.True(Utilities.IsAllZero(zero))
            Assert.False(Utilities.IsAllZero(marked))
            Assert.False(Utilities.IsAllZero(Enumerable.Repeat(CByte(7), 16).ToArray()))
            Dim order As Integer = NativeMethods.Compare(zero, marked, New IntPtr(4096))
            DiagnosticLogger.LogMessage("compared {0} bytes: {1}", 4096, Math.Sign(order))
        Finally
            DiagnosticLogger.IsFileLogging = False
            writerField.SetValue(Nothing, Nothing)
            writer.Close()
        End Try
        Dim lines() As String = IO.File.ReadAllLines(logFile)
        IO.File.Delete(logFile)
        Assert.Single(lines)
        Assert.EndsWith("compared 4096 bytes: -1", lines(0))
    End Sub

    ''' <summary>
    ''' A key in a later partition (Add starts one when the first is full) is found, updated where it
    ''' lives, refused by Add, and removed; Count adds the partitions up.
    ''' </summary>
    <Fact>
    Public Sub PartitionedDictionaryKeepsKeysInTheirPartition()
        Dim dictionary As New PartitionedDictionary(Of Long, String)
        dictionary.Add(1, "a")
        dictionary.GetPartitions().Add(New Dictionary(Of Long, String) From {{2, "b"}})

        dictionary(2) = "B"
        Assert.Equal(1, dictionary.GetPartitions()(0).Count)
        Assert.Equal("B", dictionary(2))
        Assert.True(dictionary.Contains(New KeyValuePair(Of Long, String)(2, "B")))
        Assert.False(dictionary.Contains(New KeyValuePair(Of Long, String)(2, "b")))
        Assert.Throws(Of ArgumentException)(Sub() dictionary.Add(2, "again"))
        Assert.Equal(2, dictionary.Count)

        Assert.True(dictionary.Remove(2))
        Assert.False(dictionary.ContainsKey(2))
        Assert.Equal(1, dictionary.Count)
    End Sub

    ''' <summary>
    ''' Enumeration and CopyTo run through every partition in order, past an empty one.
    ''' </summary>
    <Fact>
    Public Sub PartitionedDictionaryEnumeratesAndCopiesAcrossPartitions()
        Dim dictionary As New PartitionedDictionary(Of Long, String)
        dictionary.Add(1, "a")
        dictionary.GetPartitions().Add(New Dictionary(Of Long, String))
        dictionary.GetPartitions().Add(New Dictionary(Of Long, String) From {{2, "b"}, {3, "c"}})

        Assert.Equal(New Long() {1, 2, 3}, dictionary.Select(Function(pair) pair.Key).ToArray())
        Dim copy(4) As KeyValuePair(Of Long, String)
        dictionary.CopyTo(copy, 1)
        Assert.Equal(New Long() {0, 1, 2, 3, 0}, copy.Select(Function(pair) pair.Key).ToArray())
        Assert.Equal("c", copy(3).Value)
    End Sub

    ''' <summary>
    ''' A returned buffer is the next one rented from its bucket; a buffer of no bucket's size is not
    ''' kept, and returning one buffer twice is refused.
    ''' </summary>
    <Fact>
    Public Sub BufferPoolReusesOnlyBucketSizedBuffers()
        ' The largest bucket has no larger neighbour, so the size is exact.
        Dim buffer() As Byte = BufferPool.RentBuffer(600000)
        Assert.Equal(1048576, buffer.Length)
        BufferPool.ReturnBuffer(buffer)
        Assert.Same(buffer, BufferPool.RentBuffer(1000000))

        Dim odd(3999) As Byte
        BufferPool.ReturnBuffer(odd)
        Assert.NotSame(odd, BufferPool.RentBuffer(4000))

        BufferPool.ReturnBuffer(buffer)
        Assert.Throws(Of ArgumentException)(Sub() BufferPool.ReturnBuffer(buffer))

        ' The report puts each figure in its place: the request count first, the share of requests
        ' served from the pool as the hit rate, and the pool's cap as the largest heap.
        Dim field As Func(Of String, Long) = Function(name) CLng(GetType(BufferPool).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        Dim report As String = BufferPool.BuildStatsReport()
        Assert.Matches("^For \d+[KMB]? allocation requests, ", report)
        Assert.Contains(String.Format("hit rate = {0:P1},", 1 - field("alloc_misses") / field("alloc_gets")), report)
        Assert.EndsWith("Max heap = " & Formatter.FormatSize(field("max_buffer_bytes")), report)
    End Sub

    ''' <summary>
    ''' A range long enough to be split runs every index exactly once, each thread on one block, also
    ''' on the pooled loop's second run; a short range runs on the caller as thread 0.
    ''' </summary>
    <Fact>
    Public Sub RunRangeRunsEachIndexOnce()
        Dim first As Integer = 7
        Dim count As Integer = 10 * Utilities.ProcessorCount + 3
        Dim hits(first + count - 1) As Integer
        Dim slot(first + count - 1) As Integer
        Dim run As Task = Task.Run(
            Sub()
                For pass As Integer = 1 To 2
                    ParallelLoop.RunRange("infra test", first, first + count,
                        Sub(index As Integer, threadNo As Integer)
                            Interlocked.Increment(hits(index))
                            slot(index) = threadNo
                        End Sub, ParallelLoop.ExecutionMode.Default)
                Next
            End Sub)
        Assert.True(run.Wait(TimeSpan.FromSeconds(30)))
        Assert.All(hits.Take(first), Sub(h) Assert.Equal(0, h))
        Assert.All(hits.Skip(first), Sub(h) Assert.Equal(2, h))
        For i As Integer = first + 1 To first + count - 1
            Assert.True(slot(i) >= slot(i - 1))
        Next

        Dim caller As Integer = Thread.CurrentThread.ManagedThreadId
        Dim inline As New List(Of Integer)
        ParallelLoop.RunRange("infra test", 3, 6,
            Sub(index As Integer, threadNo As Integer)
                Assert.Equal(caller, Thread.CurrentThread.ManagedThreadId)
                inline.Add(index * 10 + threadNo)
            End Sub, ParallelLoop.ExecutionMode.Default)
        Assert.Equal(New Integer() {30, 40, 50}, inline.ToArray())
    End Sub

    ''' <summary>
    ''' CRC-32C of "123456789" is the standard check value, also from an offset in a larger buffer,
    ''' and a second hash on the same object starts afresh.
    ''' </summary>
    <Fact>
    Public Sub Crc32GivesCheckValueAtAnyOffset()
        Assert.Equal(&HE3069283UI, Utilities.ComputeCrc32C(System.Text.Encoding.ASCII.GetBytes("123456789")))
        Dim padded() As Byte = System.Text.Encoding.ASCII.GetBytes("xx123456789yy")
        Using crc As New Utilities.Crc32(&H82F63B78)
            Assert.Equal(&HE3069283UI, BitConverter.ToUInt32(crc.ComputeHash(padded, 2, 9), 0))
            Assert.Equal(&HE3069283UI, BitConverter.ToUInt32(crc.ComputeHash(padded, 2, 9), 0))
        End Using
    End Sub

    ''' <summary>
    ''' ObjectPool hands back the last released object first and makes new ones when empty;
    ''' ShardedObjectPool keeps released objects per slot (slot Mod shard count).
    ''' </summary>
    <Fact>
    Public Sub ObjectPoolsHandBackReleasedObjects()
        Dim pool As New ObjectPool(Of System.Text.StringBuilder)(4)
        Dim one As System.Text.StringBuilder = pool.Rent()
        Dim two As System.Text.StringBuilder = pool.Rent()
        Assert.NotSame(one, two)
        pool.Release(one)
        pool.Release(two)
        Assert.Equal(2, pool.CachedCount())
        Assert.Same(two, pool.Rent())
        Assert.Same(one, pool.Rent())
        Assert.NotSame(one, pool.Rent())

        Dim slots As New ShardedObjectPool(Of System.Text.StringBuilder)(4)
        Dim kept As System.Text.StringBuilder = slots.Rent(1)
        slots.Release(kept, 1)
        Assert.NotSame(kept, slots.Rent(2))
        Assert.Equal(1, slots.Count())
        Assert.Same(kept, slots.Rent(5))
        Assert.Equal(0, slots.Count())
    End Sub

    ''' <summary>
    ''' A range is zero only when its first byte is too: one non-zero byte, or a run of one non-zero
    ''' value, is not, whether the buffer is passed as it is or already pinned.
    ''' </summary>
    <Fact>
    Public Sub ZeroChecksLookAtTheFirstByte()
        Dim data() As Byte = {0, 7, 7, 7, 0, 0}
        Assert.False(Utilities.IsZeroRegion(data, 1, 1))
        Assert.False(Utilities.IsZeroRegion(data, 1, 3))
        Assert.True(Utilities.IsZeroRegion(data, 4, 2))
        Dim pinned As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(data, Runtime.InteropServices.GCHandleType.Pinned)
        Try
            Assert.False(Utilities.IsZeroPinned(pinned, 1, 1))
            Assert.False(Utilities.IsZeroPinned(pinned, 1, 3))
            Assert.True(Utilities.IsZeroPinned(pinned, 4, 2))
        Finally
            pinned.Free()
        End Try
    End Sub

    ''' <summary>
    ''' Numbers from text: hexadecimal only with 0x or a trailing h, so zero and a leading zero read
    ''' as decimal; the digits of a text are picked out past any other character.
    ''' </summary>
    <Fact>
    Public Sub NumbersAreReadFromText()
        Assert.Equal({0L, 10, 31, 255}, {Utilities.ParseInt64("0"), Utilities.ParseInt64("010"), Utilities.ParseInt64("0x1f"), Utilities.ParseInt64("0FFh")})
        Assert.Equal(New ULong() {0, 10, 31, 255}, {Utilities.ParseUInt64("0"), Utilities.ParseUInt64("010"), Utilities.ParseUInt64("0x1f"), Utilities.ParseUInt64("0FFh")})
        Assert.Equal(12L, Utilities.ParseDigitsOrDefault("1" & ChrW(&H20AC) & "2", -1))
        Assert.Equal(-1L, Utilities.ParseDigitsOrDefault("none", -1))
    End Sub

    ''' <summary>
    ''' The Windows fill of a Boolean array (memset, which Mono maps to libc here) sets and clears the
    ''' caller's own array: one byte sets the first element only.
    ''' </summary>
    <Fact>
    Public Sub BooleanFillReachesTheCallersArray()
        Dim flags(3) As Boolean
        NativeMethods.MemSetBools(flags, 1, 1)
        Assert.Equal({True, False, False, False}, flags)
        NativeMethods.MemSetBools(flags, 0, 1)
        Assert.Equal({False, False, False, False}, flags)
    End Sub

    ''' <summary>
    ''' RoundUpToMultiple rounds up and RoundDownToMultiple rounds down to a multiple; a multiple stays as it is.
    ''' </summary>
    <Fact>
    Public Sub FormatterRoundsToMultiples()
        Assert.Equal(104L, Formatter.RoundUpToMultiple(100, 8))
        Assert.Equal(96L, Formatter.RoundUpToMultiple(96, 8))
        Assert.Equal(0L, Formatter.RoundDownToMultiple(5, 16))
        Assert.Equal(4096L, Formatter.RoundDownToMultiple(8191, 4096))
        Assert.Equal(8192L, Formatter.RoundDownToMultiple(8192, 4096))
    End Sub
End Class
