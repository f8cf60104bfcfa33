''' <summary>
''' Keeps released arrays in lists keyed by their Length and hands them back on later rentals of
''' that length, allocating a new array only when none is left. The release methods for ranges and
''' whole jagged arrays pass each row to ReleaseArray and set the caller's slot to Nothing.
''' RentArrays takes as many rows as it can from the pool before allocating the rest.
''' </summary>
Friend NotInheritable Class ArrayPoolCache(Of T)
  Inherits ArrayPoolBase(Of T)

  ''' <summary>
  ''' Each list is used as a stack: items are taken from its end, so removing them does not shift
  ''' the other entries.
  ''' </summary>
  Private ReadOnly pools As New Dictionary(Of Integer, List(Of T()))

  Friend Overrides Sub ReleaseArray(arr() As T, amount As Integer, Optional zero As Boolean = True)
    If arr Is Nothing Then Exit Sub
    Dim len As Integer = arr.Length
    If len = 0 Then Exit Sub
    If zero Then
      ' Clearing drops the references that pooled elements hold and gives the next renter default
      ' values.
      Array.Clear(arr, 0, arr.Length)
    End If
    Dim lst As List(Of T()) = Nothing

    If Not pools.TryGetValue(len, lst) Then
      lst = New List(Of T())
      pools.Item(len) = lst
    End If
    lst.Add(arr)
  End Sub

  Friend Overrides Sub ReleaseArrayRange(arr()() As T, firstIndex As Integer, lastIndex As Integer, dim2 As Integer)
    If arr Is Nothing Then Exit Sub
    If arr.GetLength(0) = 0 Then Exit Sub
    ' lastIndex is the last index, inclusive. Slots are cleared so the caller keeps no reference to
    ' pooled arrays.
    For k As Integer = firstIndex To lastIndex
      ' ReleaseArray skips rows that are Nothing or empty and files each row under its own length.
      ReleaseArray(arr(k), dim2, True)
      arr(k) = Nothing
    Next
  End Sub

  Friend Overrides Sub ReleaseArrays(arr()() As T, dim2 As Integer)
    If arr Is Nothing Then Exit Sub
    If arr.GetLength(0) = 0 Then Exit Sub
    ReleaseArrayRange(arr, 0, arr.GetLength(0) - 1, dim2)
  End Sub

  Friend Overrides Function RentArrays(dim1 As Integer, len As Integer, pos As Integer) As T()()
    Dim res(0 To dim1 - 1)() As T
    Dim lst As List(Of T()) = Nothing
    Dim dest As Integer = 0
    If Not pools.TryGetValue(len, lst) Then
      'do nothing
    Else
      ' Example: with dim1 3 and one pooled array of length len, res(0) comes from the pool and
      ' the loop below allocates res(1) and res(2).
      While dest < dim1
        If lst.Count > 0 Then
          res(dest) = lst(lst.Count - 1)
          lst.RemoveAt(lst.Count - 1)
          dest += 1
        Else
          Exit While
        End If
      End While
    End If
    While dest < dim1
      ReDim res(dest)(0 To len - 1)
      dest += 1
    End While
    Return res
  End Function

  Friend Overrides Function RentArray(dim1 As Integer, len As Integer) As T()
    Dim lst As List(Of T()) = Nothing
    ' Both the pool lookup and any new allocation use dim1 as the length.
    If pools.TryGetValue(dim1, lst) Then
      If lst.Count > 0 Then
        Dim arr() As T
        arr = lst(lst.Count - 1)
        lst.RemoveAt(lst.Count - 1)
        Return arr
      Else
        Return New T(0 To dim1 - 1) {}
      End If
    Else
      Return New T(0 To dim1 - 1) {}
    End If
  End Function


  Friend Overrides Sub Clear()
    pools.Clear()
  End Sub


End Class
