''' <summary>
''' Holds shared module-wide chunk lists and keyed link tables, plus two orderings for sorting:
''' containers newest Txg first, and Wide128 values largest first.
''' </summary>
Friend Module DependencyIndex
  Friend Chunks As New List(Of ChildRef)()
  Friend ChunkIds As New List(Of ULong)()
  Friend PendingChunks As New List(Of ChildRef)()
  Friend ChunkLinks As New PartitionedDictionary(Of ULong, List(Of Wide128))()
  Friend ForwardLinks As New PartitionedDictionary(Of Wide128, List(Of Wide128))()
  Friend BackLinks As New PartitionedDictionary(Of Wide128, List(Of Wide128))()

  ''' <summary>
  ''' Sorts by Txg descending, then by Reference.DiskOffset and Reference.DiskNumber ascending.
  ''' </summary>
  Friend Function CompareContainers(ByVal a As Catalog.Container, ByVal b As Catalog.Container) As Integer
    ' Negating CompareTo gives descending order; for example, Txg 5 against 3 compares to 1, which
    ' becomes -1, so the newer container sorts first.
    Dim result As Integer = -a.Txg.CompareTo(b.Txg)
    If result <> 0 Then Return result
    ' Only containers with equal Txg reach this point, and the result is 0 only when offset and
    ' disk number also match.
    result = a.Reference.DiskOffset.CompareTo(b.Reference.DiskOffset)
    If result <> 0 Then Return result
    result = a.Reference.DiskNumber.CompareTo(b.Reference.DiskNumber)
    Return result
  End Function

  ''' <summary>
  ''' Orders Wide128 values from largest to smallest.
  ''' </summary>
  Friend NotInheritable Class ReverseComparer
    Implements IComparer(Of Wide128)

    Public Function Compare(ByVal a As Wide128, ByVal b As Wide128) As Integer Implements IComparer(Of Wide128).Compare
      ' The negation turns the ascending CompareTo result into descending order.
      Return -a.CompareTo(b)
    End Function
  End Class

End Module
