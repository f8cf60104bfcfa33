''' <summary>
'''   Reusable buffers for file import/export
''' </summary>
Friend NotInheritable Class BufferPool
  Public Sub New()
  End Sub
  ''' <summary>
  '''   Largest total size of pooled buffers
  ''' </summary>
  Shared ReadOnly max_buffer_bytes As Long = Math.Max(1L * 1024 * 1024 * 1024, CLng(New Microsoft.VisualBasic.Devices.Computer().Info.TotalPhysicalMemory) \ 4L)

  Friend Shared PoolLock As New Formatter.LockHandle
  ''' <summary>
  '''   Size of each bucket, in bytes
  ''' </summary>
  Private Shared ReadOnly allocator_bucket_size() As Long = {
                                                                              1024, 2048, 4096, 8192, 16384, 32768,
                                                                              65536, 131072, 262144, 524288,
                                                                              1024 * 1024
                                                                            }
  Private Shared ReadOnly allocator_bucket_count As Int32 = allocator_bucket_size.Length
  ''' <summary>
  '''   Object collections used to re-use Bytes objects efficiently
  ''' </summary>
  Private Shared buckets() As List(Of Byte()) = New List(Of Byte())(allocator_bucket_count - 1) {}
  ''' <summary>
  ''' Tracks pooled arrays by reference so that a second return of the same array is caught.
  ''' </summary>
  Private Shared bucket_contents As New HashSet(Of Byte())
  ''' <summary>
  '''   Largest buffer size kept in the pool.
  ''' </summary>
  Private Shared max_buffer_KB As Long = allocator_bucket_size.Last
  ''' <summary>
  '''   Total bytes currently held in the buckets
  ''' </summary>
  Private Shared data_Bytes_store_Bytes_buffers As Long
  ''' <summary>
  '''   Bytes[] created when no instance was available
  ''' </summary>
  Private Shared alloc_misses As Long = 0L
  ''' <summary>
  '''   Number of times all buckets were drained
  ''' </summary>
  Private Shared drain_count As Long = 0L
  ''' <summary>
  '''   Total number of attempts to allocate
  ''' </summary>
  Private Shared alloc_gets As Long = 0L
  ''' <summary>
  '''   Total number of buffers returned within the size limit
  ''' </summary>
  Private Shared oversize_LOH_puts As Long = 0L
  ''' <summary>
  '''   Bytes[] dropped because no bucket has their exact size
  ''' </summary>
  Private Shared LOH_drops As Long = 0L

  Shared Sub New()
    For A As Int32 = 0 To allocator_bucket_count - 1
      buckets(A) = New List(Of Byte())
    Next A
  End Sub

  ''' <summary>
  ''' Null, empty and larger-than-1-MiB buffers are ignored. A buffer is pooled only if its length
  ''' exactly matches a bucket, so 4096 is pooled but 4000 is not.
  ''' </summary>
  Friend Shared Sub ReturnBuffer(ByVal bytes() As Byte)
    ' Return buffer to allocator

    Dim blocksize As Int32, II As Int32, KK As Int32
    If bytes IsNot Nothing Then
      blocksize = bytes.Length
      If blocksize <> 0 AndAlso blocksize <= max_buffer_KB Then
        Dim N As Int32, I As Int32
        oversize_LOH_puts += 1

        N = allocator_bucket_count - 1

        'Find ONLY an exact match
        KK = -1
        For I = 0 To N
          If blocksize = allocator_bucket_size(I) Then
            KK = I
            Exit For
          End If
        Next I

        'Check index
        If KK < 0 Then
          LOH_drops += 1
          Return
        End If

        ' The cap is the larger of 1 GiB and a quarter of physical memory, so 16 GiB of RAM gives
        ' 4 GiB. Crossing it empties every bucket rather than just making room.
        If data_Bytes_store_Bytes_buffers + blocksize > max_buffer_bytes Then
          'Too much stuff going in, drop everything
          drain_count += 1
          data_Bytes_store_Bytes_buffers = 0L
          For II = 0 To allocator_bucket_count - 1
            buckets(II).Clear()
          Next II
          bucket_contents.Clear()
        End If
        If bucket_contents.Contains(bytes) Then
          Throw New ArgumentException(String.Format(
"Attempted to double-release a data Bytes buffer, indicating reuse problems.  Store element address = '{0}'",
                                                    Environment.StackTrace))
        End If

        buckets(KK).Add(bytes)
        bucket_contents.Add(bytes)
        data_Bytes_store_Bytes_buffers += blocksize
      End If
    End If
  End Sub

  ''' <summary>
  ''' The buffer may be larger than requested: 3000 bytes can come back as 4096 or 8192. Callers
  ''' must track their own length.
  ''' </summary>
  Friend Shared Function RentBuffer(
     ByVal rqd_bytes As Int32
  ) As Byte()   'Internal block size, exact size as integer

    Dim item_size As Int32, Tmp_bytes() As Byte, ii As Int32, first_ii As Int32, bucket_ As List(Of Byte())

    ' A zero-length request gets a new empty array and is not counted.
    If rqd_bytes = 0 Then
      Return New Byte(-1) {}
    End If
    alloc_gets += 1

    'Given the size of a buffer REQUIRED, find the smallest internal bucket
    'to provide such a buffer, if any exist.  If none exist, simply create
    'an adequate buffer.


    For ii = 0 To allocator_bucket_count - 1
      item_size = CInt(allocator_bucket_size(ii))
      If rqd_bytes <= item_size Then Exit For
    Next ii
    ' Requests over 1 MiB get an exact-size array, which ReturnBuffer will not pool.
    If ii = allocator_bucket_count Then
      'buffer is oversized, simply allocate it for the caller
      Tmp_bytes = New Byte(rqd_bytes - 1) {}
      Return Tmp_bytes
    Else
      'ii holds the index of a bucket to try to get from.  
      'Two attempts are made: this bucket and the next larger one.
      first_ii = ii
      For jj As Int32 = 2 To 1 Step -1
        If ii >= allocator_bucket_count Then
          'No larger buffers exist
          Exit For
        End If
        bucket_ = buckets(ii)
        If bucket_.Count > 0 Then
          Tmp_bytes = bucket_(bucket_.Count - 1)
          bucket_.RemoveAt(bucket_.Count - 1)
          ' Subtracting the bucket size matches what ReturnBuffer added, since every pooled buffer
          ' has exactly its bucket's length.
          data_Bytes_store_Bytes_buffers -= allocator_bucket_size(ii)
          bucket_contents.Remove(Tmp_bytes)
          Return Tmp_bytes
        End If
        ii += 1
      Next jj
      'No reusable buffer found in either size requested
      alloc_misses += 1
      ' On a miss the array is sized to the first matching bucket rather than the request, so it
      ' can be pooled when it is returned.
      Tmp_bytes = New Byte(CInt(allocator_bucket_size(first_ii) - 1L)) {}
      Return Tmp_bytes
    End If
  End Function

  Friend Shared Function BuildStatsReport() As String
    ' These are Double divisions, so with no requests yet the ratios are NaN rather than an error.
    Dim drop_size As Double = CDbl(oversize_LOH_puts) / CDbl(alloc_gets), pct_miss As Double = CDbl(alloc_misses) / CDbl(alloc_gets), label As String = String.Empty
    ' Counts of 10240 or more are shown in units of 1024, so 50000 becomes "48K".
    If alloc_gets < (10 * 1024L) Then
      label = alloc_gets.ToString
    ElseIf alloc_gets < (10 * 1024L * 1024L) Then
      label = (alloc_gets \ (1024L)) & "K"
    ElseIf alloc_gets < (10L * 1024 * 1024 * 1024) Then
      label = (alloc_gets \ (1024L * 1024)) & "M"
    Else
      label = (alloc_gets \ (1024L * 1024 * 1024)) & "B"
    End If
    Return String.Format(
  "For {0} allocation requests, hit rate = {1:P1}, oversize put rate = {2:P1}. Overflow beyond DAC+IAC = {3}; current reserved data = {4}.  BAC = {6}.  Max heap = {5}",
                   label,
                   1 - pct_miss,
                   drop_size,
                   LOH_drops,
                   Formatter.FormatSize(data_Bytes_store_Bytes_buffers),
                   Formatter.FormatSize(max_buffer_bytes),
                   drain_count
    )
  End Function

End Class 'BufferPool
