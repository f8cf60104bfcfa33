''' <summary>
''' The figures of the scan that the progress page reads.
''' </summary>
Friend Module Progress
    ''' <summary>Bytes read so far from each disk of Catalog.fbi, in the first and second pass.</summary>
    Friend dwc As New List(Of Long)
    Friend dwd As New List(Of Long)
    ''' <summary>Objects done and objects in all.</summary>
    Friend dwf As Long
    Friend dwe As Long
    ''' <summary>Chunks to check in all; Catalog.fdx counts those done.</summary>
    Friend dwg As Long
    ''' <summary>Datasets done and datasets in all.</summary>
    Friend dwi As Long
    Friend dwh As Long
End Module

''' <summary>
''' The scan passes that the main window runs on a thread of their own.
''' </summary>
Friend Module Worker
    ''' <summary>The message of a failed run; empty when the run went well.</summary>
    Friend doh As String = String.Empty
    ''' <summary>The step that runs now.</summary>
    Friend dog As Integer
    ''' <summary>Progress within the step: doe of dof. dof is 0 while the step has no measure.</summary>
    Friend doe As Long
    Friend dof As Long

    Friend Sub dpb(ByVal poolName As Object)
    End Sub

    Friend Sub dpd(ByVal poolName As Object)
    End Sub
End Module
