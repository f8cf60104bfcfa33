''' <summary>
''' Number text for the log and the lists, rounding to multiples, and the plain lock object that
''' the program locks on. A Module, so LockHandle is reachable without the Formatter prefix too.
''' </summary>
Friend Module Formatter

    ''' <summary>
    ''' An object used only as the operand of SyncLock.
    ''' </summary>
    Friend NotInheritable Class LockHandle
    End Class

    ''' <summary>
    ''' A byte count (or any whole number) as digits in groups of three separated by spaces, so
    ''' 1048576 gives "1 048 576". Callers add the unit ("byte(s)") themselves.
    ''' </summary>
    Friend Function FormatSize(ByVal value As Long) As String
        Return value.ToString("#,0", Globalization.CultureInfo.InvariantCulture).Replace(","c, " "c)
    End Function

    ''' <summary>
    ''' Rounds value up to a multiple of multiple: RoundUpToMultiple(100, 8) = 104, RoundUpToMultiple(13, 4) = 16.
    ''' </summary>
    Friend Function RoundUpToMultiple(ByVal value As Long, ByVal multiple As Long) As Long
        Return ((value + multiple - 1L) \ multiple) * multiple
    End Function

    ''' <summary>
    ''' Rounds value down to a multiple of multiple: RoundDownToMultiple(5, 16) = 0, RoundDownToMultiple(5000, 4096) = 4096.
    ''' </summary>
    Friend Function RoundDownToMultiple(ByVal value As Long, ByVal multiple As Long) As Long
        Return (value \ multiple) * multiple
    End Function

End Module
