Imports System.IO
Imports System.Threading

Friend Module FillPattern

    ''' <summary>
    ''' Repeated over every byte that cannot be read; empty means zeros.
    ''' </summary>
    Friend PatternBytes As Byte() = New Byte() {}

    ''' <summary>
    ''' Opens path as the source it is: a device (\\.\... or /dev/...) or a plain image file as a
    ''' StorageDevice, a .vdev file as a PackedFileStore, and with ReadOnlyNormal a sparse map as
    ''' a SparseImageReader. None opens for reading. Nothing when the source is not there.
    ''' </summary>
    Friend Function OpenDiskImage(path As String, mode As DiskImage.EntryType) As DiskImage
        If String.IsNullOrEmpty(path) Then
            Return Nothing
        End If

        Dim image As DiskImage
        If mode = DiskImage.EntryType.ReadOnlyNormal Then
            image = New SparseImageReader()
        ElseIf path.StartsWith("\\.\") OrElse path.StartsWith("/dev/") Then
            image = New StorageDevice()
        ElseIf System.IO.Path.GetExtension(path).ToUpperInvariant() = ".VDEV" Then
            image = New PackedFileStore()
        Else
            image = New StorageDevice()
        End If
        If mode = DiskImage.EntryType.None Then
            mode = DiskImage.EntryType.Source
        End If

        image.thePath = path
        Try
            image.Open(path, mode, Nothing, 0, Nothing)
        Catch ex As IOException
            DiagnosticLogger.LogMessage("Cannot open ""{0}"": {1}", path, ex.Message)
            Return Nothing
        Catch ex As UnauthorizedAccessException
            DiagnosticLogger.LogMessage("Cannot open ""{0}"": {1}", path, ex.Message)
            Return Nothing
        End Try
        Return image
    End Function

End Module

Friend Module RepairHelper

    ''' <summary>
    ''' Waits, up to a minute, for a source that went away (an unplugged USB disk) to come back.
    ''' True when its path answers again; lastPath is the path waited for.
    ''' </summary>
    Friend Function WaitForSourceToReturn(container As DiskImage, ByRef lastPath As String) As Boolean
        lastPath = container.GetSourcePath()
        If String.IsNullOrEmpty(lastPath) Then
            Return False
        End If
        Dim waitUntil As Date = Now.AddSeconds(60)
        Do
            If PathAnswers(lastPath) Then
                Return True
            End If
            Utilities.PumpEventsIfDue()
            Thread.Sleep(250)
        Loop While Now < waitUntil
        Return False
    End Function

    Private Function PathAnswers(path As String) As Boolean
        If path.StartsWith("\\.\") Then
            Return Utilities.CanOpenFile(path)
        End If
        Return File.Exists(path)
    End Function

End Module
