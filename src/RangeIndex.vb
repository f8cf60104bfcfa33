''' <summary>
''' Sorted, non-overlapping ranges kept as a flat list of bounds: first and last (inclusive) of
''' each range in turn. Ranges that touch or overlap are merged.
''' </summary>
Friend Class RangeIndex

    Friend ReadOnly Bounds As New List(Of Long)
    ''' <summary>
    ''' Last bound of the list, -1 while it is empty. Ranges included in ascending order are
    ''' simply appended.
    ''' </summary>
    Friend LastEnd As Long = -1

    Friend Sub Include(start As Long, length As Long)
        If length <= 0 Then
            Return
        End If
        Dim last As Long = start + length - 1

        If Bounds.Count = 0 OrElse start > LastEnd + 1 Then
            Bounds.Add(start)
            Bounds.Add(last)
            LastEnd = last
            Return
        End If

        ' Skip the ranges ending before this one, then swallow every range it touches.
        Dim first As Integer = 0
        Do While first < Bounds.Count AndAlso Bounds(first + 1) < start - 1
            first += 2
        Loop
        Dim after As Integer = first
        Do While after < Bounds.Count AndAlso Bounds(after) <= last + 1
            start = Math.Min(start, Bounds(after))
            last = Math.Max(last, Bounds(after + 1))
            after += 2
        Loop
        Bounds.RemoveRange(first, after - first)
        Bounds.Insert(first, last)
        Bounds.Insert(first, start)
        LastEnd = Bounds(Bounds.Count - 1)
    End Sub

    Friend Function RangeCount() As Integer
        Return Bounds.Count \ 2
    End Function

    ''' <summary>
    ''' One range as start and length.
    ''' </summary>
    Friend NotInheritable Class SegmentRange
        Private ReadOnly start As Long
        Private ReadOnly length As Long

        Friend Sub New(start As Long, length As Long)
            Me.start = start
            Me.length = length
        End Sub

        Friend Function GetRangeStart() As Long
            Return start
        End Function

        Friend Function GetRangeLength() As Long
            Return length
        End Function
    End Class

End Class
