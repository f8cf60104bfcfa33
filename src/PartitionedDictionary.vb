' Implements a generic dictionary by spreading entries over a list of ordinary Dictionary
' partitions, starting a new partition only when every existing one holds at least 100,000,000
' entries. Lookups, updates and removals scan the partitions in list order and act on the first
' one that holds the key, so results match a single dictionary only while each key lives in at
' most one partition. Add keeps that rule by searching all partitions first, while AddToPartition
' skips the search and leaves the rule to its caller. The nested enumerator reads the owner's
' partition list directly and walks it in the same order.
Partial Friend NotInheritable Class PartitionedDictionary(Of TKey, TValue)
    Implements Generic.IDictionary(Of TKey, TValue)
    ''' <summary>
    ''' New entries go into the first partition below the cap, so space freed by Remove in an
    ''' earlier partition is reused before later partitions.
    ''' </summary>
    Private ReadOnly dictionaries As New Generic.List(Of Generic.Dictionary(Of TKey, TValue))
    ''' <summary>
    ''' Returns the live list rather than a copy, so any change a caller makes to it changes this
    ''' dictionary's contents and Count.
    ''' </summary>
    Friend Function GetPartitions() As Generic.List(Of Generic.Dictionary(Of TKey, TValue))
        Return dictionaries
    End Function


#Region "Implemented Properties"

    Public ReadOnly Property Count As Integer Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).Count
        Get
            ' Accumulates in Long so the running sum over several partitions cannot wrap before
            ' the final conversion to Integer.
            Dim lSum As Long = 0
            For i As Integer = 0 To dictionaries.Count - 1
                lSum += dictionaries(i).Count
            Next
            Return CInt(lSum)
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Default Public Property Item(ByVal key As TKey) As TValue Implements Generic.IDictionary(Of TKey, TValue).Item
        Get
            If key Is Nothing Then Throw New ArgumentNullException(StringTable.bea(2078620047))
            ' Returns the value from the first partition that holds the key; with no partitions or
            ' no match it throws KeyNotFoundException, whereas TryGetValue returns False.
            Dim value As TValue = Nothing
            For i As Integer = 0 To dictionaries.Count - 1
                If dictionaries(i).TryGetValue(key, value) Then Return value
            Next
            Throw New Generic.KeyNotFoundException
        End Get
        Set(ByVal val As TValue)
            If key Is Nothing Then Throw New ArgumentNullException(StringTable.bea(2078620154))
            ' Overwrites in place when some partition already has the key, so an update never
            ' moves an entry; only a missing key falls through to Add, e.g. on an empty dictionary
            ' the first assignment creates partition 0.
            For i As Integer = 0 To dictionaries.Count - 1
                If dictionaries(i).ContainsKey(key) Then
                    dictionaries(i)(key) = val
                    Return
                End If
            Next
            Add(key, val)
        End Set
    End Property

    Public ReadOnly Property Keys As Generic.ICollection(Of TKey) Implements Generic.IDictionary(Of TKey, TValue).Keys
        Get
            ' Builds a snapshot list presized from Count, filled partition by partition; later
            ' changes to the dictionary do not show in the returned collection.
            Dim result As New Generic.List(Of TKey)(Count)
            For i As Integer = 0 To dictionaries.Count - 1
                result.AddRange(dictionaries(i).Keys)
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property Values As Generic.ICollection(Of TValue) Implements Generic.IDictionary(Of TKey, TValue).Values
        Get
            ' Same snapshot and same order as Keys, so the i-th value belongs to the i-th key when
            ' both are read with no change in between.
            Dim result As New Generic.List(Of TValue)(Count)
            For i As Integer = 0 To dictionaries.Count - 1
                result.AddRange(dictionaries(i).Values)
            Next
            Return result
        End Get
    End Property
#End Region


#Region "Implemented Simple Methods"

    Public Sub Add(ByVal item As Generic.KeyValuePair(Of TKey, TValue)) Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).Add
        Add(item.Key, item.Value)
    End Sub

    Public Function Contains(ByVal item As Generic.KeyValuePair(Of TKey, TValue)) As Boolean Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).Contains
        Dim value As TValue = Nothing
        ' A pair matches only if its key is present and the stored value equals the given one
        ' under the default comparer; a Nothing key makes TryGetValue throw.
        Return TryGetValue(item.Key, value) AndAlso Generic.EqualityComparer(Of TValue).Default.Equals(value, item.Value)
    End Function

#End Region


#Region "Implemented Complex Methods"
    Public Sub Add(ByVal key As TKey, ByVal value As TValue) Implements Generic.IDictionary(Of TKey, TValue).Add
        ' Searching every partition first keeps a key from being duplicated across partitions; a
        ' partition's own Add would only reject duplicates within itself.
        If ContainsKey(key) Then Throw New ArgumentException(StringTable.bea(2078620149))
        For i As Integer = 0 To dictionaries.Count - 1
            ' Picks the first partition below 100,000,000 entries, e.g. with partition 0 full and
            ' partition 1 holding 5 entries, the new entry goes to partition 1.
            If dictionaries(i).Count < 100000000 Then
                dictionaries(i).Add(key, value)
                Return
            End If
        Next
        ' Every partition is full or none exists, so a new one with initial capacity 1000 is
        ' appended and receives the entry.
        dictionaries.Add(New Generic.Dictionary(Of TKey, TValue)(1000))
        dictionaries(dictionaries.Count - 1).Add(key, value)
    End Sub

    Public Sub Clear() Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).Clear
        ' Drops the partitions themselves rather than emptying them, so the next Add starts again
        ' from a fresh partition 0.
        dictionaries.Clear()
    End Sub

    Public Sub CopyTo(ByVal destinationArray As Generic.KeyValuePair(Of TKey, TValue)(), ByVal arrayIndex As Integer) Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).CopyTo
        ' Each partition copies its pairs starting at offset, which then moves past them; with
        ' partitions of 3 and 2 entries and arrayIndex 1, they land at positions 1 to 3 and 4 to
        ' 5.
        Dim offset As Integer = arrayIndex
        For i As Integer = 0 To dictionaries.Count - 1
            CType(dictionaries(i), Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue))).CopyTo(destinationArray, offset)
            offset += dictionaries(i).Count
        Next
    End Sub

    Public Function ContainsKey(ByVal key As TKey) As Boolean Implements Generic.IDictionary(Of TKey, TValue).ContainsKey
        For i As Integer = 0 To dictionaries.Count - 1
            If dictionaries(i).ContainsKey(key) Then Return True
        Next
        Return False
    End Function

    Public Function GetEnumerator() As Generic.IEnumerator(Of Generic.KeyValuePair(Of TKey, TValue)) Implements Generic.IEnumerable(Of Generic.KeyValuePair(Of TKey, TValue)).GetEnumerator
        Return New PartitionedEnumerator() With {.Owner = Me}
    End Function

    Public Function Remove(ByVal item As Generic.KeyValuePair(Of TKey, TValue)) As Boolean Implements Generic.ICollection(Of Generic.KeyValuePair(Of TKey, TValue)).Remove
        ' Removes only when the stored value also matches, so a pair with the right key but a
        ' different value leaves the entry in place and returns False.
        If Not Contains(item) Then Return False
        Return Remove(item.Key)
    End Function

    Public Function Remove(ByVal key As TKey) As Boolean Implements Generic.IDictionary(Of TKey, TValue).Remove
        If key Is Nothing Then Throw New ArgumentNullException(StringTable.bea(2078620097))
        For i As Integer = 0 To dictionaries.Count - 1
            ' A key sits in at most one partition, so removing it from the first partition that
            ' has it is enough.
            If dictionaries(i).ContainsKey(key) Then Return dictionaries(i).Remove(key)
        Next
        Return False
    End Function

    Public Function TryGetValue(ByVal key As TKey, ByRef value As TValue) As Boolean Implements Generic.IDictionary(Of TKey, TValue).TryGetValue
        If key Is Nothing Then Throw New ArgumentNullException(StringTable.bea(2078619964))
        For i As Integer = 0 To dictionaries.Count - 1
            ' On failure value is whatever the last partition's TryGetValue left there, the
            ' default of TValue; with no partitions the caller's value is left untouched.
            If dictionaries(i).TryGetValue(key, value) Then Return True
        Next
        Return False
    End Function
    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
#End Region

    ''' <summary>
    ''' Precondition: the key must not be in any partition; a copy in a partition other than the one
    ''' chosen here is not rejected, and lookups would then see only the first copy.
    ''' </summary>
    Friend Sub AddToPartition(ByVal key As TKey, ByVal value As TValue) ' Uguale a Add, ma senza la ricerca della key ==> molto più veloce.
        For i As Integer = 0 To dictionaries.Count - 1
            If dictionaries(i).Count < 100000000 Then
                dictionaries(i).Add(key, value)
                Return
            End If
        Next
        dictionaries.Add(New Generic.Dictionary(Of TKey, TValue)(1000))
        dictionaries(dictionaries.Count - 1).Add(key, value)
    End Sub

    ''' <summary>
    ''' Owner must be set before the first MoveNext; each partition is walked by its own Dictionary
    ''' enumerator, one after another.
    ''' </summary>
    Friend NotInheritable Class PartitionedEnumerator
        Implements Generic.IEnumerator(Of Generic.KeyValuePair(Of TKey, TValue))
        Friend Owner As PartitionedDictionary(Of TKey, TValue)
        ''' <summary>
        ''' -1 means not started; after the last partition it rests at the partition count.
        ''' </summary>
        Friend Index As Integer = -1
        Friend InnerEnumerator As Generic.IEnumerator(Of Generic.KeyValuePair(Of TKey, TValue)) = Nothing
        Friend CurrentPair As Generic.KeyValuePair(Of TKey, TValue) = Nothing
        Public ReadOnly Property Current As Generic.KeyValuePair(Of TKey, TValue) Implements Generic.IEnumerator(Of Generic.KeyValuePair(Of TKey, TValue)).Current
            Get
                Return CurrentPair
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current As Object Implements System.Collections.IEnumerator.Current
            Get
                Return CurrentPair
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            Index = -1
            InnerEnumerator = Nothing
            CurrentPair = Nothing
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If InnerEnumerator IsNot Nothing AndAlso InnerEnumerator.MoveNext() Then
                CurrentPair = InnerEnumerator.Current
                Return True
            End If
            ' Stops repeated calls after the end from pushing Index past the partition count.
            If Index >= Owner.dictionaries.Count Then Return False      ' e non c'è più niente con InnerEnumerator.
            Index += 1
            If Index >= Owner.dictionaries.Count Then
                InnerEnumerator = Nothing
                CurrentPair = Nothing
                Return False                               ' e non c'è più niente con InnerEnumerator.
            End If
            ' Moving on and recursing skips empty partitions; e.g. with partitions of 0 and 2
            ' entries, the first call moves Index to 0, finds nothing, recurses to Index 1 and
            ' returns its first pair.
            InnerEnumerator = Owner.dictionaries(Index).GetEnumerator()
            CurrentPair = Nothing
            Return MoveNext()                              ' Chiamata ricorsiva.
        End Function
    End Class
End Class
