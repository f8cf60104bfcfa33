''' <summary>
''' Extends the generic List with memory reporting: EmptyAll clears the items, Shrink does nothing,
''' and EstimateBytes counts eight bytes per slot of capacity, e.g. 8192 for a capacity of 1024.
''' </summary>
Public NotInheritable Class TrackedList(Of T)
    Inherits Generic.List(Of T)
    Implements IMemoryReportable

    Friend Sub EmptyAll() Implements IMemoryReportable.EmptyAll
        Clear()
    End Sub
    Friend Sub Shrink() Implements IMemoryReportable.Shrink
    End Sub
    Friend Function EstimateBytes() As Long Implements IMemoryReportable.EstimateBytes    ' 8 * Capacity.
        Return Capacity * 8
    End Function
End Class
