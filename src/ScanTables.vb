Imports System.Text

''' <summary>
''' One extent of an object's logical bytes: Offset and Length in the object, the block pointer
''' that holds them (Nothing for a hole or a subtree that could not be read) and its status.
''' </summary>
Friend NotInheritable Class BlockRecord
    Implements IComparable(Of BlockRecord)

    Friend Shared ReadOnly Pool As New ObjectPool(Of BlockRecord)()

    Friend Pointer As BlockPointer
    Friend Status As Catalog.BlockStatus
    Friend Offset As Long
    Friend Length As Long

    Friend Shared Function Compare(ByVal first As BlockRecord, ByVal second As BlockRecord) As Integer
        Return first.Offset.CompareTo(second.Offset)
    End Function

    Public Function CompareTo(ByVal other As BlockRecord) As Integer Implements IComparable(Of BlockRecord).CompareTo
        Return Offset.CompareTo(other.Offset)
    End Function
End Class

''' <summary>
''' Where a block was found: its compression, the disk (index into Catalog.PoolDisks) and the byte
''' offset on that disk.
''' </summary>
Friend NotInheritable Class ChildRef
    Friend CompressionCode As Catalog.CompressionType
    Friend DiskNumber As Integer
    Friend DiskOffset As Long
End Class

''' <summary>
''' The kind word at the start of a name/value list's first block.
''' </summary>
Friend Enum FeatureFlag As ULong
    ZapHeader = &H8000000000000001UL
    ZapMicro = &H8000000000000003UL
End Enum

''' <summary>
''' A table indexed by object id, kept in chunks that are allocated on the first write to them;
''' an index never written reads as Nothing (0).
''' </summary>
Friend NotInheritable Class SparseArray(Of T)
    Private Const ChunkSize As Integer = 65536
    Friend Chunks As T()() = New T(-1)() {}
    Private Count As ULong

    Default Friend Property Item(ByVal index As Long) As T
        Get
            Dim chunk As T() = Chunks(CInt(index \ ChunkSize))
            If chunk Is Nothing Then Return Nothing
            Return chunk(CInt(index Mod ChunkSize))
        End Get
        Set(ByVal value As T)
            Dim chunk As T() = Chunks(CInt(index \ ChunkSize))
            If chunk Is Nothing Then
                SyncLock Me
                    chunk = Chunks(CInt(index \ ChunkSize))
                    If chunk Is Nothing Then
                        chunk = New T(ChunkSize - 1) {}
                        Chunks(CInt(index \ ChunkSize)) = chunk
                    End If
                End SyncLock
            End If
            chunk(CInt(index Mod ChunkSize)) = value
        End Set
    End Property

    ''' <summary>
    ''' Makes room for count entries; chunks already there are kept.
    ''' </summary>
    Friend Sub Resize(ByVal count As ULong)
        Me.Count = count
        Dim needed As Integer = CInt((count + CULng(ChunkSize) - 1UL) \ CULng(ChunkSize))
        If needed > Chunks.Length Then ReDim Preserve Chunks(needed - 1)
    End Sub

    Friend Function Capacity() As ULong
        Return Count
    End Function

    Friend Sub ClearChunk(ByVal index As Integer)
        If Chunks(index) IsNot Nothing Then Array.Clear(Chunks(index), 0, ChunkSize)
    End Sub
End Class

''' <summary>
''' The names the scan found, stored once as UTF-8 in large pages. Entries(i) packs where name i
''' is: the byte offset in bits 0-31, the page in bits 32-47 and the length in bits 48-59. Entry 0
''' stands for no name.
''' </summary>
Friend Module NameTable
    Private Const PageSize As Integer = 1048576
    Friend ReadOnly Entries As New List(Of ULong) From {0UL}
    Friend ReadOnly Pages As New List(Of Byte())
    Private Used As Integer = PageSize

    ''' <summary>
    ''' Stores a name (at most 4095 bytes of it) and returns its index.
    ''' </summary>
    Friend Function Intern(ByVal name As String) As Integer
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(name)
        Dim length As Integer = Math.Min(bytes.Length, 4095)
        SyncLock Entries
            If Used + length > PageSize Then
                Pages.Add(New Byte(PageSize - 1) {})
                Used = 0
            End If
            Array.Copy(bytes, 0, Pages(Pages.Count - 1), Used, length)
            Entries.Add(CULng(Used) Or (CULng(Pages.Count - 1) << 32) Or (CULng(length) << 48))
            Used += length
            Return Entries.Count - 1
        End SyncLock
    End Function

    ''' <summary>
    ''' The name stored at index.
    ''' </summary>
    Friend Function GetText(ByVal index As Integer) As String
        Dim packed As ULong = Entries(index)
        Return Encoding.UTF8.GetString(Pages(CInt((packed >> 32) And &HFFFFUL)), CInt(packed And &HFFFFFFFFUL), CInt((packed >> 48) And &HFFFUL))
    End Function
End Module

''' <summary>
''' Wall time spent per named section of the scan.
''' </summary>
Friend Module StatsRegistry
    Friend ReadOnly Entries As New Dictionary(Of String, StatsEntry)

    Friend NotInheritable Class StatsEntry
        Friend ActiveCount As Integer
        Friend StartedAt As Date
        Friend TotalTicks As Long
    End Class
End Module
