''' <summary>
''' Abstract disk image whose kind name is a fixed string-table entry and whose media kind is always
''' Fixed; setting KindName throws NotSupportedException.
''' </summary>
Friend MustInherit Class FixedTypeNode
  Inherits DiskImage

  Public Overrides Property KindName As String
    Get
      Return StringTable.bea(2078616693)
    End Get
    Set(ByVal value As String)
      Throw New NotSupportedException()
    End Set
  End Property

  Friend Overrides ReadOnly Property ImageType As Kernel32Methods.MediaKind
    Get
      Return Kernel32Methods.MediaKind.Fixed
    End Get
  End Property

End Class
