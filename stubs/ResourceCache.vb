' Stand-in for the program's hidden method bodies. The real bodies are not in this source:
' the store runs nothing and every verb returns Nothing.
Friend Module ResourceCache
    Friend Class HiddenStore
        Friend Function bbq(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return Nothing
        End Function

        Friend Function Execute(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return bbq(resources, key, args)
        End Function

        Friend Function InvokeProcedure(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return bbq(resources, key, args)
        End Function

        Friend Function arq(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return bbq(resources, key, args)
        End Function

        Friend Function InvokeFunction(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return bbq(resources, key, args)
        End Function

        Friend Function GetValue(ByVal resources As Object, ByVal key As String, ByVal args As Object()) As Object
            Return bbq(resources, key, args)
        End Function
    End Class

    Private ReadOnly _store As New HiddenStore()

    Friend Function GetResourceStream() As Object
        Return Nothing
    End Function

    Friend Function GetStore() As HiddenStore
        Return _store
    End Function
End Module
