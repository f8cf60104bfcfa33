' Holds per-record cache metadata (source entry, parent catalog node, length, timestamps, id,
' slot, dirty flag), plus counters, buffers and lookup tables shared by all records. Save and Load
' hand their arguments as object arrays to the resource store under fixed string keys, and Load
' casts the returned object back to a CacheRecord.
Imports System.IO
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential, Pack:=1)>
Friend NotInheritable Class CacheRecord
  Friend Source As CacheEntry = Nothing
  Friend ParentFolder As Catalog.CatalogNode = Nothing
  Friend FileLength As Long
  Friend ModifiedTicks As ULong
  Friend CreationTicks As ULong
  Friend Id As ULong
  ''' <summary>
  ''' Slot starts at -1, outside any zero-based index range.
  ''' </summary>
  Friend Slot As Integer = -1
  Friend IsDirty As Boolean
  Friend Shared TotalBytes As Long
  Friend Shared TotalCount As Long
  Private Shared HeaderTemplate As NativeHeader = Nothing
  ''' <summary>
  ''' Pack:=1 removes padding, so the buffer is 48 bytes: 4+4+8+8+8+8+4, plus 4 for the Boolean,
  ''' which marshals as 4 bytes by default.
  ''' </summary>
  Private Shared HeaderBuffer As Byte() = New Byte(Marshal.SizeOf(Of NativeHeader)(HeaderTemplate) - 1) {}
  Friend Shared ReadOnly Registry As New BlockRecord()
  Friend Shared DefaultSource As CacheEntry = Nothing
  Friend Shared ReadOnly Registrations As New List(Of BlockRecord)()
  Friend Shared LastIndex As Long = -1L
  Friend Shared EmptyBytes As Byte() = New Byte(-1) {}
  Friend Shared ChunkBuffers As Byte()() = New Byte()() {New Byte(-1) {}}
  ''' <summary>
  ''' New CacheRecord(0) {} is a one-element array, so the pool starts holding a single Nothing
  ''' entry.
  ''' </summary>
  Friend Shared Pool As New AppendOnlyList(Of CacheRecord)(DirectCast(New CacheRecord(0) {}, IEnumerable(Of CacheRecord)))
  Friend Shared ReadOnly RecordIdByChecksum As New PartitionedDictionary(Of Wide128, Integer)()

  Friend Sub Save(ByVal stream As Stream)
    Dim args As Object() = New Object(1) {}
    args(0) = Me
    args(1) = stream
    ResourceCache.GetStore().bbq(ResourceCache.GetResourceStream(), "gtgiER+^1;", args)
  End Sub

  Friend Shared Function Load(ByVal stream As Stream) As CacheRecord
    Dim args As Object() = New Object(0) {}
    args(0) = stream
    Return DirectCast(ResourceCache.GetStore().arq(ResourceCache.GetResourceStream(), "gu$uGL=t;0", args), CacheRecord)
  End Function

  Public Overrides Function ToString() As String
    Dim name As String = StringTable.bea(2078629490)
    ' Without a Source, the fallback string-table text stands in for the name.
    If Source IsNot Nothing Then
      name = Source.GetDisplayName()
    End If
    Return String.Format(StringTable.bea(2078640197), Id, name)
  End Function

  <StructLayout(LayoutKind.Sequential, Pack:=1)>
  Private Structure NativeHeader
    Friend Magic As UInteger
    Friend Version As UInteger
    Friend Timestamp As Long
    Friend BodyOffset As ULong
    Friend BodySize As ULong
    Friend Stamp As Long
    Friend Count As Integer
    Friend IsCompressed As Boolean
  End Structure

End Class
