' Declares entry points into the native zstd library for compression and decompression contexts,
' dictionaries, dictionary training and error queries, plus one managed helper. DecompressFrame
' reads an 8-byte header at ipos. The first four bytes hold a big-endian payload length, and the
' next four give a 24-bit value checked against a fixed range. It then creates and configures a
' decompression context under a shared lock, pins the input and decodes the payload into output.
' Header failures return -1 before any native call, and the context and pin are released in a
' Finally block on every path.
Imports System.Runtime.InteropServices

Friend NotInheritable Class ZstdNative
  <DllImport("zstd", EntryPoint:="ZSTD_estimateDCtxSize", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function ZstdEstimateDCtxSize() As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_DCtx_setFormat", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function ZstdDCtxSetFormat(p0 As IntPtr, p1 As Integer) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_DCtx_setParameter", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function ZstdDCtxSetParameter(p0 As IntPtr, p1 As Integer, p2 As Integer) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_decompress", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function ZstdDecompress(p0 As Byte(), p1 As UIntPtr, p2 As IntPtr, p3 As UIntPtr) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZDICT_trainFromBuffer", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZdictTrainFromBuffer(p0 As Byte(), p1 As UIntPtr, p2 As Byte(), p3 As UIntPtr(), p4 As UInteger) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZDICT_isError", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZdictIsError(p0 As UIntPtr) As UInteger
  End Function

  <DllImport("zstd", EntryPoint:="ZDICT_getErrorName", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZdictGetErrorName(p0 As UIntPtr) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_createCCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCreateCCtx() As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_freeCCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdFreeCCtx(p0 As IntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_createDCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCreateDCtx() As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_DCtx_reset", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdDCtxReset(p0 As IntPtr, p1 As Integer) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_freeDCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdFreeDCtx(p0 As IntPtr) As UIntPtr
  End Function

  ''' <summary>
  ''' Source and destination are raw pointers, so callers must pass pinned or unmanaged buffers that
  ''' stay valid for the call; the size result is a byte count or an error code that ZstdIsError
  ''' detects.
  ''' </summary>
  <DllImport("zstd", EntryPoint:="ZSTD_compressCCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCompressCCtx(p0 As IntPtr, p1 As IntPtr, p2 As UIntPtr, p3 As IntPtr, p4 As UIntPtr, p5 As Integer) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_decompressDCtx", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdDecompressDCtx(p0 As IntPtr, p1 As Byte(), p2 As UIntPtr, p3 As IntPtr, p4 As UIntPtr) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_createCDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCreateCDict(p0 As Byte(), p1 As UIntPtr, p2 As Integer) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_freeCDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdFreeCDict(p0 As IntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_compress_usingCDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCompressUsingCDict(p0 As IntPtr, p1 As IntPtr, p2 As UIntPtr, p3 As IntPtr, p4 As UIntPtr, p5 As IntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_createDDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCreateDDict(p0 As Byte(), p1 As UIntPtr) As IntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_freeDDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdFreeDDict(p0 As IntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_decompress_usingDDict", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdDecompressUsingDDict(p0 As IntPtr, p1 As IntPtr, p2 As UIntPtr, p3 As IntPtr, p4 As UIntPtr, p5 As IntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_getDecompressedSize", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdGetDecompressedSize(p0 As IntPtr, p1 As UIntPtr) As ULong
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_maxCLevel", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdMaxCLevel() As Integer
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_compressBound", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdCompressBound(p0 As UIntPtr) As UIntPtr
  End Function

  <DllImport("zstd", EntryPoint:="ZSTD_isError", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdIsError(p0 As UIntPtr) As UInteger
  End Function

  ''' <summary>
  ''' The result points to a native C string, not a managed one; read it with
  ''' Marshal.PtrToStringAnsi.
  ''' </summary>
  <DllImport("zstd", EntryPoint:="ZSTD_getErrorName", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function ZstdGetErrorName(p0 As UIntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' Serves only as the monitor for SyncLock; nothing is ever added to it.
  ''' </summary>
  Private Shared ContextLock As New List(Of IntPtr)

  Friend Shared Function DecompressFrame(input() As Byte, ipos As Integer, output() As Byte, declen As Integer) As Long
    ' The header is 8 bytes, so the payload starts at ipos + 8.
    Dim off As Integer = 8

    ' The whole header must be present before any of its bytes are read.
    If (ipos + off) > input.Length Then Return -1
    Dim complen As Integer
    Dim complen_24 As UInteger
    complen = CInt(input(ipos)) << 24 Or CInt(input(ipos + 1)) << 16 Or CInt(input(ipos + 2)) << 8 Or input(ipos + 3)
    ' The payload must fit after the header. Example: ipos 0 and complen 256 need at least 264
    ' bytes. A first byte of 80 or more gives a negative length, which no payload fits.
    If complen < 0 OrElse (CLng(complen) + 8 + ipos) > input.Length Then Return -1
    ' The mask keeps the low 24 bits, so the byte at ipos + 4 does not affect the value.
    complen_24 = (CUInt(input(ipos + 4)) << 24 Or CUInt(input(ipos + 5)) << 16 Or CUInt(input(ipos + 6)) << 8 Or input(ipos + 7)) And &HFFFFFFUI
    ' Integer division by 10000 must give 1, so the value must lie in 10000–19999; with the next
    ' check only 10000 through 10406 pass. Example: 10405 passes, 9999 gives 0 and fails.
    If (complen_24 \ 10000) <> 1 Then Return -1
    If complen_24 > 10406 Then Return -1

    Dim dctx As IntPtr
    ' Only context creation and setup are serialized; decompression runs outside the lock on this
    ' call's own context.
    SyncLock ContextLock
      dctx = ZstdCreateDCtx()
      ZstdDCtxReset(dctx, 3)
      ZstdDCtxSetFormat(dctx, 1)
    End SyncLock

    ' Pinning keeps the array from moving while native code reads it through inputPtr, which
    ' points at the payload start.
    Dim pinnedInput As GCHandle = GCHandle.Alloc(input, GCHandleType.Pinned)
    Dim inputPtr As IntPtr = IntPtr.Add(pinnedInput.AddrOfPinnedObject, off + ipos)

    Try
      ' Only the first declen bytes are cleared and offered as capacity, so declen must not exceed
      ' output.Length.
      Array.Clear(output, 0, declen)
      Return CLng(ZstdDecompressDCtx(dctx, output, CType(declen, UIntPtr), inputPtr, CType(complen, UIntPtr))) 'return the count of decoded bytes
    Finally
      ' These run on success and on exception, so the pin and the native context never outlive the
      ' call.
      pinnedInput.Free()
      ZstdFreeDCtx(dctx)
    End Try

  End Function
End Class
