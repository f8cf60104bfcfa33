Imports System.Collections.Concurrent

''' <summary>
''' What is known of each block pointer in this run: its status, the pointers of an indirect block,
''' a leaf block's bytes, the attributes parsed from it and the scanner's per-block metadata. Keys
''' compare by the pointer record's MD5, so equal records share one entry. Safe for parallel use.
''' </summary>
Friend Module BlockMetadataStore

    ''' <summary>
    ''' What the object scanner learned from one block of objects.
    ''' </summary>
    Friend NotInheritable Class BlockMetadata
        Friend RootObjectId As Integer
        Friend MaxTxg As ULong
        Friend FirstObjectId As Long
        Friend LogicalSize As Long
        Friend IsComplete As Boolean
        Friend AttributeIds As Dictionary(Of Integer, Integer)
        Friend AttributeLayouts As Dictionary(Of Integer, List(Of Long))
        Friend RecordEntries() As Long
        Friend NameEntries() As Long
        Friend ParentEntries() As Long
    End Class

    Private NotInheritable Class Attributes
        Friend Names As New List(Of String)
        Friend Values As New List(Of ULong)
        Friend Bytes As New List(Of Byte())
    End Class

    Private ReadOnly Statuses As New ConcurrentDictionary(Of BlockPointer, Catalog.BlockStatus)
    Private ReadOnly Indirect As New ConcurrentDictionary(Of BlockPointer, BlockPointer())
    Private ReadOnly Leaves As New ConcurrentDictionary(Of BlockPointer, Byte())
    Private ReadOnly AttributeSets As New ConcurrentDictionary(Of BlockPointer, Attributes)
    Private ReadOnly Metadata As New ConcurrentDictionary(Of BlockPointer, BlockMetadata)

    ''' <summary>
    ''' Unknown for a pointer not seen yet, and for Nothing.
    ''' </summary>
    Friend Function GetStatus(pointer As BlockPointer) As Catalog.BlockStatus
        Dim status As Catalog.BlockStatus = Catalog.BlockStatus.Unknown
        If pointer IsNot Nothing Then Statuses.TryGetValue(pointer, status)
        Return status
    End Function

    Friend Sub SetStatus(pointer As BlockPointer, status As Catalog.BlockStatus)
        If pointer Is Nothing Then Return
        Statuses(pointer) = status
    End Sub

    ''' <summary>
    ''' The status, reading and checking the block when it is not known yet.
    ''' </summary>
    Friend Function ProbeBlock(pointer As BlockPointer) As Catalog.BlockStatus
        Dim status As Catalog.BlockStatus = GetStatus(pointer)
        If status <> Catalog.BlockStatus.Unknown Then Return status

        Dim buffer(CInt(Math.Max(pointer.GetDecompressedSize(), 1L) - 1L)) As Byte
        status = If(pointer.TryReadValidated(buffer), Catalog.BlockStatus.Good, Catalog.BlockStatus.Bad)
        SetStatus(pointer, status)
        Return status
    End Function

    ''' <summary>
    ''' The pointers decoded from an indirect block, or Nothing.
    ''' </summary>
    Friend Function GetIndirectPointers(pointer As BlockPointer) As BlockPointer()
        Dim pointers() As BlockPointer = Nothing
        Indirect.TryGetValue(pointer, pointers)
        Return pointers
    End Function

    ''' <summary>
    ''' Nothing forgets the block.
    ''' </summary>
    Friend Sub SetIndirectPointers(pointer As BlockPointer, pointers() As BlockPointer)
        Dim removed() As BlockPointer = Nothing
        If pointers Is Nothing Then
            Indirect.TryRemove(pointer, removed)
        Else
            Indirect(pointer) = pointers
        End If
    End Sub

    Friend Function GetCachedLeaf(pointer As BlockPointer) As Byte()
        Dim leaf() As Byte = Nothing
        Leaves.TryGetValue(pointer, leaf)
        Return leaf
    End Function

    Friend Sub PutCachedLeaf(pointer As BlockPointer, leaf() As Byte)
        Leaves(pointer) = leaf
    End Sub

    ''' <summary>
    ''' Keeps a copy of the attributes parsed from a block.
    ''' </summary>
    Friend Sub StoreAttributes(pointer As BlockPointer, names As List(Of String), values As List(Of ULong), bytes As List(Of Byte()))
        Dim stored As New Attributes
        stored.Names.AddRange(names)
        stored.Values.AddRange(values)
        stored.Bytes.AddRange(bytes)
        AttributeSets(pointer) = stored
    End Sub

    ''' <summary>
    ''' Appends the attributes stored for a block; values and bytes may be Nothing when not wanted.
    ''' </summary>
    Friend Function TryGetCachedAttributes(pointer As BlockPointer, names As List(Of String), values As List(Of ULong), bytes As List(Of Byte())) As Boolean
        Dim stored As Attributes = Nothing
        If Not AttributeSets.TryGetValue(pointer, stored) Then Return False

        names.AddRange(stored.Names)
        If values IsNot Nothing Then values.AddRange(stored.Values)
        If bytes IsNot Nothing Then bytes.AddRange(stored.Bytes)
        Return True
    End Function

    Friend Function Load(pointer As BlockPointer) As BlockMetadata
        Dim stored As BlockMetadata = Nothing
        Metadata.TryGetValue(pointer, stored)
        Return stored
    End Function

    ''' <summary>
    ''' Nothing forgets the block's metadata.
    ''' </summary>
    Friend Sub Save(pointer As BlockPointer, value As BlockMetadata)
        Dim removed As BlockMetadata = Nothing
        If pointer Is Nothing Then Return
        If value Is Nothing Then
            Metadata.TryRemove(pointer, removed)
        Else
            Metadata(pointer) = value
        End If
    End Sub

End Module
