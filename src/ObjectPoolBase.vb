''' <summary>
''' Declares the pool contract: rent and release items by slot, clear the pool, and count its items.
''' </summary>
Friend MustInherit Class ObjectPoolBase(Of T As New)

  Friend MustOverride Function Rent(slot As Integer) As T
  Friend MustOverride Sub Release(items As List(Of T), slot As Integer)
  Friend MustOverride Sub Release(item As T, slot As Integer)
  Friend MustOverride Sub Clear()
  Friend MustOverride Function Count() As Integer
End Class
