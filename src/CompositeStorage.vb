''' <summary>
''' Group of child images. The constructor leaves a non-null empty list and marks the group as
''' loaded, so callers can add children at once.
''' </summary>
Public MustInherit Class CompositeStorage
    Inherits DiskImage

    Private _children As List(Of DiskImage)
    Private _isLoaded As Boolean

    Protected Sub New()
        Me.SetChildren(New List(Of DiskImage)) 'This will enable to add new items via the list without testing for an uninitialized list
        Me._isLoaded = True
    End Sub

    Public Function GetChildren() As List(Of DiskImage)
        'does not explore recursively into the properties of the objects stored in the list.
        GetChildren = _children
    End Function

    ''' <summary>
    ''' Stores the given list itself, not a copy, so later changes by the caller show up here.
    ''' Passing Nothing makes the child-walking members throw.
    ''' </summary>
    Public Sub SetChildren(value As List(Of DiskImage))
        _children = value
    End Sub

    ''' <summary>
    ''' returns the size of the smallest file system object within the collection.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Does not search recursively</remarks>
    Protected Function GetSmallestSize() As Int64
        ' An empty group gives 0, which cannot be told apart from a group whose smallest child has
        ' size 0.
        If Me.GetChildren.Count = 0 Then
            GetSmallestSize = 0                '0 entries => we cannot compute the smallest item
        Else
            ' Seeding with the first child keeps the minimum real. For child sizes 300, 100 and
            ' 200 the result is 100.
            Dim smallest As Int64 = GetChildren(0).UncompressedSize
            For i As Integer = 1 To Me.GetChildren.Count - 1
                smallest = Math.Min(smallest, GetChildren(i).UncompressedSize) 'make the size the smallest encountered
            Next
            GetSmallestSize = smallest
        End If
    End Function

    ''' <summary>
    ''' True as soon as any direct child says so. An empty group gives False.
    ''' </summary>
    Friend Overrides Function IsDirectory() As Boolean
        For Each item As DiskImage In GetChildren()
            If item.IsDirectory Then Return True
        Next
        Return False
    End Function

    Friend Overrides Function IsLoaded() As Boolean
        Return _isLoaded
    End Function

    ''' <summary>
    ''' Each child runs its own check, so the walk goes as deep as the children do. An empty group
    ''' gives True.
    ''' </summary>
    Friend Overrides Function AreAllChildrenValid() As Boolean
        For Each item As DiskImage In GetChildren()
            If Not item.AreAllChildrenValid Then Return False
        Next
        Return True
    End Function
End Class
