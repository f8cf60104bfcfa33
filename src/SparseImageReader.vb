' Presents a disk image whose contents come from two files: a page map file of 64-bit offsets and
' a separate data file that holds the stored pages. Open loads the whole map into memory and opens
' the data file, and ReadSectors and IsRangeZero then turn image offsets into 4096-byte page
' lookups against that map. A map entry of zero marks a page that reads as all zeros and is never
' read from the data file. ReadSectors queues a read request for each non-zero page piece under a
' lock, runs the requests in order, and then updates per-instance timing counters and shared
' counters.
Imports System.IO
Imports System.Threading

Friend NotInheritable Class SparseImageReader
    Inherits DiskImage

    ''' <summary>
    ''' Number of 4096-byte pages in the image, taken from the page map file's length minus its
    ''' first 8-byte entry.
    ''' </summary>
    Private _numPages As Long
    ''' <summary>
    ''' One data-file byte offset per image page, indexed by page number; zero means the page has no
    ''' stored data.
    ''' </summary>
    Private pageMap As Long()
    Private vdevStream As Stream
    Private readLock As New Formatter.LockHandle()
    ''' <summary>
    ''' Recycled PendingRead objects, so a steady stream of reads does not allocate new requests;
    ''' both lists are only touched under readLock.
    ''' </summary>
    Private freeReads As New List(Of PendingRead)
    Private pendingReads As New List(Of PendingRead)

    ''' <summary>
    ''' Counters shared by every instance and updated with Interlocked, so concurrent readers on
    ''' different images do not lose counts.
    ''' </summary>
    Private Shared _numPageLookups As Long
    Private Shared _numZeroPages As Long
    Private Shared _numFileReads As Long
    Private Shared _numFileBytesRead As Long

    Public Overrides Property DisplayName() As String
        Get
            Return String.Format("Text file ""{0}""", Me.thePath)
        End Get
        Set(value As String)
            MyBase.DisplayName = value
        End Set
    End Property

    Public Overrides Property KindName() As String
        Get
            Return "text"
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Protected Overrides ReadOnly Property ShortKindName() As String
        Get
            Return "text"
        End Get
    End Property

    Friend Overrides ReadOnly Property Summary() As String
        Get
            Return Me.thePath
        End Get
    End Property

    Friend Overrides ReadOnly Property IsAvailable() As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overrides ReadOnly Property UncompressedSize() As Long
        Get
            ' For example, a 24-byte map file gives two pages and 8192 bytes.
            Return _numPages * 4096L
        End Get
    End Property

    Friend Overrides ReadOnly Property CompressedSize() As Long
        Get
            ' Equals the map file's length, 8 bytes per page plus the 8-byte leading entry.
            Return _numPages * 8L + 8L
        End Get
    End Property

    Friend Overrides ReadOnly Property FormatKind() As DiskImage.ImageFormat
        Get
            Return DiskImage.ImageFormat.StartEndPartition
        End Get
    End Property

    Friend Overrides ReadOnly Property IsStreamed As Boolean
        Get
            Return False
        End Get
    End Property

    Friend Overrides ReadOnly Property ImageType As Kernel32Methods.MediaKind
        Get
            Return Kernel32Methods.MediaKind.NTFS
        End Get
    End Property

    ''' <summary>
    ''' Only read-only opening is accepted; size and parent are not used, because the image size
    ''' comes from the map file alone.
    ''' </summary>
    Friend Overrides Sub Open(ByVal filePath As String, _
                         ByVal openMode As DiskImage.EntryType, _
                         ByVal context As DiskImage.IoContext, _
                         ByVal size As Long, _
                         ByVal parent As DiskImage)
        System.Diagnostics.Trace.Assert(openMode = DiskImage.EntryType.ReadOnlyNormal)

        Me.thePath = filePath

        Dim mapBytes() As Byte = System.IO.File.ReadAllBytes(thePath)
        ' Integer division drops a trailing partial entry, and the minus one removes the leading
        ' 8-byte entry that is skipped in the copy below.
        Me._numPages = CLng(mapBytes.Length \ 8) - 1
        Me.pageMap = New Int64(CInt(_numPages - 1)) {}
        ' Copies raw bytes straight into the Long array, so the map entries are read in the
        ' machine's byte order.
        Buffer.BlockCopy(mapBytes, 8, pageMap, 0, mapBytes.Length - 8)

        ' The data stream stays open until Unmount, and all reads go through it under readLock.
        Me.vdevStream = New FileStream(StringTable.bea(2078622535), FileMode.Open, FileAccess.Read, FileShare.Read, 4096)
    End Sub
    Friend Overrides Sub Mount()
    End Sub
    Friend Overrides Sub Unmount()
        If vdevStream IsNot Nothing Then vdevStream.Close()
    End Sub

    ''' <summary>
    ''' Walks the range one page piece at a time and returns False at the first page whose map entry
    ''' is non-zero, even if that stored page happens to hold zeros.
    ''' </summary>
    Friend Overrides Function IsRangeZero(ByVal offset As Long, _
                                          ByVal count As Long) As Boolean
        Dim pageStart As Long
        Dim pageNumber, pageOffset As Long
        Dim readNow As Long
        Do While count > 0
            pageStart = Formatter.RoundDownToMultiple(offset, 4096L)
            pageNumber = pageStart \ 4096L
            pageOffset = offset - pageStart

            readNow = Math.Min(4096L - pageOffset, count)
            If CULng(pageMap(CInt(pageNumber))) <> 0 Then
                Return False
            End If

            offset += readNow
            count -= readNow
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Returns False either when the range lies outside the image (after filling the buffer) or
    ''' when the data file gives back fewer bytes than a request asked for; only full success
    ''' updates the timing counters.
    ''' </summary>
    Friend Overrides Function ReadSectors(ByVal offset As Long, _
                                      ByVal buffer() As Byte, _
                                      ByVal count As Long, _
                                      ByVal bufferOffset As Integer, _
                                      ByVal flags As Integer) As Boolean
        Dim tStart As Date = Now

        Dim imageCapacity As Long = Me.UncompressedSize
        System.Diagnostics.Trace.Assert(buffer IsNot Nothing, StringTable.bea(2078615021))
        System.Diagnostics.Trace.Assert(count > 0, StringTable.bea(2078644359))
        System.Diagnostics.Trace.Assert(bufferOffset >= 0, StringTable.bea(2078644464))
        System.Diagnostics.Trace.Assert(bufferOffset + count <= buffer.Length, StringTable.bea(2078644457))

        Dim outOfRange As Boolean = False
        If offset < 0 Then
            outOfRange = True
        End If
        If offset + count > imageCapacity Then
            outOfRange = True
        End If
        ' Out-of-range reads still fill the caller's buffer, with the repeating fill pattern or
        ' with zeros when the pattern is empty.
        If outOfRange Then
            If FillPattern.PatternBytes.Length = 0 Then
                NativeMethods.ZeroFill(buffer, bufferOffset, CInt(count))
            Else
                Dim patternIndex As Integer = 0
                For i As Long = bufferOffset To bufferOffset + count - 1
                    buffer(CInt(i)) = FillPattern.PatternBytes(patternIndex)
                    ' The pattern index wraps, so with a 3-byte pattern, buffer bytes 0,1,2,3 get
                    ' pattern bytes 0,1,2,0.
                    patternIndex = (patternIndex + 1) Mod FillPattern.PatternBytes.Length
                Next
            End If
            Return False
        End If

        Dim totalCount As Long = count
        Dim pageStart, pageNumber, pageOffset, readNow As Long
        Dim pageBase As ULong
        ' The lock covers both the request lists and the shared Seek and Read pair, which would
        ' interleave between threads without it.
        SyncLock readLock
            System.Diagnostics.Trace.Assert(pendingReads.Count = 0)
            Do While count > 0
                Interlocked.Increment(_numPageLookups)
                pageStart = Formatter.RoundDownToMultiple(offset, 4096L)
                pageNumber = pageStart \ 4096L
                ' For example, offset 6000 and count 5000 give page 1 at offset 1904 with 2192
                ' bytes, then page 2 at offset 0 with the remaining 2808 bytes.
                pageOffset = offset - pageStart
                readNow = Math.Min(4096L - pageOffset, count)
                pageBase = CULng(pageMap(CInt(pageNumber)))
                ' A zero map entry costs no file access; only this slice of the buffer is cleared.
                If pageBase = 0 Then
                    Array.Clear(buffer, bufferOffset, CInt(readNow))
                    Interlocked.Increment(_numZeroPages)
                Else
                    ' The position inside the page is added to the page's stored base, so a piece
                    ' can start in the middle of a stored page.
                    Dim fileOffset As Long = CLng(pageBase + pageOffset)
                    Dim request As PendingRead
                    Dim freeCount As Integer = freeReads.Count
                    If freeCount = 0 Then
                        request = New PendingRead()
                    Else
                        ' Takes the last free entry so RemoveAt does not shift the rest of the
                        ' list.
                        request = freeReads(freeCount - 1)
                        freeReads.RemoveAt(freeCount - 1)
                    End If
                    request.FileOffset = fileOffset
                    request.BufferOffset = bufferOffset
                    request.Length = readNow
                    ' Each queued request has Completed cleared, so the loop below reads every one
                    ' of them.
                    request.Completed = False
                    pendingReads.Add(request)
                End If
                offset += readNow
                bufferOffset = CInt(bufferOffset + readNow)
                count -= readNow
            Loop
            ' The requests go back to the free list even when a read throws, so the next call
            ' starts with none pending.
            Try
                For i As Integer = 0 To pendingReads.Count - 1
                    Dim request As PendingRead = pendingReads(i)
                    If Not request.Completed Then
                        vdevStream.Seek(request.FileOffset, SeekOrigin.Begin)
                        ' A short read (the data file ends early) fails the call.
                        If vdevStream.Read(buffer, CInt(request.BufferOffset), CInt(request.Length)) <> request.Length Then Return False
                        Interlocked.Increment(_numFileReads)
                        Interlocked.Add(_numFileBytesRead, request.Length)
                    End If
                Next
            Finally
                freeReads.AddRange(pendingReads)
                pendingReads.Clear()
            End Try
        End SyncLock
        ' Counts the requested bytes, zero pages included, not only bytes read from the data file.
        Interlocked.Add(Me._perf_TotalBytesRead, totalCount)

        ' The time spent in this function may be significant or nearly zero. So set up a critical section and add an elapsed time.
        ' Critical sections are very fast if there is no thread-collision.

        Dim elapsed As TimeSpan = Now.Subtract(tStart)
        SyncLock Me._perf_Lock
            Me._perf_TotalElapsed = Me._perf_TotalElapsed.Add(elapsed)
            Dim elapsedMs As Long = CLng(elapsed.TotalMilliseconds)
            If elapsedMs > _perf_MaximumElapsedMs Then
                _perf_MaximumElapsedMs = CULng(elapsedMs)
            End If
            ' Any call taking more than 750 ms counts as one slow response.
            If elapsedMs > 750 Then
                Me._perf_NumSlowResponses += 1
            End If
            Me._perf_NumReads += 1
        End SyncLock
        Return True
    End Function

    Friend Overrides Function CanSeek() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Describes one pending copy from the data file into the caller's buffer; CompareTo orders
    ''' requests by their data file offset.
    ''' </summary>
    Private NotInheritable Class PendingRead
        Implements IComparable(Of PendingRead)

        Friend FileOffset As Long
        Friend BufferOffset As Long
        Friend Length As Long
        Friend Completed As Boolean

        Friend Function BufferEnd() As Long
            Return BufferOffset + Length
        End Function

        Friend Function FileEnd() As Long
            Return FileOffset + Length
        End Function

        Public Function CompareTo(ByVal other As PendingRead) As Integer Implements IComparable(Of PendingRead).CompareTo
            Return FileOffset.CompareTo(other.FileOffset)
        End Function
    End Class

End Class
