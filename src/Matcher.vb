Friend Module Matcher

    ''' <summary>
    ''' The kind of an entry in the include list.
    ''' </summary>
    Friend Enum ImportMode
        File
    End Enum

    ''' <summary>
    ''' One row of the include list: its kind and its pattern, shown in the list's two columns.
    ''' </summary>
    Friend NotInheritable Class ImportRecord
        Friend Type As ImportMode
        Friend Pattern As String

        Friend Function ToTypeString() As String
            Return Type.ToString()
        End Function

        Friend Function ToPatternString() As String
            Return Pattern
        End Function
    End Class

    ''' <summary>
    ''' What MatchDatasetProperties found for a dataset's properties.
    ''' </summary>
    Friend NotInheritable Class PropertyMatch
    End Class

    ''' <summary>
    ''' Tests a dataset's properties (name to raw value). No rule for a match can be read from the
    ''' code that calls this (it only logs a match), so none matches and result is left as it was.
    ''' </summary>
    Friend Function MatchDatasetProperties(ByVal properties As SortedDictionary(Of String, Byte()), ByRef result As PropertyMatch) As Boolean
        Return False
    End Function

End Module
