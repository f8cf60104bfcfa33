''' <summary>
''' Enumerates the items of a list of hash sets as one sequence, set after set in list order,
''' without copying them. The enumerator walks the owner's list by index and drains each set's
''' enumerator before opening the next. Empty sets are skipped by re-entering MoveNext. Items are
''' not deduplicated across sets.
''' </summary>
Friend NotInheritable Class FlattenedSet(Of T0)
  Implements IEnumerable(Of T0)

  Private ReadOnly sets As New List(Of HashSet(Of T0))

  Friend Sub Clear()
    sets.Clear()
  End Sub

  Friend NotInheritable Class FlattenedSetEnumerator
    Implements IEnumerator(Of T0)

    Friend Owner As FlattenedSet(Of T0)
    Friend Index As Integer = -1
    Friend CurrentSet As IEnumerator(Of T0) = Nothing
    Friend CurrentItem As T0 = Nothing

    Public ReadOnly Property Current As T0 Implements IEnumerator(Of T0).Current
      Get
        Return CurrentItem
      End Get
    End Property

    Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
      Get
        Return CurrentItem
      End Get
    End Property

    Public Sub Reset() Implements IEnumerator.Reset
      Index = -1
      CurrentSet = Nothing
      CurrentItem = Nothing
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
      If CurrentSet IsNot Nothing AndAlso CurrentSet.MoveNext() Then
        CurrentItem = CurrentSet.Current
        Return True
      End If

      ' Once Index has reached the set count, later calls return False without moving further.
      If Index >= Owner.sets.Count Then
        Return False
      End If
      Index += 1
      If Index >= Owner.sets.Count Then
        CurrentSet = Nothing
        CurrentItem = Nothing
        Return False
      End If
      CurrentSet = Owner.sets(Index).GetEnumerator()
      CurrentItem = Nothing
      ' Each empty set adds one recursion level; with sets {} and {7}, the first call opens set 0,
      ' finds nothing, opens set 1 and yields 7.
      Return MoveNext()
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

  Public Function GetEnumerator() As IEnumerator(Of T0) Implements IEnumerable(Of T0).GetEnumerator
    Dim enumerator As New FlattenedSetEnumerator
    enumerator.Owner = Me
    Return enumerator
  End Function

  Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function


End Class
