''' <summary>
''' Expands a flag-byte LZ stream into destination, up to destinationLength bytes. Each flag bit,
''' read from least significant up, picks either one literal byte or a two-byte back-reference
''' copied from earlier output. Overruns, references before the start and any exception come back as
''' a status rather than being thrown.
''' </summary>
Module LzDecompressor
Private errorLogged As Boolean = False

Friend Function Decompress(source As Byte(), sourceOffset As Integer, destination As Byte(), sourceLength As Integer, destinationLength As Integer) As NativeLz4.Lz4Status
Try
Dim sourcePos As Integer = sourceOffset
Dim sourceEnd As Integer = sourceOffset + sourceLength
Dim destPos As Integer = 0
Dim matchLength As Integer
Dim copyMap As Integer = 0
' Starting at 128 makes the first shift reach 256, so a flag byte is read before the first token.
Dim copyMask As Integer = 128
Dim destEnd As Integer = destinationLength
Dim stepCount As Integer = (-1)
While (destPos < destEnd)
stepCount += 1
copyMask <<= 1
If (copyMask = 256) Then
copyMask = 1
copyMap = source(sourcePos)
sourcePos += 1
If (sourcePos >= sourceEnd) Then
Return NativeLz4.Lz4Status.InputOverrun
End If
End If
If ((copyMap And copyMask) <> 0) Then
If ((sourcePos + 1) >= sourceEnd) Then
Return NativeLz4.Lz4Status.InputOverrun
End If
' Top six bits of the first byte give the length and the low ten bits of the pair give the offset;
' bytes 09 05 give length (9>>2)+3=5 and offset 0x905 And 1023 = 261.
matchLength = ((source(sourcePos) >> 2) + 3)
Dim matchOffset As Integer = (((CInt(source(sourcePos)) << 8) Or source((sourcePos + 1))) And 1023)
sourcePos += 2
Dim copyPos As Integer = (destPos - matchOffset)
If (copyPos < 0) Then
Return NativeLz4.Lz4Status.Corrupt
End If
' Copying one byte at a time lets a match overlap the bytes it is writing, repeating short runs.
While (destPos < destEnd)
If (copyPos >= destEnd) Then
Return NativeLz4.Lz4Status.Corrupt
End If
matchLength -= 1
If (matchLength < 0) Then
Exit While
End If
destination(destPos) = destination(copyPos)
copyPos += 1
destPos += 1
End While

Else
destination(destPos) = source(sourcePos)
sourcePos += 1
destPos += 1
If (sourcePos >= sourceEnd) AndAlso (destPos < destEnd) Then
Return NativeLz4.Lz4Status.InputOverrun
End If
If (destPos >= destEnd) Then
Exit While
End If
End If
End While
Return NativeLz4.Lz4Status.Ok
Catch e As Exception
' Only the first exception in the process is logged; later failures just return Corrupt.
If (errorLogged = False) Then
errorLogged = True
Call DiagnosticLogger.LogMessage(StringTable.GetString(2078624802), e.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
End If
Return NativeLz4.Lz4Status.Corrupt
End Try

End Function
End Module
