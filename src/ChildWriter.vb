''' <summary>
''' Checksum kinds of the properties word, and a value the pool's root directory hands on.
''' </summary>
Friend Module ChildWriter

    ''' <summary>
    ''' Checksum codes of the properties word. ZIO_CHECKSUM_FOLDED sits above them all and marks a
    ''' pointer whose checksum words 2 and 3 hold a MAC.
    ''' </summary>
    Friend Enum CompressionKind
        ZIO_CHECKSUM_OFF = 2
        ZIO_CHECKSUM_FLETCHER_2 = 6
        ZIO_CHECKSUM_FLETCHER_4 = 7
        ZIO_CHECKSUM_SHA256 = 8
        ZIO_CHECKSUM_FOLDED = &H100
    End Enum

    ''' <summary>
    ''' Raw bytes of one root directory attribute (its name is a hidden text), as last given to SetRootValue.
    ''' </summary>
    Private RootValue() As Byte

    Friend Sub SetRootValue(raw() As Byte)
        RootValue = raw
    End Sub

End Module
