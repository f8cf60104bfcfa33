Imports System.IO.Compression
Imports System.Runtime.InteropServices

''' <summary>
''' Block pointers, checksums and decompression: BlockPointer.Decode on the shared pool image
''' (tests/data/pool.img.gz, made with zfs-fuse), the read path PrepareRead / TryReadFromCache with
''' Dnode.Validate, and Decompressor for every method it offers.
''' </summary>
Public Class BlocksTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "blocks-tests-" & Guid.NewGuid().ToString("N"))
    Private disk As DiskImage

    <DllImport("liblz4.so.1", EntryPoint:="LZ4_compress_default")>
    Private Shared Function Lz4Compress(source As Byte(), dest As Byte(), sourceSize As Integer, destCapacity As Integer) As Integer
    End Function

    <DllImport("libzstd.so.1", EntryPoint:="ZSTD_compress")>
    Private Shared Function ZstdCompress(dest As Byte(), destCapacity As UIntPtr, source As Byte(), sourceSize As UIntPtr, level As Integer) As UIntPtr
    End Function

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If disk IsNot Nothing Then disk.Unmount()
        Catalog.PoolDisks.Clear()
        Catalog.DiskDataOffsets = New Long() {}
        Catalog.Devices.Clear()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' The pool image, unpacked into the test's folder.
    ''' </summary>
    Private Shared Function PackedPool() As GZipStream
        Dim packed As String = Path.Combine(Path.GetDirectoryName(GetType(BlocksTests).Assembly.Location), "..", "..", "..", "data", "pool.img.gz")
        Return New GZipStream(IO.File.OpenRead(packed), CompressionMode.Decompress)
    End Function

    Private Function PoolImage() As String
        Dim image As String = Path.Combine(folder, "pool.img")
        Using source As GZipStream = PackedPool(), target As FileStream = IO.File.Create(image)
            source.CopyTo(target)
        End Using
        Return image
    End Function

    ''' <summary>
    ''' The text of `seq 1 last`, cut to length bytes.
    ''' </summary>
    Private Shared Function Seq(last As Integer, length As Integer) As Byte()
        Dim text As New System.Text.StringBuilder
        For n As Integer = 1 To last
            text.Append(n).Append(ChrW(10))
        Next
        Return System.Text.Encoding.ASCII.GetBytes(text.ToString().Substring(0, length))
    End Function

    Private Shared Function Head(data As Byte(), length As Integer) As Byte()
        Dim part(length - 1) As Byte
        Array.Copy(data, part, length)
        Return part
    End Function

    <Fact>
    Public Sub RootPointerOfThePoolDecodesToWhatZdbPrints()
        Dim label(1023) As Byte
        Using source As GZipStream = PackedPool()
            ' The active uberblock (txg 26) is slot 26 of the first label's ring: 128 KiB + 26 KiB.
            Dim skip(&H26800 - 1) As Byte
            Dim got As Integer = 0
            Do While got < skip.Length
                got += source.Read(skip, got, skip.Length - got)
            Loop
            got = 0
            Do While got < label.Length
                got += source.Read(label, got, label.Length - got)
            Loop
        End Using

        ' The root pointer sits 40 bytes into the uberblock.
        Dim pointer As BlockPointer = BlockPointer.Decode(label, 40, True)

        ' From `zdb -e -p <dir> -uuu testpool`:
        ' rootbp = DVA[0]=<0:84a00:200> DVA[1]=<0:c04a00:200> DVA[2]=<0:1784a00:200> [L0 DMU objset]
        '   fletcher4 lzjb LE contiguous unique triple size=800L/200P birth=26L/26P fill=31
        '   cksum=129bf7c255:6e7ade2fbb7:15256243afce1:2c821e72f91bf0
        Assert.Equal("0:84a00:200", pointer.GetAddress(0).ToString())
        Assert.Equal("0:c04a00:200", pointer.GetAddress(1).ToString())
        Assert.Equal("0:1784a00:200", pointer.GetAddress(2).ToString())
        Assert.False(pointer.GetAddress(0).IsGang)
        Assert.Equal(0, pointer.Level)
        Assert.Equal(11, CInt(pointer.ObjectType))
        Assert.Equal(ChildWriter.CompressionKind.ZIO_CHECKSUM_FLETCHER_4, pointer.ChecksumMethod)
        Assert.Equal(Catalog.CompressionType.ZIO_COMPRESS_LZJB, pointer.CompressionMethod)
        ' The program's decompressed size is zdb's L, its stored size zdb's P.
        Assert.Equal(&H800L, pointer.GetDecompressedSize())
        Assert.Equal(&H200L, pointer.GetStoredSize())
        ' BirthTxg holds the birth txg (the scanner reads it as such).
        Assert.Equal(26UL, pointer.BirthTxg)
        Assert.Equal(New UInt64() {&H129BF7C255UL, &H6E7ADE2FBB7UL, &H15256243AFCE1UL, &H2C821E72F91BF0UL}, pointer.DataChecksum)
        Assert.Equal(Catalog.DataSecurity.Plain, pointer.Security)
        Assert.False(pointer.IsEmbedded OrElse pointer.IsHole())
    End Sub

    ''' <summary>
    ''' The first data block of testpool/lz/lines.txt (lzjb) and testpool/comp/numbers.txt (gzip),
    ''' found through their file's level-1 block, read and checked the way the program reads blocks.
    ''' </summary>
    <Theory>
    <InlineData(&H45600, "0:2be00:13800", 3, 30000)> ' lzjb
    <InlineData(&H5CE00, "0:47c00:ca00", 10, 40000)> ' gzip-6
    Public Sub FileBlockOfThePoolReadsBackAndValidates(indirectOffset As Integer, firstAddress As String, method As Integer, last As Integer)
        disk = FillPattern.OpenDiskImage(PoolImage(), DiskImage.EntryType.None)
        Catalog.PoolDisks.Add(disk)
        Catalog.DiskDataOffsets = New Long() {4194304L}
        Dim device As New Catalog.Dnode(Catalog.VdevKind.Simple, 1, 512)
        device.ChildDisks(0) = 0
        Catalog.Devices(0) = device

        ' The level-1 block (zdb -ddddd: "0 L1 0:<indirectOffset>:400 4000L/400P"), lzjb like all
        ' metadata of this pool version.
        Dim raw(&H3FF) As Byte
        Assert.True(disk.ReadSectors(4194304L + indirectOffset, raw, raw.Length, 0, 0))
        Dim indirect(&H3FFF) As Byte
        Assert.Equal(CLng(indirect.Length), Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_LZJB, raw, indirect, indirect.Length))

        ' Its first pointer is zdb's "0 L0 <firstAddress> 20000L/...P".
        Dim pointer As BlockPointer = BlockPointer.Decode(indirect, 0, True)
        Assert.Equal(firstAddress, pointer.GetAddress(0).ToString())
        Assert.Equal(CType(method, Catalog.CompressionType), pointer.CompressionMethod)
        Assert.Equal(&H20000L, pointer.GetDecompressedSize())

        Dim block As Catalog.BlockChecksum = pointer.PrepareRead()
        disk.ProcessQueuedReads()
        Try
            Assert.True(BlockPointer.TryReadFromCache(block, 0))
            Assert.Equal(Seq(last, &H20000), Head(block.Data, &H20000))

            Assert.True(device.Validate(block, 0))
            block.RawData(100) = CByte(block.RawData(100) Xor 1)
            Assert.False(device.Validate(block, 0))
            Assert.False(BlockPointer.TryReadFromCache(block, 0))
        Finally
            Catalog.ReleaseResidual(block)
        End Try
    End Sub

    ''' <summary>
    ''' Fletcher-2 and SHA-256 (fletcher-4 is the pool's own, above), and the folded form of a
    ''' pointer with a MAC, where only words 0 and 1 count.
    ''' </summary>
    <Theory>
    <InlineData(6, 0, 4UL, 6UL, 5UL, 8UL)> ' fletcher-2
    <InlineData(8, 0, &H73E200E2B048C86DUL, &H4E8C86B86BF62BBDUL, &HA84C7384E34E250BUL, &H1AA30AB29D234A4UL)> ' sha-256
    <InlineData(6, &H20, 4UL Xor 5UL, 6UL Xor 8UL, 12345UL, 67890UL)> ' fletcher-2, folded
    Public Sub ValidateChecksTheBlockAgainstItsPointer(kind As Integer, levelByte As Integer, w0 As UInt64, w1 As UInt64, w2 As UInt64, w3 As UInt64)
        ' Four little-endian words 1, 2, 3, 4: fletcher-2 sums 1+3, 2+4, 1+(1+3), 2+(2+4). The
        ' SHA-256 words are `sha256sum` of the same 32 bytes.
        Dim data(31) As Byte
        For index As Integer = 0 To 3
            BitConverter.GetBytes(CULng(index + 1)).CopyTo(data, index * 8)
        Next
        Dim record(127) As Byte
        BitConverter.GetBytes(1UL).CopyTo(record, 0)
        BitConverter.GetBytes(2UL << 32 Or CULng(kind) << 40 Or 19UL << 48 Or CULng(levelByte) << 56).CopyTo(record, &H30)
        BitConverter.GetBytes(w0).CopyTo(record, &H60)
        BitConverter.GetBytes(w1).CopyTo(record, &H68)
        BitConverter.GetBytes(w2).CopyTo(record, &H70)
        BitConverter.GetBytes(w3).CopyTo(record, &H78)
        Dim block As Catalog.BlockChecksum = Catalog.NewBlock(BlockPointer.Decode(record, 0, True))
        block.RawData = data
        Dim device As New Catalog.Dnode(Catalog.VdevKind.Simple, 1, 512)

        Assert.True(device.Validate(block, 0))
        data(9) = CByte(data(9) Xor &H10)
        Assert.False(device.Validate(block, 0))
    End Sub

    ''' <summary>
    ''' Off, LZ4, zstd and ZLE (lzjb and gzip come from the pool above), each in the framing the
    ''' program reads: LZ4 after a 4-byte big-endian length, zstd as a magicless frame after an
    ''' 8-byte header (big-endian length, level, 24-bit library version).
    ''' </summary>
    <Fact>
    Public Sub EveryMethodGivesBackTheOriginalBytes()
        Dim plain As Byte() = Seq(3000, 8192)
        Dim dest(8191) As Byte

        Assert.Equal(8192L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_OFF, plain, dest, 8192))
        Assert.Equal(plain, dest)

        Array.Clear(dest, 0, dest.Length)
        Assert.Equal(8192L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_LZ4, Lz4Block(plain), dest, 8192))
        Assert.Equal(plain, dest)

        Array.Clear(dest, 0, dest.Length)
        Assert.Equal(8192L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_ZSTD, ZstdBlock(plain), dest, 8192))
        Assert.Equal(plain, dest)

        ' ZLE: a byte n below 64 is followed by n+1 literal bytes; n from 64 on stands for n-63 zeros.
        Dim zle As Byte() = {2, 65, 66, 67, 64 + 9, 0, 68}
        Dim zleDest(13) As Byte
        Assert.Equal(14L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_ZLE, zle, zleDest, 14))
        Assert.Equal(New Byte() {65, 66, 67, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 68}, zleDest)
    End Sub

    ''' <summary>
    ''' A gzip block asked for fewer bytes than it holds gives exactly those (its stream is read 4097
    ''' bytes at a time), and an lzjb block whose last literal fills the output with its last byte
    ''' decodes as whole.
    ''' </summary>
    <Fact>
    Public Sub DecodingStopsExactlyAtTheSizeAskedFor()
        Dim plain As Byte() = Seq(3000, 8192)
        Dim dest(8191) As Byte
        Dim zlib As New MemoryStream()
        zlib.WriteByte(&H78)
        zlib.WriteByte(&H9C)
        Using deflate As New DeflateStream(zlib, CompressionMode.Compress, True)
            deflate.Write(plain, 0, plain.Length)
        End Using
        Assert.Equal(5000L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_GZIP_6, zlib.ToArray(), dest, 5000))
        Assert.Equal(plain.Take(5000), dest.Take(5000))

        ' A control byte of eight literal flags, then the eight literals.
        Dim lzjb As Byte() = {0, 65, 66, 67, 68, 69, 70, 71, 72}
        Dim lzDest(7) As Byte
        Assert.Equal(NativeLz4.Lz4Status.Ok, LzDecompressor.Decompress(lzjb, 0, lzDest, lzjb.Length, lzDest.Length))
        Assert.Equal(lzjb.Skip(1), lzDest)
    End Sub

    ''' <summary>
    ''' What each decoder reports for a block it cannot decode: LZ4 no bytes, zstd -1 for a header
    ''' it refuses (an unknown library version, a length of 2 GiB or more) and the library's
    ''' (negative) error code for a broken frame, gzip 0 with dest cleared for a stream without a
    ''' zlib header, and an unknown method 0 with dest cleared.
    ''' </summary>
    <Fact>
    Public Sub CorruptBlocksAreReportedAsEachDecoderSays()
        Dim plain As Byte() = Seq(3000, 8192)
        Dim dest(8191) As Byte

        ' An LZ4 block cut in half (its length says half the bytes) ends inside a sequence.
        Dim lz4 As Byte() = Lz4Block(plain)
        Dim cut As Integer = (lz4.Length - 4) \ 2
        lz4(2) = CByte(cut >> 8)
        lz4(3) = CByte(cut And 255)
        Assert.Equal(0L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_LZ4, lz4, dest, 8192))

        Dim zstd As Byte() = ZstdBlock(plain)
        zstd(6) = 0
        zstd(7) = 0
        Assert.Equal(-1L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_ZSTD, zstd, dest, 8192))
        zstd = ZstdBlock(plain)
        zstd(0) = &H80
        Assert.Equal(-1L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_ZSTD, zstd, dest, 8192))
        zstd = ZstdBlock(plain)
        zstd(8) = 255
        zstd(9) = 255
        zstd(10) = 255
        Assert.True(Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_ZSTD, zstd, dest, 8192) < 0)

        dest(5) = 1
        Assert.Equal(0L, Decompressor.Decompress(Catalog.CompressionType.ZIO_COMPRESS_GZIP_6, plain, dest, 8192))
        Assert.Equal(New Byte(8191) {}, dest)

        dest(5) = 1
        Assert.Equal(0L, Decompressor.Decompress(CType(99, Catalog.CompressionType), plain, dest, 8192))
        Assert.Equal(New Byte(8191) {}, dest)
    End Sub

    Private Shared Function Lz4Block(plain As Byte()) As Byte()
        Dim body(plain.Length + 1024) As Byte
        Dim length As Integer = Lz4Compress(plain, body, plain.Length, body.Length)
        Dim block(length + 3) As Byte
        block(0) = CByte(length >> 24 And 255)
        block(1) = CByte(length >> 16 And 255)
        block(2) = CByte(length >> 8 And 255)
        block(3) = CByte(length And 255)
        Array.Copy(body, 0, block, 4, length)
        Return block
    End Function

    Private Shared Function ZstdBlock(plain As Byte()) As Byte()
        Dim frame(plain.Length + 1024) As Byte
        ' The frame without its 4-byte magic number is the magicless frame.
        Dim length As Integer = CInt(ZstdCompress(frame, New UIntPtr(CUInt(frame.Length)), plain, New UIntPtr(CUInt(plain.Length)), 3).ToUInt32()) - 4
        Dim block(length + 7) As Byte
        block(0) = CByte(length >> 24 And 255)
        block(1) = CByte(length >> 16 And 255)
        block(2) = CByte(length >> 8 And 255)
        block(3) = CByte(length And 255)
        ' Level 3, version 1.4.5 (10405).
        block(4) = 3
        block(5) = 0
        block(6) = &H28
        block(7) = &HA5
        Array.Copy(frame, 4, block, 8, length)
        Return block
    End Function

End Class
