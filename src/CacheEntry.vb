Imports System.Globalization

''' <summary>
''' One dataset found by the scan: its root object, its folder tree (Primary from the root folder,
''' Secondary for objects whose parent chain ends nowhere), its name and time, and the system
''' attribute tables it was read with.
''' </summary>
Friend NotInheritable Class CacheEntry
    Inherits Catalog.ArchiveItem

    Friend Meta As Catalog.Container
    Friend ReadOnly Secondary As New Catalog.CatalogNode
    ''' <summary>
    ''' Newest file time, or else the creation time of the dataset, in ticks.
    ''' </summary>
    Friend Timestamp As ULong
    ''' <summary>
    ''' The dataset index.
    ''' </summary>
    Friend Generation As Integer
    ''' <summary>
    ''' The dataset index as shown after the name.
    ''' </summary>
    Friend DisplayIndex As String = String.Empty
    ''' <summary>
    ''' The dataset's name, from the naming pass.
    ''' </summary>
    Friend Prefix As String
    Friend ReadOnly IndexMap As New Dictionary(Of Integer, Integer)
    Friend ReadOnly Groups As New Dictionary(Of Integer, List(Of Long))
    Private ReadOnly Primary As New Catalog.CatalogNode

    Friend Function GetPrimary() As Catalog.CatalogNode
        Return Primary
    End Function

    ''' <summary>
    ''' The dataset index read back from DisplayIndex: the digits between its fixed head and tail.
    ''' </summary>
    Friend Function ParseIndex() As Integer
        Dim head As String = StringTable.Get(2078652953)
        Dim tail As String = StringTable.Get(2078651518)
        Return Integer.Parse(DisplayIndex.Substring(head.Length, DisplayIndex.Length - head.Length - tail.Length), NumberStyles.Integer, CultureInfo.CurrentCulture)
    End Function

    Friend Overrides Function GetDisplayName() As String
        Return Prefix & DisplayIndex
    End Function

    ''' <summary>
    ''' How many places the dataset's root block was found at.
    ''' </summary>
    Friend ReadOnly Property LinkCount As Integer
        Get
            Dim links As List(Of Wide128) = Nothing
            If Generation < DependencyIndex.ChunkIds.Count AndAlso DependencyIndex.ChunkLinks.TryGetValue(DependencyIndex.ChunkIds(Generation), links) Then Return links.Count
            Return 0
        End Get
    End Property

    Friend Overrides Sub SetCheckState(ByVal state As Catalog.CheckStateValue, ByVal propagate As Boolean)
        Primary.SetCheckState(state, False)
        Refresh()
    End Sub

    ''' <summary>
    ''' Takes the state and the checked bytes of the root folder.
    ''' </summary>
    Friend Sub Refresh()
        StoredCheckState = Primary.StoredCheckState
        CheckedBytes = Primary.CheckedBytes
    End Sub

    Friend Overrides Function GetChildItems() As IEnumerable(Of Catalog.ArchiveItem)
        Return New Catalog.ArchiveItem() {Primary}
    End Function

    Friend Overrides Sub RestoreChecked(ByVal restorePath As String, ByRef files As Long, ByRef bytes As Long)
        Primary.RestoreChecked(restorePath, files, bytes)
    End Sub
End Class
