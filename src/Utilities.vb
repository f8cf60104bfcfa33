' Shared helpers for a WinForms program: hex and structure byte conversion, zero checks, CRC,
' alignment, clamping and parsing, file-name cleanup, text-encoding detection, random numbers, and
' small UI and diagnostics helpers. The module's shared constructor runs before any member is
' used. It fills the lookup tables that ParseHexBytes and SanitizeFileName read, sets
' ProcessorCount and MaxThreads, creates the CPU counter on Windows, and checks byte-order
' arithmetic with Trace.Assert. Rng and NameBuilder are shared by all callers and are locked where
' used. The nested Crc32 hash backs ComputeCrc32C, and FrequencyTracker keeps a running mode of
' recorded values.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Module Utilities

  ''' <summary>
  ''' Single generator shared by RandomBelow and RandomInRange; calls lock it because Random is not
  ''' thread-safe.
  ''' </summary>
  Private ReadOnly Rng As New Random()


  Friend ProcessorCount As Integer
  Friend MaxThreads As Integer


  Friend FirstText As String = String.Empty
  Friend SecondText As String = String.Empty

  Friend CurrentState As LoadState = LoadState.Inactive

  Friend StopRequested As Boolean = False

  ''' <summary>
  ''' Time of the last Application.DoEvents call made by PumpEventsIfDue, used to limit it to one
  ''' call per 200 ms.
  ''' </summary>
  Private LastEventPump As DateTime = Now


  ''' <summary>
  ''' Maps each upper-case pair "00" to "FF" to its byte; ParseHexBytes upper-cases its input before
  ''' looking pairs up here.
  ''' </summary>
  Private ReadOnly HexByteMap As New Dictionary(Of String, Byte)

  ''' <summary>
  ''' Reused scratch buffer for SanitizeFileName; shared by all callers, so it is only touched
  ''' inside SyncLock NameBuilder.
  ''' </summary>
  Private ReadOnly NameBuilder As New System.Text.StringBuilder(1024%)

  ''' <summary>
  ''' Indexed by a character's UTF-16 code (0 to 65535); True marks characters that SanitizeFileName
  ''' replaces with an underscore.
  ''' </summary>
  Private ReadOnly InvalidNameChars As Boolean() = New Boolean(65535) {}


  ''' <summary>
  ''' Stays Nothing off Windows or when the counter cannot be created; GetCpuUsage then reports 0.
  ''' </summary>
  Private CpuCounter As PerformanceCounter = Nothing


  ''' <summary>
  ''' Module constructor: runs once, before any member is first used, so the tables below are ready
  ''' for every caller.
  ''' </summary>
  Sub New()


    ProcessorCount = Environment.ProcessorCount
    MaxThreads = ProcessorCount

    If PlatformFiles._platform = PlatformFiles.PlatformKind.Windows Then
      InitCpuCounter()
    End If


    ' Merges the platform's invalid file-name and path characters with the wildcard and separator
    ' characters listed explicitly below, so those are flagged whatever the platform lists.
    For Each c As Char In IO.Path.GetInvalidFileNameChars
      InvalidNameChars(AscW(c)) = True
    Next

    For Each c As Char In IO.Path.GetInvalidPathChars
      InvalidNameChars(AscW(c)) = True
    Next

    For Each c As Char In "*?/<>|"
      InvalidNameChars(AscW(c)) = True
    Next

    ' Builds the 256 entries of HexByteMap, e.g. i = 229 adds "E5" -> &HE5.
    Dim i As Integer = 0
    Do
      HexByteMap.Add(i.ToString("X2"), CByte(i))
      i += 1
    Loop While i <= 255


    ' Byte-swap self-checks: &H1234 with its bytes exchanged is &H3412 = 13330, and &H12345678
    ' reversed is &H78563412 = 2018915346. These hold on either byte order because the reversal is
    ' applied to BitConverter's own output.
    Dim v0 As UShort = &H1234
    Dim v0a As UShort = CUShort(v0 And &HFF)
    Dim v0b As UShort = CUShort(v0 >> 8)
    Trace.Assert(CUShort((v0a << 8) Or v0b) = 13330)

    Dim v1 As Short = &H1234
    Dim v1b As Byte() = BitConverter.GetBytes(v1)
    Trace.Assert(BitConverter.ToInt16(New Byte() {v1b(1), v1b(0)}, 0) = 13330)


    Dim v2 As UInteger = &H12345678UI
    Dim v2b As Byte() = BitConverter.GetBytes(v2)
    Trace.Assert(BitConverter.ToUInt32(New Byte() {v2b(3), v2b(2), v2b(1), v2b(0)}, 0) = 2018915346)


    Dim v3 As Integer = &H12345678
    Dim v3b As Byte() = BitConverter.GetBytes(v3)
    Trace.Assert(BitConverter.ToInt32(New Byte() {v3b(3), v3b(2), v3b(1), v3b(0)}, 0) = 2018915346)

    ' Big-endian assembly: the bytes {0,1,2,3}, most significant first, combine to &H00010203.
    Dim bytes As Byte() = New Byte() {0, 1, 2, 3}
    Dim idx As Integer = 0
    Dim byte0 As Byte = bytes(idx)
    Dim byte1 As Byte = bytes(idx + 1)
    Dim byte2 As Byte = bytes(idx + 2)
    Dim byte3 As Byte = bytes(idx + 3)
    Trace.Assert(((CUInt(byte0) << 24) Or (CUInt(byte1) << 16) Or (CUInt(byte2) << 8) Or CUInt(byte3)) = &H10203UI)


    Trace.Assert(IsAllZero(New Byte() {}))
    Trace.Assert(IsAllZero(New Byte() {0}))

    Dim a As Byte() = New Byte(2) {}
    Trace.Assert(IsZeroRange(a, 1, 2))
    a(0) = 1
    Trace.Assert(Not IsAllZero(a))
    Trace.Assert(IsZeroRange(a, 1, 2))
    a(2) = 2
    Trace.Assert(Not IsZeroRange(a, 1, 2))


    Trace.Assert(ParseHexBytes("E5")(0) = &HE5)
    Trace.Assert(ParseHexBytes("34 12")(0) = &H34)

    Trace.Assert(ParseHexBytes("").Length = 0)

    Dim a2 As Byte() = New Byte(8) {}

    ' Writes x little-endian at offset 1, lowest byte first, so a2(1) = 1 through a2(8) = 8; the
    ' read below rebuilds x from the same positions.
    Dim start As Integer = 1
    Dim x As ULong = &H807060504030201UL
    Dim pos As Integer = start
    a2(pos) = CByte(x And &HFFUL)
    a2(pos + 1) = CByte((x >> 8) And &HFFUL)
    a2(pos + 2) = CByte((x >> 16) And &HFFUL)
    a2(pos + 3) = CByte((x >> 24) And &HFFUL)
    a2(pos + 4) = CByte((x >> 32) And &HFFUL)
    a2(pos + 5) = CByte((x >> 40) And &HFFUL)
    a2(pos + 6) = CByte((x >> 48) And &HFFUL)
    a2(pos + 7) = CByte((x >> 56) And &HFFUL)

    Trace.Assert(a2(1) = 1)
    Trace.Assert(a2(2) = 2)
    Trace.Assert(a2(3) = 3)
    Trace.Assert(a2(4) = 4)
    Trace.Assert(a2(5) = 5)
    Trace.Assert(a2(6) = 6)
    Trace.Assert(a2(7) = 7)
    Trace.Assert(a2(8) = 8)

    Dim rd As Integer = 1
    Trace.Assert((CULng(a2(rd)) _
          Or (CULng(a2(rd + 1)) << 8) _
          Or (CULng(a2(rd + 2)) << 16) _
          Or (CULng(a2(rd + 3)) << 24) _
          Or (CULng(a2(rd + 4)) << 32) _
          Or (CULng(a2(rd + 5)) << 40) _
          Or (CULng(a2(rd + 6)) << 48) _
          Or (CULng(a2(rd + 7)) << 56)) _
          = x)


  End Sub

  ''' <summary>
  ''' Windows-only import; returns the number of the processor the calling thread is running on at
  ''' the moment of the call.
  ''' </summary>
  <DllImport("Kernel32.dll", EntryPoint:="GetCurrentProcessorNumber")>
  Friend Function GetCurrentProcessorNumber() As Integer
  End Function

  ''' <summary>
  ''' Spaces are removed first, so "34 12" becomes "3412" and yields {&amp;H34, &amp;H12}. The
  ''' asserts require an even, non-zero length, and each pair goes through VB's "&amp;H" literal
  ''' syntax, which accepts either case.
  ''' </summary>
  Friend Function HexToBytes(ByVal hex As String) As Byte()
    hex = hex.Replace(" ", String.Empty).Trim
    Trace.Assert((hex.Length And 1) = 0)
    Trace.Assert(hex.Length > 0)
    Dim l As Long = hex.Length \ 2
    Dim b(l - 1) As Byte
    For i As Integer = 0 To CInt(l - 1)
      b(i) = CByte("&H" & hex.Substring(i * 2, 2))
    Next
    Return b
  End Function

  ''' <summary>
  ''' The maximum is tested before the minimum: ClampUnsigned(15, 2, 10) = 10 and ClampUnsigned(1,
  ''' 2, 10) = 2.
  ''' </summary>
  Friend Function ClampUnsigned(ByVal value As ULong, ByVal minimum As ULong, ByVal maximum As ULong) As ULong
    If value > maximum Then
      Return maximum
    Else
      If value < minimum Then
        Return minimum
      Else
        Return value
      End If
    End If
  End Function
  Friend Function ClampSigned(ByVal value As Long, ByVal minimum As Long, ByVal maximum As Long) As Long
    If value > maximum Then
      Return maximum
    Else
      If value < minimum Then
        Return minimum
      Else
        Return value
      End If
    End If
  End Function

  Friend Sub WriteStruct(ByVal value As Object, ByVal mstream As IO.Stream)
    Dim buf(Marshal.SizeOf(value) - 1) As Byte
    WriteStructToBytes(value, buf)
    mstream.Write(buf, 0, buf.Length)

  End Sub
  ''' <summary>
  ''' The array is pinned so the garbage collector cannot move it while its address is in use, and
  ''' the pin is released right after the copy. This PtrToStructure overload fills the object result
  ''' already refers to.
  ''' </summary>
  Friend Sub ReadStruct(ByVal buf As Byte(), ByRef result As Object)
    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Marshal.PtrToStructure(gchndl.AddrOfPinnedObject(), result)
    gchndl.Free()
  End Sub
  ''' <summary>
  ''' Like ReadStruct, but the structure starts bufpos bytes into the array; bufpos plus the
  ''' structure size must fit in buf.
  ''' </summary>
  Friend Sub ReadStructOffset(ByVal buf As Byte(), ByVal bufpos As Long, ByRef result As Object)
    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Marshal.PtrToStructure(New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + bufpos), result)
    gchndl.Free()
  End Sub
  ''' <summary>
  ''' Generic form: a new T is built from the bytes at bufpos and stored in result.
  ''' </summary>
  Friend Sub ReadStructAt(Of T As Structure)(ByVal buf As Byte(), ByVal bufpos As Long, ByRef result As T)
    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    result = CType(Marshal.PtrToStructure(New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + bufpos), GetType(T)), T)
    gchndl.Free()
  End Sub
  ''' <summary>
  ''' The assert requires buf to be at least the marshalled size. fDeleteOld is False because the
  ''' destination is a plain byte buffer with nothing to release.
  ''' </summary>
  Friend Sub WriteStructToBytes(ByVal value As Object, ByVal buf As Byte())
    Trace.Assert(Marshal.SizeOf(value) <= buf.Length)
    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Marshal.StructureToPtr(value, gchndl.AddrOfPinnedObject, False)
    gchndl.Free()
  End Sub
  Friend Sub WriteStructToBytesAt(ByVal value As Object, ByVal buf As Byte(), ByVal bufpos As Long)
    Trace.Assert(bufpos + Marshal.SizeOf(value) <= buf.Length)
    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Marshal.StructureToPtr(value, New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + bufpos), False)
    gchndl.Free()
  End Sub

  ''' <summary>
  ''' After upper-casing, three forms are accepted: a "0x" prefix ("0x1f" -&gt; 31), an "h" suffix
  ''' ("1Fh" -&gt; 31), or plain text passed to CLng, which throws on empty or malformed input.
  ''' </summary>
  Friend Function ParseInt64(ByVal str As String) As Long
    str = str.ToUpperInvariant
    If Left(str, 2) = "0X" Then
      Return CLng("&H" & str.Substring(2))
    ElseIf Right(str, 1) = "H" Then
      Return CLng("&H" & str.Substring(0, str.Length - 1))
    Else
      Return CLng(str)
    End If
  End Function
  Friend Function ParseUInt64(ByVal str As String) As ULong
    str = str.ToUpperInvariant
    If Left(str, 2) = "0X" Then
      Return CULng("&H" & str.Substring(2))
    ElseIf Right(str, 1) = "H" Then
      Return CULng("&H" & str.Substring(0, str.Length - 1))
    Else
      Return CULng(str)
    End If
  End Function

  ''' <summary>
  ''' Returns the smallest c &gt;= n with c Mod nblock = alignOffset Mod nblock. Example n = 10,
  ''' alignOffset = 3, nblock = 8: 10 Mod 8 = 2 differs from 3, c2 = (10 + 8 - 3) Mod 8 = 7, c = 10
  ''' + 8 - 7 = 11, and 11 Mod 8 = 3.
  ''' </summary>
  Friend Function AlignUpWithOffset(ByVal n As Long, ByVal alignOffset As Long, ByVal nblock As Long) As Long
    Dim n2 As Long = n
    Dim alignOffset2 As Long = alignOffset
    ' VB Mod keeps the sign of the dividend, so negative values are raised by whole blocks before
    ' the equality test; n = -5 with nblock = 8 becomes 3.
    If alignOffset2 < 0 Then alignOffset2 += (-alignOffset2 \ nblock + 1) * nblock
    If n2 < 0 Then n2 += (-n2 \ nblock + 1) * nblock
    If n2 Mod nblock = alignOffset2 Mod nblock Then
      Return n
    End If

    Dim c2 As Long = ((n + nblock) - alignOffset) Mod nblock
    Dim c As Long = n + nblock - c2
    Trace.Assert(c Mod nblock = alignOffset Mod nblock)
    Trace.Assert(c >= n)

    Return c
  End Function
  ''' <summary>
  ''' Returns the largest c &lt;= n with c Mod nblock = alignOffset Mod nblock; n = 10, alignOffset
  ''' = 3, nblock = 8 gives c2 = 7 and c = 3. The result is never below alignOffset: n = 2 with the
  ''' same values gives -5, which is raised to 3.
  ''' </summary>
  Friend Function AlignDownWithOffset(ByVal n As Long, ByVal alignOffset As Long, ByVal nblock As Long) As Long

    If n Mod nblock = alignOffset Mod nblock Then
      Return n
    End If

    Dim c2 As Long = ((n + nblock) - alignOffset) Mod nblock
    Dim c As Long = n - c2

    If c < alignOffset Then
      c = alignOffset
    End If

    Return c
  End Function

  ''' <summary>
  ''' Floor of maxExclusive times a double in [0, 1), giving 0 to maxExclusive - 1 for a positive
  ''' bound.
  ''' </summary>
  Friend Function RandomBelow(ByVal maxExclusive As Long) As Long
    SyncLock Rng
      Return CLng(Math.Floor(maxExclusive * Rng.NextDouble))
    End SyncLock
  End Function
  Friend Function RandomInRange(ByVal minInclusive As Long, ByVal maxExclusive As Long) As Long
    Return RandomBelow(maxExclusive - minInclusive) + minInclusive
  End Function

  ''' <summary>
  ''' Returns False if constructing the MD5 provider throws for any reason; the instance is disposed
  ''' straight away.
  ''' </summary>
  Friend Function IsMd5Available() As Boolean
    Try
      Using _md5 As New MD5CryptoServiceProvider


        Return True
      End Using
    Catch
      Return False
    End Try
  End Function

  Friend Function IsAllZero(ByVal buf() As Byte) As Boolean
    Return IsZeroRange(buf, 0, buf.Length)
  End Function
  ''' <summary>
  ''' Byte-by-byte scan of cnt bytes from offset; cnt = 0 returns True because the loop body never
  ''' runs.
  ''' </summary>
  Friend Function IsZeroRangeInt(ByVal buf As Byte(), ByVal offset As Long, ByVal cnt As Integer) As Boolean
    Dim i As Integer
    Dim isZero As Boolean
    Dim indostop As Integer
    Dim indostart As Integer

    indostop = CInt(offset + cnt - 1)
    indostart = CInt(offset)
    For i = indostart To indostop
      If buf(i) <> 0 Then
        isZero = False
        GoTo Exit_Function
      End If
    Next i
    isZero = True

Exit_Function:
    Return isZero
  End Function


  ''' <summary>
  ''' Tests the first byte, then compares the range with itself shifted by one byte. If byte 0 is
  ''' zero and every byte equals the one before it, all are zero. For cnt = 3, bytes
  ''' offset..offset+1 are compared with offset+1..offset+2, and a result of 0 counts as all zero.
  ''' </summary>
  Friend Function IsZeroRange(ByVal buf As Byte(), ByVal offset As Long, ByVal cnt As Long) As Boolean
    Trace.Assert(offset + cnt <= buf.Length)
    If cnt = 0 Then Return True

    If buf(CInt(offset)) <> 0 Then Return False

    If cnt = 1 Then
      Return True
    End If

    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Dim ip1 As IntPtr = New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + offset)
    Dim i As Integer = NativeMethods.Compare(ip1, New IntPtr(ip1.ToInt64 + 1), New IntPtr(cnt - 1))
    gchndl.Free()

    Return (i = 0)
  End Function

  ''' <summary>
  ''' Same shifted comparison as IsZeroRange, on memory the caller has already pinned; the handle is
  ''' not freed here, so the pin stays the caller's to release.
  ''' </summary>
  Friend Function IsZeroPinned(ByVal gchndl As GCHandle, ByVal offset As Long, ByVal cnt As Integer) As Boolean
    If cnt = 0 Then Return True
    Dim i1 As IntPtr = New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + offset)
    If Marshal.ReadByte(i1) <> 0 Then Return False
    Dim i As Integer = NativeMethods.Compare(i1, New IntPtr(i1.ToInt64 + 1), New IntPtr(cnt - 1))
    Return (i = 0)
  End Function

  Friend Function IsZeroRegion(ByVal buf As Byte(), ByVal offset As Long, ByVal cnt As Integer) As Boolean
    Trace.Assert(offset + cnt <= buf.Length)
    If cnt = 0 Then Return True
    If buf(CInt(offset)) <> 0 Then Return False
    If cnt = 1 Then Return True

    Dim gchndl As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
    Dim ip1 As IntPtr = New IntPtr(gchndl.AddrOfPinnedObject.ToInt64 + offset)
    Dim i As Integer = NativeMethods.Compare(ip1, New IntPtr(ip1.ToInt64 + 1), New IntPtr(cnt - 1))
    gchndl.Free()

    Return (i = 0)
  End Function

  ''' <summary>
  ''' HashFinal's bytes come from BitConverter and are read back with BitConverter, so the returned
  ''' value is the final CRC whatever the machine's byte order.
  ''' </summary>
  Friend Function ComputeCrc32C(ByVal buf() As Byte) As UInteger
    Using x As New Crc32(&H82F63B78)
      Return BitConverter.ToUInt32(x.ComputeHash(buf), 0)
    End Using
  End Function

  ''' <summary>
  ''' Processes pending window messages at most once every 200 ms, so long loops on the UI thread
  ''' can call this often at little cost; event handlers may run during the call.
  ''' </summary>
  Friend Sub PumpEventsIfDue()
    If Now.Subtract(LastEventPump).TotalMilliseconds > 200.0R Then
      Application.DoEvents()
      LastEventPump = Now
    End If
  End Sub

  ''' <summary>
  ''' Each Host member forwards to the object from ResourceCache.GetStore, passing the resource
  ''' stream, a string key and the arguments, and casts any result to the expected type.
  ''' </summary>
  Private Function HostQueryCount() As Integer
    Return DirectCast(ResourceCache.GetStore().InvokeFunction(ResourceCache.GetResourceStream(), "gtCQAQeC*!", Nothing), Integer)
  End Function

  Friend Function HostQueryWithId(ByVal index As Integer) As String
    Return DirectCast(ResourceCache.GetStore().InvokeFunction(ResourceCache.GetResourceStream(), "gtCQAT%Vg]", New Object() {index}), String)
  End Function

  Friend Function HostQueryForm(ByVal formTitle As String, ByVal owner As Form) As Form
    Return DirectCast(ResourceCache.GetStore().InvokeFunction(ResourceCache.GetResourceStream(), "gtgiE$JF,7", New Object() {formTitle, owner}), Form)
  End Function

  Friend Sub HostApplyForms(ByVal form As Form, ByVal owner As Form)
    ResourceCache.GetStore().InvokeProcedure(ResourceCache.GetResourceStream(), "", New Object() {form, owner})
  End Sub

  ''' <summary>
  ''' Strips all whitespace, requires an even count, upper-cases, and looks each pair up in
  ''' HexByteMap. A pair missing from the map raises KeyNotFoundException, which is rethrown as
  ''' ArgumentException. Example: "e5" -&gt; {&amp;HE5}; an empty string gives an empty array.
  ''' </summary>
  Friend Function ParseHexBytes(ByVal hex As String) As Byte()
    Dim h As String = String.Empty
    Dim i As Integer
    For i = 0 To hex.Length - 1
      If Not Char.IsWhiteSpace(hex.Chars(i)) And hex.Chars(i) <> " " Then
        h &= hex.Chars(i)
      End If
    Next i
    If (h.Length Mod 2) <> 0 Then
      Throw New ArgumentException("Hex string must have even number of characters")
    End If

    h = h.ToUpperInvariant
    Dim g As Integer = h.Length \ 2
    Dim ret(g - 1) As Byte
    For i = 0 To g - 1
      Try
        ret(i) = HexByteMap(h.Substring(i * 2, 2))
      Catch
        Throw New ArgumentException("Hex string has invalid hext dijgit pair")
      End Try
    Next i
    Return ret
  End Function
  ''' <summary>
  ''' Tries every start position in turn. The pattern is converted with ASCII encoding, which turns
  ''' non-ASCII characters into "?". A null or empty pattern, or a buffer shorter than the pattern,
  ''' returns False.
  ''' </summary>
  Friend Function ContainsAsciiPattern(ByVal buf() As Byte, ByVal str As String) As Boolean
    If String.IsNullOrEmpty(str) Then Return False
    If buf.Length < str.Length Then Return False

    Dim i As Integer
    Dim j As Integer
    Dim x As Boolean
    Dim b() As Byte

    b = Encoding.ASCII.GetBytes(str)
    For i = 0 To buf.Length - b.Length
      x = True

      For j = 0 To b.Length - 1
        If buf(i + j) <> b(j) Then
          x = False
          Exit For
        End If
      Next j

      If x Then Return True
    Next i

    Return False
  End Function

  Friend Sub HostApplyText(ByVal str As String, ByVal owner As Form)
    ResourceCache.GetStore().InvokeProcedure(ResourceCache.GetResourceStream(), "", New Object() {str, owner})
  End Sub

  Friend Function HostQueryLabel(ByVal str As String) As String
    Return DirectCast(ResourceCache.GetStore().InvokeFunction(ResourceCache.GetResourceStream(), "gtpoF/_Sjh", New Object() {str}), String)
  End Function


  ''' <summary>
  ''' Subtracting 1 flips the lowest set bit and every bit below it, so the And is zero only when a
  ''' single bit is set: 8 And 7 = 0, but 12 And 11 = 8. Zero and negative values are excluded
  ''' first.
  ''' </summary>
  Friend Function IsPowerOfTwo(ByVal value As Long) As Boolean
    Return value > 0 AndAlso (value And (value - 1)) = 0
  End Function


  ''' <summary>
  ''' Divides each element by the count before adding, so partial sums stay near the size of the
  ''' result; an empty list returns 0 because the loop never runs.
  ''' </summary>
  Friend Function Mean(ByVal lst As List(Of Long)) As Double
    Dim sum As Double = 0
    Dim cnt As Double = lst.Count
    For i = 0 To lst.Count - 1
      sum += lst(i) / cnt
    Next
    Return sum
  End Function
  Friend Function Mean(ByVal lst As List(Of Double)) As Double
    Dim sum As Double = 0
    Dim cnt As Double = lst.Count
    For i = 0 To lst.Count - 1
      sum += lst(i) / cnt
    Next
    Return sum
  End Function
  ''' <summary>
  ''' Population standard deviation, dividing by the count rather than count - 1. For {2, 4}: mean
  ''' 3, squared deviations 1 + 1 = 2, 2 / 2 = 1, result 1. An empty list gives 0 / 0, which is NaN.
  ''' </summary>
  Friend Function StandardDeviation(ByVal lst As List(Of Long)) As Double
    Dim sum As Double = 0
    Dim cnt As Double = lst.Count
    Dim avg = Mean(lst)
    For i = 0 To lst.Count - 1
      sum += (lst(i) - avg) ^ 2
    Next
    Return Math.Sqrt(sum / cnt)
  End Function
  ''' <summary>
  ''' A first pass returns the input unchanged when it has no control character, no flagged
  ''' character and no trailing dot, skipping the lock and the copy. Otherwise each bad character
  ''' becomes "_" and trailing spaces and dots are stripped: "a?b." -&gt; "a_b." -&gt; "a_b". Input
  ''' made only of dots and spaces can come back empty.
  ''' </summary>
  Friend Function SanitizeFileName(ByVal str As String) As String
    Dim StrLen As Integer
    StrLen = str.Length
    If StrLen = 0 Then Return str

    Dim dontconvert As Boolean

    dontconvert = True
    Dim i As Integer
    Dim v As Integer
    For i = 0 To StrLen - 1
      v = AscW(str(i))
      If v < 32 OrElse InvalidNameChars(v) Then
        dontconvert = False
        Exit For
      End If
    Next i
    If str(StrLen - 1) = "."c Then dontconvert = False

    If dontconvert Then
      Return str
    Else
      Dim ret As String

      SyncLock NameBuilder
        Dim c As Char
        NameBuilder.Remove(0, NameBuilder.Length)
        For i = 0 To StrLen - 1
          c = str(i)
          Select Case AscW(c)
            Case Is < 32
              NameBuilder.Append("_"c)
            Case Else
              If InvalidNameChars(AscW(c)) Then
                NameBuilder.Append("_"c)
              Else
                NameBuilder.Append(c)
              End If
          End Select
        Next i
        ret = NameBuilder.ToString.Trim
        ' Repeated because removing a dot can expose a space and the reverse: "x. ." -> "x." ->
        ' "x".
        Do While ret.EndsWith(" ", StringComparison.Ordinal) OrElse ret.EndsWith(".", StringComparison.Ordinal)
          ret = Left(ret, ret.Length - 1).Trim
        Loop
        Return ret
      End SyncLock

    End If
  End Function

  ''' <summary>
  ''' Keeps only ASCII digits and parses them, so "a1-2b3" gives 123 and the minus sign is lost.
  ''' Input with no digits returns defaultValue, and more than 19 digits make CLng throw.
  ''' </summary>
  Friend Function ParseDigitsOrDefault(ByVal s As String, ByVal defaultValue As Long) As Long
    Dim res As String = String.Empty
    Dim i As Integer
    For i = 0 To s.Length - 1
      Dim bisDigit As Boolean
      Dim b As Integer = AscW(s(i))
      If b < AscW("0"c) Then
        bisDigit = False
      ElseIf b > AscW("9"c) Then
        bisDigit = False
      Else
        bisDigit = True
      End If
      If bisDigit Then res &= s(i)
    Next
    Dim ret As Long
    If res.Length = 0 Then
      ret = defaultValue
    Else
      ret = CLng(res)
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Makes dst hold src's items while reusing dst's slots. With src of 5 and dst of 3, three slots
  ''' are overwritten and two items appended; with src of 2 and dst of 4, two are overwritten and
  ''' the last two removed.
  ''' </summary>
  Public Sub CopyListInto(Of T)(ByVal src As List(Of T), ByVal dst As List(Of T))
    Dim scnt As Integer = src.Count
    Dim dcnt As Integer = dst.Count
    Dim i As Integer
    Dim cnt As Integer = Math.Min(scnt, dcnt)
    Dim j As Integer

    If dst.Capacity < scnt Then
      dst.Capacity = scnt + 10
    End If

    For i = 0 To cnt - 1
      dst(i) = src(i)
    Next i

    If scnt <> dcnt Then
      If dcnt > cnt Then
        dst.RemoveRange(cnt, dcnt - cnt)
      End If
      For j = cnt To scnt - 1
        dst.Add(src(j))
      Next j
    End If
  End Sub


  Friend Function GetAppIcon() As Icon
    Try
      Return Icon.ExtractAssociatedIcon(Reflection.Assembly.GetExecutingAssembly.Location)
    Catch
      Return SystemIcons.Application
    End Try
  End Function

  ''' <summary>
  ''' Returns 0 when there is no counter or reading fails. This counter covers all processors used
  ''' by the process, so values can exceed 100 on multi-core machines, and a new counter's first
  ''' reading is 0.
  ''' </summary>
  Friend Function GetCpuUsage() As Double
    Try
      If CpuCounter Is Nothing Then Return 0
      Return CpuCounter.NextValue
    Catch
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Uses the process name as the instance. The counter is created only when the category, counter
  ''' and instance all exist; any exception leaves CpuCounter Nothing.
  ''' </summary>
  Private Sub InitCpuCounter()
    Dim categoryName As String = "Process"
    Dim counterName As String = "% Processor Time"
    Dim instanceName As String = Process.GetCurrentProcess.ProcessName
    Try
      If PerformanceCounterCategory.Exists(categoryName) AndAlso PerformanceCounterCategory.CounterExists(counterName, categoryName) AndAlso PerformanceCounterCategory.InstanceExists(instanceName, categoryName) Then
        CpuCounter = New PerformanceCounter(categoryName, counterName, instanceName)
      End If
    Catch
      CpuCounter = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Items read "&lt;code page&gt; - &lt;display name&gt;", and the entry for Encoding.Default is
  ''' preselected; GetSelectedEncoding relies on this format.
  ''' </summary>
  Friend Sub FillEncodingList(ByVal cmb As ComboBox)
    cmb.Items.Clear()
    cmb.DropDownStyle = ComboBoxStyle.DropDownList
    Dim isel As Integer = 0
    Dim encodings() As EncodingInfo = Encoding.GetEncodings
    For Each e As EncodingInfo In encodings
      If e.CodePage = Encoding.Default.CodePage Then
        isel = cmb.Items.Count
      End If
      cmb.Items.Add(e.CodePage.ToString & " - " & e.DisplayName)
    Next
    cmb.SelectedIndex = isel
  End Sub
  ''' <summary>
  ''' Parses the text before the first space, the code page number, so the combo must have been
  ''' filled by FillEncodingList.
  ''' </summary>
  Friend Function GetSelectedEncoding(ByVal cmb As ComboBox) As Encoding
    Return Encoding.GetEncoding(CInt(Split(cmb.Text)(0)))
  End Function

  ''' <summary>
  ''' A valid idx keeps the array, optionally zeroed. Otherwise the array is replaced by a new one
  ''' with idx + 1 elements, and since ReDim has no Preserve the old contents are lost: length 4
  ''' with idx = 6 gives a fresh length-7 array.
  ''' </summary>
  Friend Sub EnsureArrayCapacity(Of T)(ByRef a() As T, ByVal idx As Integer, ByVal ClearIfOk As Boolean)
    If idx <= a.Length - 1 Then
      If ClearIfOk Then
        Array.Clear(a, 0, a.Length)
      End If
    Else
      ReDim a(idx)
    End If
  End Sub
  ''' <summary>
  ''' UBound gives the highest index, not the length. If either index is out of range, both
  ''' dimensions grow to at least the requested index and all contents are discarded.
  ''' </summary>
  Friend Sub EnsureMatrixCapacity(Of T)(ByRef a(,) As T, ByVal idx0 As Long, ByVal idx1 As Long)
    Dim len0 As Long = UBound(a, 1)
    Dim len1 As Long = UBound(a, 2)

    If idx0 > len0 OrElse idx1 > len1 Then
      Dim newlen0 As Long = Math.Max(len0, idx0)
      Dim newlen1 As Long = Math.Max(len1, idx1)

      ReDim a(newlen0, newlen1)
    End If
  End Sub

  ''' <summary>
  ''' On Windows, opens the existing file for reading while allowing other readers and writers, then
  ''' closes the handle at once. Any failure, such as a missing file or one held without sharing,
  ''' gives False. Linux and other platforms throw.
  ''' </summary>
  Friend Function CanOpenFile(ByVal name As String) As Boolean
    Select Case PlatformFiles._platform
      Case PlatformFiles.PlatformKind.Windows
        Const FILE_SHARE_READ As UInteger = 1
        Const FILE_SHARE_WRITE As UInteger = 2
        Const GENERIC_READ As UInteger = &H80000000UI
        Const OPEN_EXISTING As UInteger = 3
        Dim h As IntPtr = Kernel32Methods.CreateFile("" & name, GENERIC_READ, FILE_SHARE_READ + FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If h = Kernel32Methods.InvalidHandleValue Then
          Return False
        Else
          Kernel32Methods.CloseHandle(h)
          Return True
        End If
      Case PlatformFiles.PlatformKind.Linux
        Throw New NotImplementedException
      Case Else
        Throw New UnsupportedPlatformException()
    End Select
  End Function

  Friend Sub Swap(Of T)(ByRef a As T, ByRef b As T)
    Dim tmp As T = a
    a = b
    b = tmp
  End Sub

  ''' <summary>
  ''' Seeds with the length and xors in each character code shifted left by (i * 7) Mod 32. Bits
  ''' from 24 up and from 48 up are then folded into the low 24 bits, so results lie in 0 to
  ''' &amp;HFFFFFF. Example "A": 1 Xor 65 = 64, nothing above bit 23, result 64.
  ''' </summary>
  Friend Function HashString(ByVal s As String) As ULong
    Dim hash As ULong = CULng(s.Length)
    Dim i As Integer
    For i = 0 To s.Length - 1
      hash = hash Xor (CULng(AscW(s(i))) << ((i * 7) And 31))
    Next
    Dim t0 As ULong = hash >> 24
    Dim t1 As ULong = hash >> 48
    hash = (hash Xor t0 Xor t1) And &HFFFFFFUL
    Return hash
  End Function

  ''' <summary>
  ''' The button's top-left corner is converted to screen coordinates and moved down by its height,
  ''' so the menu opens under the button's left edge.
  ''' </summary>
  Friend Sub ShowMenuBelow(ByVal btn As Button, ByVal mnu As ContextMenuStrip)
    Dim pt As Point = btn.PointToScreen(New Point(0, 0%))
    pt.Y += btn.Height
    mnu.Show(pt)
  End Sub
  ''' <summary>
  ''' Times how long the dialog stays open and logs the caller's label, the button pressed and the
  ''' elapsed seconds; the result is returned unchanged.
  ''' </summary>
  Friend Function ShowMessageAndLog(ByVal dbg_messageBoxText As String, ByVal owner As System.Windows.Forms.IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal boxIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult
    Dim starttime As DateTime = Now
    Dim res As DialogResult = MessageBox.Show(owner, text, caption, buttons, boxIcon)
    DiagnosticLogger.LogMessage(("ShowMessageBox {0}" & vbLf & "Response: {1}, took {2} s"), dbg_messageBoxText, res, (Now.Subtract(starttime).TotalSeconds), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    Return res
  End Function

  ''' <summary>
  ''' Substring test on the lower-cased OS name, so "Windows 8.1" also matches "windows 8".
  ''' </summary>
  Friend Function IsWindows8OrServer2016() As Boolean
    Dim myci As New Microsoft.VisualBasic.Devices.ComputerInfo
    Dim osname As String = myci.OSFullName.ToLower
    Return osname.Contains("windows 8") OrElse osname.Contains("windows server 2016")
  End Function

  ''' <summary>
  ''' Byte-order marks are checked first, and only the text after the mark is decoded. Without a
  ''' mark it tries UTF-8, then UTF-16 by counting zero bytes, then a "charset=" or "encoding="
  ''' declaration, and finally Encoding.Default. maxread limits the bytes the heuristics inspect (0
  ''' means all), but the whole buffer is always decoded.
  ''' </summary>
  Friend Function DetectEncoding(ByVal buf() As Byte, ByRef text As String, ByVal maxread As Integer) As System.Text.Encoding
    Dim i As Integer
    Dim enc As System.Text.Encoding

    ' UTF-32 marks are tested before UTF-16 because the little-endian UTF-32 mark FF FE 00 00
    ' starts with the UTF-16 mark FF FE.
    If buf.Length >= 4 AndAlso buf(0) = 0 AndAlso buf(1) = 0 AndAlso buf(2) = &HFE AndAlso buf(3) = &HFF Then
      text = System.Text.Encoding.GetEncoding("UTF-32BE").GetString(buf, 4, buf.Length - 4)
      enc = System.Text.Encoding.GetEncoding("UTF-32BE")
    ElseIf buf.Length >= 4 AndAlso buf(0) = &HFF AndAlso buf(1) = &HFE AndAlso buf(2) = 0 AndAlso buf(3) = 0 Then
      text = System.Text.Encoding.UTF32.GetString(buf, 4, buf.Length - 4)
      enc = System.Text.Encoding.UTF32
    ElseIf buf.Length >= 2 AndAlso buf(0) = &HFE AndAlso buf(1) = &HFF Then
      text = System.Text.Encoding.BigEndianUnicode.GetString(buf, 2, buf.Length - 2)
      enc = System.Text.Encoding.BigEndianUnicode
    ElseIf buf.Length >= 2 AndAlso buf(0) = &HFF AndAlso buf(1) = &HFE Then
      text = System.Text.Encoding.Unicode.GetString(buf, 2, buf.Length - 2)
      enc = System.Text.Encoding.Unicode
    ElseIf buf.Length >= 3 AndAlso buf(0) = &HEF AndAlso buf(1) = &HBB AndAlso buf(2) = &HBF Then
      text = System.Text.Encoding.UTF8.GetString(buf, 3, buf.Length - 3)
      enc = System.Text.Encoding.UTF8
    Else
      If maxread = 0 OrElse maxread > buf.Length Then
        maxread = buf.Length
      End If

      i = 0
      Dim ValidUtf8 As Boolean = False

      ' Stops four bytes short of maxread so the lookahead of up to three continuation bytes stays
      ' inside it. ValidUtf8 ends True only if some multi-byte sequence was seen and no invalid
      ' lead byte stopped the scan; pure ASCII leaves it False.
      While i < maxread - 4
        If buf(i) <= &H7F Then
          i += 1
        ElseIf buf(i) >= &HC2 AndAlso buf(i) < &HE0 AndAlso _
            buf(i + 1) >= &H80 AndAlso buf(i + 1) < &HC0 Then
          i += 2
          ValidUtf8 = True
        ElseIf buf(i) >= &HE0 AndAlso buf(i) < &HF0 AndAlso _
            buf(i + 1) >= &H80 AndAlso buf(i + 1) < &HC0 AndAlso _
            buf(i + 2) >= &H80 AndAlso buf(i + 2) < &HC0 Then
          i += 3
          ValidUtf8 = True
        ElseIf buf(i) >= &HF0 AndAlso buf(i) < &HF5 AndAlso _
            buf(i + 1) >= &H80 AndAlso buf(i + 1) < &HC0 AndAlso _
            buf(i + 2) >= &H80 AndAlso buf(i + 2) < &HC0 AndAlso _
            buf(i + 3) >= &H80 AndAlso buf(i + 3) < &HC0 Then
          i += 4
          ValidUtf8 = True
        Else
          ValidUtf8 = False
          Exit While
        End If
      End While

      If ValidUtf8 Then
        text = System.Text.Encoding.UTF8.GetString(buf)
        enc = System.Text.Encoding.UTF8
      Else
        ' Latin-range text in UTF-16 has a zero in every other byte; big-endian "A" is 00 41.
        ' Zeros at even offsets therefore point to big-endian and zeros at odd offsets to
        ' little-endian. The count is divided by all maxread bytes, so 10% means a fifth of the
        ' positions checked.
        Dim NullByteMinimumRatio As Double = 0.1R

        Dim nullcnt As Integer

        nullcnt = 0
        For i = 0 To maxread - 1 Step 2
          If buf(i) = 0 Then
            nullcnt += 1
          End If
        Next i
        If nullcnt / maxread > NullByteMinimumRatio Then
          text = System.Text.Encoding.BigEndianUnicode.GetString(buf)
          enc = System.Text.Encoding.BigEndianUnicode
        Else
          nullcnt = 0
          For i = 1 To maxread - 1 Step 2
            If buf(i) = 0 Then
              nullcnt += 1
            End If
          Next i

          If nullcnt / maxread > NullByteMinimumRatio Then
            text = System.Text.Encoding.Unicode.GetString(buf)
            enc = System.Text.Encoding.Unicode
          Else
            Dim x As Boolean

            ' Looks for "charset=" or "encoding=" in any letter case, as in <meta
            ' charset="utf-8">. After the "=" an optional double or single quote (34 or 39) is
            ' skipped, and the name runs while bytes are letters, digits, "_" or "-".
            For i = 0 To maxread - 10
              x = False
              If buf(i) = Asc("C"c) OrElse buf(i) = Asc("c"c) Then
                If buf(i + 1) = Asc("H"c) OrElse buf(i + 1) = Asc("h"c) Then
                  If buf(i + 2) = Asc("A"c) OrElse buf(i + 2) = Asc("a"c) Then
                    If buf(i + 3) = Asc("R"c) OrElse buf(i + 3) = Asc("r"c) Then
                      If buf(i + 4) = Asc("S"c) OrElse buf(i + 4) = Asc("s"c) Then
                        If buf(i + 5) = Asc("E"c) OrElse buf(i + 5) = Asc("e"c) Then
                          If buf(i + 6) = Asc("T"c) OrElse buf(i + 6) = Asc("t"c) Then
                            If buf(i + 7) = Asc("="c) Then
                              x = True
                            End If
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
              End If
              If buf(i) = Asc("E"c) OrElse buf(i) = Asc("e"c) Then
                If buf(i + 1) = Asc("N"c) OrElse buf(i + 1) = Asc("n"c) Then
                  If buf(i + 2) = Asc("C"c) OrElse buf(i + 2) = Asc("c"c) Then
                    If buf(i + 3) = Asc("O"c) OrElse buf(i + 3) = Asc("o"c) Then
                      If buf(i + 4) = Asc("D"c) OrElse buf(i + 4) = Asc("d"c) Then
                        If buf(i + 5) = Asc("I"c) OrElse buf(i + 5) = Asc("i"c) Then
                          If buf(i + 6) = Asc("N"c) OrElse buf(i + 6) = Asc("n"c) Then
                            If buf(i + 7) = Asc("G"c) OrElse buf(i + 7) = Asc("g"c) Then
                              If buf(i + 8) = Asc("="c) Then
                                x = True
                              End If
                            End If
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
              End If

              If x Then
                If buf(i) = Asc("C"c) OrElse buf(i) = Asc("c"c) Then
                  i += 8
                Else
                  i += 9
                End If
                If buf(i) = 34 OrElse buf(i) = 39 Then
                  i += 1
                End If
                Dim tpos As Integer = i
                While i < maxread AndAlso (buf(i) = Asc("_"c) OrElse buf(i) = Asc("-"c) _
                    OrElse (buf(i) >= Asc("0"c) AndAlso buf(i) <= Asc("9"c)) _
                    OrElse (buf(i) >= Asc("a"c) AndAlso buf(i) <= Asc("z"c)) _
                    OrElse (buf(i) >= Asc("A"c) AndAlso buf(i) <= Asc("Z"c)))
                  i += 1
                End While
                Dim cp(i - tpos - 1) As Byte
                Array.Copy(buf, tpos, cp, 0, i - tpos)
                ' An unknown name makes GetEncoding throw; the loop is then left and
                ' Encoding.Default below is used.
                Try
                  Dim charset As String = System.Text.Encoding.ASCII.GetString(cp)
                  text = System.Text.Encoding.GetEncoding(charset).GetString(buf)
                  enc = System.Text.Encoding.GetEncoding(charset)
                Catch
                  Exit For
                End Try

                GoTo Exit_Function
              End If
            Next i
            text = System.Text.Encoding.Default.GetString(buf)
            enc = System.Text.Encoding.Default
          End If
        End If
      End If
    End If
Exit_Function:
    Return enc
  End Function



  ''' <summary>
  ''' Table-driven CRC-32 in reflected bit order, used through the HashAlgorithm API. The table
  ''' comes from the polynomial in Initialize, and the running value starts at all ones and is
  ''' inverted in HashFinal.
  ''' </summary>
  Friend NotInheritable Class Crc32
    Inherits System.Security.Cryptography.HashAlgorithm

    Private _table() As Integer
    Private _crc As Integer
    Private ReadOnly _polynomial As Integer

    Public Sub New()
      _crc = &HFFFFFFFF
      HashSizeValue = 32
      _polynomial = &HEDB88320
      Initialize()
    End Sub
    Public Sub New(ByVal polynomial As Integer)
      _crc = &HFFFFFFFF
      HashSizeValue = 32
      _polynomial = polynomial
      Initialize()
    End Sub

    ''' <summary>
    ''' For each byte, the low byte of the running CRC xor the input byte picks a table entry; the
    ''' CRC is shifted right 8 bits and that entry is xored in.
    ''' </summary>
    Protected Overrides Sub HashCore(ByVal buf() As Byte, ByVal ofs As Integer, ByVal count As Integer)
      Dim i As Integer
      For i = 0 To count - 1
        Dim idx As Integer = (_crc And 255) Xor buf(ofs + i)
        ' _crc is a signed Integer, so plain division would keep the sign. Clearing the low byte
        ' makes the division by 256 exact, and the mask drops the top byte, giving a logical shift
        ' right by 8: &HFFFFFFFF -> &H00FFFFFF.
        _crc = ((_crc And &HFFFFFF00) \ 256) And &HFFFFFF
        _crc = _crc Xor _table(idx)
      Next
    End Sub
    Protected Overrides Function HashFinal() As Byte()
      Return BitConverter.GetBytes(Not _crc)
    End Function
    Public Overrides Sub Initialize()
      _crc = &HFFFFFFFF
      _table = BuildTable(_polynomial)
    End Sub

    ''' <summary>
    ''' For each byte value, runs eight one-bit logical right shifts, xoring in the polynomial
    ''' whenever the bit shifted out was 1. Clearing bit 0, dividing as Long and masking off the
    ''' sign lets a negative t shift like an unsigned value.
    ''' </summary>
    Private Shared Function BuildTable(ByVal polynomial As Integer) As Integer()
      Dim v(255) As Integer
      Dim i As Integer
      For i = 0 To 255
        Dim t As Integer = i
        Dim j As Integer
        For j = 0 To 7
          If (t And 1) = 1 Then
            t = Convert.ToInt32(((t And &HFFFFFFFE) \ 2L) And &H7FFFFFFF)
            t = t Xor polynomial
          Else
            t = Convert.ToInt32(((t And &HFFFFFFFE) \ 2L) And &H7FFFFFFF)
          End If
        Next j
        v(i) = t
      Next
      Return v
    End Function
  End Class

  <Serializable()>
  Public NotInheritable Class StorageException
    Inherits Exception

    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub
    ''' <summary>
    ''' Deserialisation constructor, used when the exception is rebuilt from serialized data.
    ''' </summary>
    Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
  End Class

  ''' <summary>
  ''' Counts how often each value is recorded and updates the most frequent value on every Record,
  ''' so GetMode needs no scan.
  ''' </summary>
  Friend NotInheritable Class FrequencyTracker

    Private ReadOnly _counts As New PartitionedDictionary(Of Long, Long)
    Private _modeValue As Long = 0
    Private _modeCount As Long = 0

    Private ReadOnly _name As String = String.Empty

    Private _total As Long = 0

    Public Sub New()
    End Sub
    Public Sub New(ByVal name As String)
      _name = name
    End Sub

    Friend Function GetTotal() As Long
      Return _total
    End Function
    ''' <summary>
    ''' A value becomes the mode only when its count strictly exceeds the current best, so ties keep
    ''' the earlier value: 5, 7, 7 gives mode 7 with count 2, while 5, 7 keeps 5.
    ''' </summary>
    Friend Sub Record(ByVal value As Long)
      Dim cnt As Long = 0
      If _counts.TryGetValue(value, cnt) = False Then cnt = 0
      cnt += 1
      If cnt > _modeCount Then
        _modeCount = cnt
        _modeValue = value
      End If
      _counts(value) = cnt
      _total += 1
    End Sub
    ''' <summary>
    ''' Scans for the highest count held by a value other than the mode, then logs the name, the
    ''' mode and its count, the runner-up and its count, and the total.
    ''' </summary>
    Friend Sub Report(ByVal compact As Boolean)
      Dim secondval As Long = 0
      Dim secondcnt As Long = 0
      For Each kvp In _counts
        If kvp.Key <> _modeValue AndAlso kvp.Value > secondcnt Then
          secondval = kvp.Key
          secondcnt = kvp.Value
        End If
      Next
      If compact Then
        DiagnosticLogger.LogMessage("{0} - Max: {1}: {2}; 2nd: {3}: {4}; Total: {5}", _name, _modeValue, _modeCount, secondval, secondcnt, GetTotal(), Nothing, Nothing, Nothing, Nothing)
      Else
        DiagnosticLogger.LogMessage("{0} - Max: {1}: {2}; 2nd: {3}: {4}; Total: {5}", _name, _modeValue, _modeCount, secondval, secondcnt, GetTotal(), Nothing, Nothing, Nothing, Nothing)
      End If
    End Sub

    Friend Function GetMode() As Long
      Return _modeValue
    End Function
  End Class

  <Serializable()>
  Public NotInheritable Class UnsupportedPlatformException
    Inherits Exception

    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
  End Class

  <Serializable()>
  Public NotInheritable Class LoadStateException
    Inherits Exception

    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
  End Class

  Friend Enum LoadState
    Inactive = 0
    Standard = 1
    Load1 = 2
    Load2 = 3
  End Enum

  Friend Delegate Sub Callback()
End Module
