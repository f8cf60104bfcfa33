''' <summary>
''' Decodes one compressed block into dest using the decoder for its compression type, and returns
''' how many bytes it reports as written. Uncompressed blocks are copied. LZ4 and ZLE go to native
''' entry points, LZJB goes to LzDecompressor, all nine gzip levels share the managed Deflate path,
''' and ZSTD goes to ZstdNative. An unrecognised type, or a Deflate stream that throws, leaves dest
''' zeroed and returns 0. roundedDestLen caps the output in most branches.
''' </summary>
Friend Module Decompressor
    ' Returns the number of bytes decompressed.
    Friend Function Decompress(compressAlg As Catalog.CompressionType, buf As Byte(), dest As Byte(), roundedDestLen As Integer) As Long
        Select Case compressAlg

            Case Catalog.CompressionType.ZIO_COMPRESS_OFF
                ' The copy takes the smallest of the three limits. For example, buf 4096, dest
                ' 8192 and roundedDestLen 6144 copy 4096 bytes.
                Dim roundedCopyLen = Math.Min(Math.Min(buf.Length, dest.Length), roundedDestLen)
                Array.Copy(buf, dest, roundedCopyLen)
                Return roundedCopyLen

            Case Catalog.CompressionType.ZIO_COMPRESS_LZ4
                If buf.Length < 4 Then
                    Return 0
                End If
                ' The first four bytes hold the compressed length in big-endian order, so header
                ' bytes 00 00 01 00 give 256.
                Dim compressedSize As Long = CUInt(buf(0)) << 24 Or CUInt(buf(1)) << 16 Or CUInt(buf(2)) << 8 Or CUInt(buf(3))
                If compressedSize = 0 Then
                    Return 0
                Else
                    ' The length is clamped to the bytes after the header. A header claiming 5000
                    ' in a 4100-byte buf becomes 4096.
                    compressedSize = Math.Min(compressedSize, buf.Length - 4)
                    ' srcPos starts past the 4-byte header. Both positions go by reference, and
                    ' the native decoder advances destPos, so its final value is the byte count
                    ' returned below.
                    Dim srcPos As Integer = 4
                    Dim destPos As Integer = 0
                    Dim status As NativeLz4.Lz4Status
                    Select Case PlatformFiles._platform
                        Case PlatformFiles.PlatformKind.Windows
                            status = CType(NativeMethods.Lz4Decompress(buf, dest, srcPos, destPos, CInt(compressedSize), dest.Length), NativeLz4.Lz4Status)
                        Case PlatformFiles.PlatformKind.Linux
                            status = NativeLz4.Decompress(buf, dest, srcPos, destPos, CInt(compressedSize))
                        Case Else
                            Throw New Utilities.UnsupportedPlatformException()
                    End Select
                    Return destPos
                End If

            Case Catalog.CompressionType.ZIO_COMPRESS_LZJB
                LzDecompressor.Decompress(buf, 0, dest, buf.Length, roundedDestLen)
                ' This branch reports roundedDestLen, not a count produced by the decoder.
                Return roundedDestLen

            Case Catalog.CompressionType.ZIO_COMPRESS_ZLE
                ' ZleDecompress takes roundedDestLen as its output bound, so that bound has to fit in dest.
                Trace.Assert(roundedDestLen <= dest.Length)
                NativeMethods.ZleDecompress(buf, dest, buf.Length, roundedDestLen)
                Return roundedDestLen

            Case Catalog.CompressionType.ZIO_COMPRESS_GZIP_1,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_2,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_3,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_4,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_5,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_6,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_7,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_8,
                 Catalog.CompressionType.ZIO_COMPRESS_GZIP_9
                ' The 0 lands in DecompressDeflate's s_len, which that method uses as a start
                ' offset rather than a length.
                Return DecompressDeflate(buf, 0, dest, roundedDestLen)

            Case Catalog.CompressionType.ZIO_COMPRESS_ZSTD
                Return ZstdNative.DecompressFrame(buf, 0, dest, roundedDestLen)

            Case Else
                Array.Clear(dest, 0, dest.Length)
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Checks the two-byte header at src(0) with Catalog.GzipSupported, then inflates the raw
    ''' deflate data that follows into a buffer, keeping at most d_len bytes. It copies that prefix
    ''' into dest and returns its length. Any exception, including a src shorter than two bytes,
    ''' zeroes dest and returns 0.
    ''' </summary>
    Friend Function DecompressDeflate(ByVal src As Byte(), ByVal s_len As Integer, ByVal dest As Byte(), ByVal d_len As Integer) As Integer
        Dim result As Integer
        Try
            Dim zlibHeader As UInt16 = BitConverter.ToUInt16(src, 0)
            If Not Catalog.GzipSupported(CInt(zlibHeader)) Then
                Array.Clear(dest, 0, dest.Length)
                Return 0
            End If
            Dim rv As Integer = 0
            Using dstream = New IO.MemoryStream(src, False),
                 outputStream = New IO.MemoryStream()
                ' DeflateStream expects raw deflate data with no header, so the two header bytes
                ' after s_len are skipped before reading starts.
                dstream.Seek(s_len + 2, IO.SeekOrigin.Begin)
                Using ioStream = New IO.Compression.DeflateStream(dstream, IO.Compression.CompressionMode.Decompress)
                    ' In VB the bound is the last index, so this buffer holds 4097 bytes.
                    Dim arr(4096) As Byte
                    Do
                        Dim ic As Integer = ioStream.Read(arr, 0, arr.Length)
                        If ic = 0 Then Exit Do
                        rv += ic
                        ' A chunk that takes the total past d_len is written only up to d_len,
                        ' so outputStream holds at most d_len bytes.
                        If rv > d_len Then
                            ' Only the part of the chunk that fits is kept. With d_len 6000 and
                            ' two full reads, rv reaches 8194 and ic - 2194 = 1903 bytes are
                            ' written, for a total of 6000.
                            outputStream.Write(arr, 0, ic - (rv - d_len))
                            Exit Do
                        End If
                        outputStream.Write(arr, 0, ic)
                    Loop
                    ' GetBuffer returns the stream's backing array, which can be longer than the
                    ' data, so the copy is bounded by Length rather than by buff.Length.
                    Dim buff = outputStream.GetBuffer()
                    result = CInt(Math.Min(outputStream.Length, d_len))
                    Array.Copy(buff, 0, dest, 0, result)
                End Using
            End Using
        Catch
            ' Callers that read dest after a failure see zeros, not partial output.
            Array.Clear(dest, 0, dest.Length)
            result = 0
        End Try
        Return result
    End Function

End Module
