Imports System.Runtime.InteropServices

''' <summary>
''' LZ4 block decoding through liblz4, and the status that the block decoders return.
''' </summary>
Friend NotInheritable Class NativeLz4

    Friend Enum Lz4Status
        Ok
        InputOverrun
        Corrupt
    End Enum

    <DllImport("lz4", EntryPoint:="LZ4_decompress_safe", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function Lz4DecompressSafe(source As IntPtr, dest As IntPtr, compressedSize As Integer, destCapacity As Integer) As Integer
    End Function

    ''' <summary>
    ''' Decodes the sourceLength bytes at sourcePos into dest from destPos on, and moves both
    ''' positions past what was used and written.
    ''' </summary>
    Friend Shared Function Decompress(source As Byte(), dest As Byte(), ByRef sourcePos As Integer, ByRef destPos As Integer, sourceLength As Integer) As Lz4Status
        If sourcePos + sourceLength > source.Length Then Return Lz4Status.InputOverrun

        Dim pinnedSource As GCHandle = GCHandle.Alloc(source, GCHandleType.Pinned)
        Dim pinnedDest As GCHandle = GCHandle.Alloc(dest, GCHandleType.Pinned)
        Dim written As Integer
        Try
            written = Lz4DecompressSafe(IntPtr.Add(pinnedSource.AddrOfPinnedObject, sourcePos), IntPtr.Add(pinnedDest.AddrOfPinnedObject, destPos), sourceLength, dest.Length - destPos)
        Finally
            pinnedSource.Free()
            pinnedDest.Free()
        End Try

        If written < 0 Then Return Lz4Status.Corrupt
        sourcePos += sourceLength
        destPos += written
        Return Lz4Status.Ok
    End Function

End Class
