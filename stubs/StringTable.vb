' Stand-in for the program's hidden string table. The real texts are not in this source;
' every id answers "#" & id, so a hidden text shows up as its number.
Friend Module StringTable
    Friend Function GetString(ByVal id As Integer) As String
        Return "#" & id
    End Function

    Friend Function bea(ByVal id As Integer) As String
        Return GetString(id)
    End Function

    Friend Function [Get](ByVal id As Integer) As String
        Return GetString(id)
    End Function

    Friend Function Lookup(ByVal id As Integer) As String
        Return GetString(id)
    End Function
End Module
