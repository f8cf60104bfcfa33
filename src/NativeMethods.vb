' Declares P/Invoke bindings to the C runtime and to a library named "Native", plus wrappers that
' choose the C runtime by platform. Compare and the Fill wrappers read PlatformFiles._platform on
' every call: msvcrt.dll serves Windows, libc serves Linux where a binding exists, and any other
' platform raises UnsupportedPlatformException. The Native bindings cover checksums, streaming and
' one-shot hashes, AES modes, HKDF and block decompression. Managed arrays are handed over for the
' duration of each call, and ByRef parameters carry values back into the caller's variables. Every
' offset and length given must fit inside the arrays passed.
Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' This overload works on unmanaged memory. count is an IntPtr so it matches the width of
    ''' size_t in both 32-bit and 64-bit processes.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmpWindows(ptr1 As IntPtr, ptr2 As IntPtr, count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Byte arrays are blittable, so the marshaler pins them and memcmp reads the managed memory in
    ''' place.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmpWindows(<[In], Out> buf1 As Byte(), <[In], Out> buf2 As Byte(), count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' These are the libc counterparts of the two Windows overloads; Compare picks them on Linux.
    ''' </summary>
    <DllImport("libc", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmpLinux(ptr1 As IntPtr, ptr2 As IntPtr, count As IntPtr) As Integer
    End Function

    <DllImport("libc", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmpLinux(<[In], Out> buf1 As Byte(), <[In], Out> buf2 As Byte(), count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' memset takes a byte count, and value is one byte repeated across dest, whatever the element
    ''' type. The Booleans go as one byte each, and the filled array comes back to the caller.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetBools(<[In], Out, MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.U1)> dest As Boolean(), value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' memset counts bytes, not elements, so filling n Integers needs count = 4 * n. Each element
    ''' becomes the byte repeated four times: value 1 gives 16843009, and value 255 gives -1.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetInts(dest As Integer(), value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Each Long spans 8 bytes, so count = 8 * n, with the same byte repetition as MemSetInts.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetLongs(dest As Long(), value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' One byte per element, so count equals the element count. memset keeps only the low byte of
    ''' value, so 511 writes 255.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetBytes(dest As Byte(), value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' This is the Linux binding FillBytes uses.
    ''' </summary>
    <DllImport("libc", EntryPoint:="memset")>
    Friend Shared Function MemSetBytesLibc(dest As Byte(), value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The caller must guarantee that count writable bytes exist at dest. MemSetNativeAlt binds the
    ''' same function with the same signature.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetNative(dest As IntPtr, value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSetNativeAlt(dest As IntPtr, value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Reads length bytes from data(0) and returns one 64-bit result.
    ''' </summary>
    <DllImport("Native", EntryPoint:="fl4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Fl4(data As Byte(), length As Integer) As ULong
    End Function

    ''' <summary>
    ''' The six accumulators go by reference, so the native side updates the caller's variables.
    ''' Input starts at data(0).
    ''' </summary>
    <DllImport("Native", EntryPoint:="fl4f", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Fletcher4Folded(data As Byte(), length As Integer, ByRef acc0 As ULong, ByRef acc1 As ULong, ByRef acc2 As ULong, ByRef acc3 As ULong, ByRef acc4 As ULong, ByRef acc5 As ULong)
    End Sub

    ''' <summary>
    ''' Unlike Fletcher4Folded, this starts at data(offset), so offset + length must stay within data.
    ''' </summary>
    <DllImport("Native", EntryPoint:="fl4fp", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Fl4fp(data As Byte(), offset As Integer, length As Integer, ByRef acc0 As ULong, ByRef acc1 As ULong, ByRef acc2 As ULong, ByRef acc3 As ULong, ByRef acc4 As ULong, ByRef acc5 As ULong)
    End Sub

    ''' <summary>
    ''' These one-shot calls hash data(offset) onward for length bytes and return a single 64-bit
    ''' value rather than a digest array.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256All")>
    Friend Shared Function SHA256All(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    <DllImport("Native", EntryPoint:="SHA512All")>
    Friend Shared Function SHA512All(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    ''' <summary>
    ''' The context array carries the running state. Call Init first, then Update any number of
    ''' times, then Final to write the digest, passing the same context array to all three.
    ''' </summary>
    <DllImport("Native", EntryPoint:="MD5Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub MD5Init(context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="MD5Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub MD5Update(context As Byte(), data As Byte(), length As UInteger)
    End Sub

    <DllImport("Native", EntryPoint:="MD5Final", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub MD5Final(digest As Byte(), context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA1Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA1Init(context As Byte())
    End Sub

    ''' <summary>
    ''' Unlike the SHA-256 and SHA-512 updates, this one has no offset, so hashing always starts at
    ''' data(0).
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA1Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA1Update(context As Byte(), data As Byte(), length As UInteger)
    End Sub

    <DllImport("Native", EntryPoint:="SHA1Final", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA1Final(digest As Byte(), context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA256Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA256Init(context As Byte())
    End Sub

    ''' <summary>
    ''' The offset lets a slice of a larger array be hashed without copying it out first.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA256Update(context As Byte(), data As Byte(), offset As UInteger, length As UInteger)
    End Sub

    <DllImport("Native", EntryPoint:="SHA256Final", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA256Final(digest As Byte(), context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA512Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA512Init(context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA512Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA512Update(context As Byte(), data As Byte(), offset As UInteger, length As UInteger)
    End Sub

    <DllImport("Native", EntryPoint:="SHA512Final", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub SHA512Final(digest As Byte(), context As Byte())
    End Sub

    ''' <summary>
    ''' The native side reports its context size, and the caller allocates the context array with it
    ''' before calling AesInit.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesContextSize")>
    Friend Shared Function AesContextSize() As Integer
    End Function

    ''' <summary>
    ''' A Boolean is marshaled here with the default four-byte BOOL layout.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesInit")>
    Friend Shared Sub AesInit(context As Byte(), forEncryption As Boolean, key As Byte(), keyLength As Integer)
    End Sub

    ''' <summary>
    ''' The GCM context is sized the same way as the AES one. Init, ProcessBytes and DoFinal each
    ''' take the GCM context together with an AES context, so the same pair must pass through the
    ''' whole sequence.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesGcmContextSize")>
    Friend Shared Function AesGcmContextSize() As Integer
    End Function

    <DllImport("Native", EntryPoint:="AesGcmInit")>
    Friend Shared Sub AesGcmInit(context As Byte(), aesContext As Byte(), nonce As Byte(), nonceLength As Integer, associatedText As Byte(), key As Byte(), macSize As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="AesGcmProcessBytes")>
    Friend Shared Function AesGcmProcessBytes(context As Byte(), aesContext As Byte(), input As Byte(), inputOffset As Integer, length As Integer, output As Byte(), outputOffset As Integer) As Integer
    End Function

    ''' <summary>
    ''' DoFinal comes after all ProcessBytes calls for a message and writes from
    ''' output(outputOffset).
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesGcmDoFinal")>
    Friend Shared Function AesGcmDoFinal(context As Byte(), aesContext As Byte(), output As Byte(), outputOffset As Integer) As Integer
    End Function

    ''' <summary>
    ''' CCM runs as a single call with no context: key, nonce, associated text, input and mac all
    ''' arrive together, and the result goes into output.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesCcmDecrypt")>
    Friend Shared Function AesCcmDecrypt(key As Byte(), nonce As Byte(), nonceLength As Integer, associatedText As Byte(), input As Byte(), inputLength As Integer, output As Byte(), macSize As Integer, mac As Byte()) As Integer
    End Function

    <DllImport("Native", EntryPoint:="AesUsesHardware")>
    Friend Shared Function AesUsesHardware() As Integer
    End Function

    ''' <summary>
    ''' XTS uses two keys of keyLength. sector is the tweak, so decrypting a sector under the wrong
    ''' number gives different plaintext.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesXtsDecryptSector")>
    Friend Shared Sub AesXtsDecryptSector(keyLength As Integer, input As Byte(), inputOffset As Integer, output As Byte(), outputOffset As Integer, key1 As Byte(), key2 As Byte(), sector As ULong)
    End Sub

    ''' <summary>
    ''' Writes outputLength bytes into output starting at outputOffset.
    ''' </summary>
    <DllImport("Native", EntryPoint:="HkdfSha512GenerateBytes")>
    Friend Shared Function HkdfSha512GenerateBytes(key As Byte(), keyLength As Integer, salt As Byte(), saltLength As Integer, output As Byte(), outputOffset As Integer, outputLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Both take a salt with the data and return two 64-bit words by reference; Skein2 also returns
    ''' a ULong.
    ''' </summary>
    <DllImport("Native", EntryPoint:="Edonr2")>
    Friend Shared Sub Edonr2(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="Skein2")>
    Friend Shared Function Skein2(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong) As ULong
    End Function

    ''' <summary>
    ''' Positions go by reference so the native decoder advances them; Decompressor reads destPos
    ''' afterwards as the output size. sourceLength and destLength bound reading and writing.
    ''' </summary>
    <DllImport("Native", EntryPoint:="dd4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Lz4Decompress(source As Byte(), dest As Byte(), ByRef sourcePos As Integer, ByRef destPos As Integer, sourceLength As Integer, destLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' This overload binds the same entry point but reads the source from unmanaged memory.
    ''' </summary>
    <DllImport("Native", EntryPoint:="dd4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Lz4Decompress(source As IntPtr, dest As Byte(), ByRef sourcePos As Integer, ByRef destPos As Integer, sourceLength As Integer, destLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Decompressor uses this array overload. The overload below takes pointers for both buffers.
    ''' </summary>
    <DllImport("Native", EntryPoint:="dd3", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function ZleDecompress(source As Byte(), dest As Byte(), sourceLength As Integer, destLength As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="dd3", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function ZleDecompress(source As IntPtr, dest As IntPtr, sourceLength As Integer, destLength As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="irec", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Irec(source As Byte(), dest As Byte(), value1 As Integer, value2 As Integer, value3 As Integer)
    End Sub

    ''' <summary>
    ''' One-shot hash of data(offset) for length bytes, returned as two 64-bit halves that together
    ''' match MD5's 128-bit digest.
    ''' </summary>
    <DllImport("Native", EntryPoint:="MD5Calc", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub MD5Calc(data As Byte(), offset As Integer, length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    ''' <summary>
    ''' Clears length bytes starting at data(offset).
    ''' </summary>
    <DllImport("Native", EntryPoint:="zerofill", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub ZeroFill(data As Byte(), offset As Integer, length As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="r_x", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub RX(source As Byte(), dest As Byte(), value1 As Integer, value2 As Integer, value3 As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="r_e", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function RE(data As Byte(), offset As Integer, length As Integer) As Double
    End Function

    ''' <summary>
    ''' Returns memcmp's sign: negative, zero or positive according to the first differing byte.
    ''' Comparing 0x10 against 0x20 there gives a negative result.
    ''' </summary>
    Friend Shared Function Compare(ptr1 As IntPtr, ptr2 As IntPtr, count As IntPtr) As Integer
        Dim result As Integer
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemCmpWindows(ptr1, ptr2, count)
            Case PlatformFiles.PlatformKind.Linux
                result = MemCmpLinux(ptr1, ptr2, count)
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Array form of Compare, with the same platform dispatch and the same result convention.
    ''' </summary>
    Friend Shared Function Compare(buf1 As Byte(), buf2 As Byte(), count As IntPtr) As Integer
        Dim result As Integer
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemCmpWindows(buf1, buf2, count)
            Case PlatformFiles.PlatformKind.Linux
                result = MemCmpLinux(buf1, buf2, count)
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

    ''' <summary>
    ''' With one-byte Booleans, the byte count memset takes equals the element count.
    ''' </summary>
    Friend Shared Function FillBools(dest As Boolean(), value As Integer, count As Integer) As IntPtr
        Dim result As IntPtr
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemSetBools(dest, value, count)
            Case PlatformFiles.PlatformKind.Linux
                Throw New NotImplementedException()
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

    ''' <summary>
    ''' count is in bytes and value is repeated per byte, as described for MemSetInts.
    ''' </summary>
    Friend Shared Function FillInts(dest As Integer(), value As Integer, count As Integer) As IntPtr
        Dim result As IntPtr
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemSetInts(dest, value, count)
            Case PlatformFiles.PlatformKind.Linux
                Throw New NotImplementedException()
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

    Friend Shared Function FillLongs(dest As Long(), value As Integer, count As Integer) As IntPtr
        Dim result As IntPtr
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemSetLongs(dest, value, count)
            Case PlatformFiles.PlatformKind.Linux
                Throw New NotImplementedException()
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

    ''' <summary>
    ''' FillBytes routes Linux to MemSetBytesLibc rather than throwing.
    ''' </summary>
    Friend Shared Function FillBytes(dest As Byte(), value As Integer, count As Integer) As IntPtr
        Dim result As IntPtr
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                result = MemSetBytes(dest, value, count)
            Case PlatformFiles.PlatformKind.Linux
                result = MemSetBytesLibc(dest, value, count)
            Case Else
                Throw New Utilities.UnsupportedPlatformException()
        End Select
        Return result
    End Function

End Class
