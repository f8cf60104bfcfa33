''' <summary>
''' Unsigned 128-bit value in 16 bytes: Low at offset 0, High at offset 8.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, Pack:=1, Size:=16)>
Public Structure Wide128
    Implements IComparable, IComparable(Of Wide128), IEquatable(Of Wide128)

    <System.Runtime.InteropServices.FieldOffset(0)>
    Friend Low As UInt64
    <System.Runtime.InteropServices.FieldOffset(8)>
    Friend High As UInt64

    ''' <summary>
    ''' All 128 bits set.
    ''' </summary>
    Friend Shared ReadOnly MaxValue As Wide128 = Not CType(0UL, Wide128)
    Friend Shared ReadOnly MinValue As Wide128 = CType(0UL, Wide128)
    Friend Shared ReadOnly One As Wide128 = CType(1UL, Wide128)

    Public Sub New(ByVal highPart As UInt64, ByVal lowPart As UInt64)
        Me.Low = lowPart
        Me.High = highPart
    End Sub

    ''' <summary>
    ''' Checks hashing, equality and ordering once, when the type is first used.
    ''' </summary>
    Shared Sub New()
        Dim oSchnellNachschlageListe As New Dictionary(Of Wide128, Int32) From
            {
                {New Wide128(1, 1), 1},
                {New Wide128(1, 2), 2},
                {New Wide128(1, 3), 3}
            }
        Dim cmp1 As New Wide128(1, 1)
        Dim cmp2 As New Wide128(1, 2)
        Dim cmp3 As New Wide128(1, 3)
        Trace.Assert(oSchnellNachschlageListe(cmp1) = 1)
        Trace.Assert(oSchnellNachschlageListe(cmp2) = 2)
        Trace.Assert(oSchnellNachschlageListe(cmp3) = 3)
        Trace.Assert(cmp2 > cmp1)
        Trace.Assert(cmp3 > cmp1)
        Trace.Assert(cmp3 > cmp2)
        Trace.Assert(cmp3 <> cmp2)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format(StringTable.bea(2078644767),
            High,
            Low)
    End Function

    ''' <summary>
    ''' Zero-extends, so High is always 0.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal i As UInt64) As Wide128
        Return New Wide128(0, i)
    End Operator

    ''' <summary>
    ''' Drops High without any overflow check; for example, High 1 with Low 5 gives 5.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal i As Wide128) As UInt64
        Return i.Low
    End Operator

    ''' <summary>
    ''' Only a shift by exactly 64 is supported. Any other amount throws.
    ''' </summary>
    Public Shared Operator >>(ByVal i As Wide128, ByVal k As Int32) As Wide128
        If k <> 64 Then
            Throw New NotImplementedException
        Else
            Return New Wide128(0UL, i.High)
        End If
    End Operator

    Public Shared Operator <<(ByVal i As Wide128, ByVal k As Int32) As Wide128
        If k <> 64 Then
            Throw New NotImplementedException
        Else
            Return New Wide128(i.Low, 0UL)
        End If
    End Operator

    Public Shared Operator And(ByVal i As Wide128, ByVal j As Wide128) As Wide128
        Return New Wide128(i.High And j.High, i.Low And j.Low)
    End Operator

    ''' <summary>
    ''' Returns UInt64 because the high half would be masked to zero anyway.
    ''' </summary>
    Public Shared Operator And(ByVal i As Wide128, ByVal j As UInt64) As UInt64
        Return i.Low And j
    End Operator

    Public Shared Operator Or(ByVal i As Wide128, ByVal j As Wide128) As Wide128
        Return New Wide128(i.High Or j.High, i.Low Or j.Low)
    End Operator

    Public Shared Operator Or(ByVal i As Wide128, ByVal j As UInt64) As Wide128
        Return New Wide128(i.High, i.Low Or j)
    End Operator

    Public Shared Operator Not(ByVal i As Wide128) As Wide128
        Return New Wide128(Not (i.High), Not (i.Low))
    End Operator

    ''' <summary>
    ''' True only when the value fits in 32 bits and equals j. The value is never negative, so a
    ''' negative j never matches.
    ''' </summary>
    Public Shared Operator =(ByVal i As Wide128, ByVal j As Int32) As Boolean
        Return i.High = 0 AndAlso
            (i.Low And &HFFFFFFFF00000000UL) = 0 AndAlso
            (i.Low And &HFFFFFFFFUL) = j
    End Operator

    Public Shared Operator =(ByVal i As Wide128, ByVal j As Wide128) As Boolean
        Return i.Low = j.Low AndAlso i.High = j.High
    End Operator

    Public Shared Operator <>(ByVal i As Wide128, ByVal j As Wide128) As Boolean
        Return Not (i.Low = j.Low AndAlso i.High = j.High)
    End Operator

    Public Shared Operator <>(ByVal i As Wide128, ByVal j As Int32) As Boolean
        Return Not (i.High = 0 AndAlso
            (i.Low And &HFFFFFFFF00000000UL) = 0 AndAlso
            (i.Low And &HFFFFFFFFUL) = j)
    End Operator

    ''' <summary>
    ''' High decides the order, and Low is compared only when High is equal. Both are unsigned.
    ''' </summary>
    Public Shared Operator <(ByVal i As Wide128, ByVal j As Wide128) As Boolean
        If i.High < j.High Then
            Return True
        ElseIf i.High > j.High Then
            Return False
        ElseIf i.Low < j.Low Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator >(ByVal i As Wide128, ByVal j As Wide128) As Boolean
        If i.High > j.High Then
            Return True
        ElseIf i.High < j.High Then
            Return False
        ElseIf i.Low > j.Low Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        ' Nothing sorts before every value. An object that is not a Wide128 makes the cast throw.
        If obj Is Nothing Then Return 1
        Return Me.CompareTo(CType(obj, Wide128))
    End Function

    Public Function CompareTo(ByVal other As Wide128) As Int32 Implements IComparable(Of Wide128).CompareTo
        'high-order goes first
        If Me.High <> other.High Then
            Return Me.High.CompareTo(other.High)
        Else
            Return Me.Low.CompareTo(other.Low)
        End If
    End Function

    Public Overloads Function Equals(ByVal other As Wide128) As Boolean Implements IEquatable(Of Wide128).Equals
        Return Me.High = other.High AndAlso
            Me.Low = other.Low
    End Function

    ''' <summary>
    ''' Folds both halves into 31 bits, so the hash is never negative. Values equal under Equals
    ''' hash the same.
    ''' </summary>
    Public Overrides Function GetHashCode() As Int32
        Return CInt((Me.High Xor (Me.High >> 32) Xor Me.Low Xor (Me.Low >> 32)) And &H7FFFFFFFUL)
    End Function

End Structure
