' Declares contracts for byte streams addressed by index, and for providers of values that can be
' checked, read, reset and invalidated. The generic versions shadow the untyped members.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Friend Interface IBlockStream
    Inherits IDisposable
    Function GetLength() As Integer
    Function Clone() As IBlockStream
    Sub ReadByte(ByVal index As Integer, <Out()> ByRef value As Byte)
    Sub FillByte(ByVal index As Integer, ByRef value As Byte)
    Sub Flush()
End Interface

Friend Interface IGenericProvider(Of T0)
    Inherits ISourceBase
    ''' <summary>
    ''' Shadows narrows the result to a typed holder, while callers going through ISourceBase still
    ''' receive it as an IStatefulValue.
    ''' </summary>
    Shadows Function GetSource() As IValueHolder(Of T0)
End Interface

Friend Interface ISourceBase
    Function GetSource() As IStatefulValue
End Interface

Friend Interface IValueHolder(Of T0)
    Inherits IStatefulValue, IInvalidatable
    Shadows Function GetValue() As T0
End Interface

Friend Interface IStatefulValue
    Function IsAssigned() As Boolean
    Function GetValue() As Object
    Sub Reset()
End Interface

Friend Interface IInvalidatable
    Sub Invalidate()
End Interface

Friend Structure IndexPair
    Public Low As Integer
    Public High As Integer
End Structure
