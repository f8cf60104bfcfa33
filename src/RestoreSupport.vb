Imports System.IO

Friend Module RestoreFiles

  ''' <summary>
  ''' A file that the restore writes, or reads back to verify. A file opened with two dates gets
  ''' them when it is closed, after the last write: the first as its last write time, the second as
  ''' its creation time. Both are tick counts in UTC, as the catalog keeps them.
  ''' </summary>
  Friend NotInheritable Class OutputFile
    Inherits FileStream

    Private ReadOnly _filePath As String
    Private ReadOnly _modified As Date
    Private ReadOnly _created As Date
    Private _datesPending As Boolean

    Sub New(ByVal filePath As String, ByVal mode As FileMode, ByVal access As FileAccess)
      MyBase.New(filePath, mode, access)
    End Sub

    Sub New(ByVal filePath As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal modified As Date, ByVal created As Date)
      MyBase.New(filePath, mode, access)
      _filePath = filePath
      _modified = modified
      _created = created
      _datesPending = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      MyBase.Dispose(disposing)
      If disposing AndAlso _datesPending Then
        _datesPending = False
        ' A date the file system cannot hold (for example before 1601 on Windows) leaves the
        ' file with the time it was written.
        Try
          File.SetCreationTimeUtc(_filePath, _created)
        Catch
        End Try
        Try
          File.SetLastWriteTimeUtc(_filePath, _modified)
        Catch
        End Try
      End If
    End Sub
  End Class

End Module

''' <summary>
''' Writes into a label how fast the pool's disks are read: the bytes read since the previous
''' call, per second.
''' </summary>
Friend NotInheritable Class TransferManager

  Private Shared _lastTime As Date = Date.Now
  Private Shared _lastBytes As Long = 0

  ''' <summary>
  ''' A text given as prefix goes in front of the rate.
  ''' </summary>
  Friend Shared Sub ShowTransferRate(ByVal target As Label, ByVal prefix As String)
    Dim bytes As Long = DiskImage.GetTotalBytesRead(Catalog.PoolDisks)
    Dim seconds As Double = Date.Now.Subtract(_lastTime).TotalSeconds
    Dim text As String = String.Empty
    ' A count that falls belongs to other disks; the rate starts again from there.
    If seconds > 0 AndAlso bytes >= _lastBytes Then text = Formatter.FormatSize(CLng((bytes - _lastBytes) / seconds))
    _lastTime = Date.Now
    _lastBytes = bytes
    If prefix IsNot Nothing Then text = prefix & text
    If target.Text <> text Then target.Text = text
  End Sub

End Class

''' <summary>
''' The end of a restore. The batch and chunk buffers it leaves behind are collected at once, so
''' their memory is back before the user goes on browsing.
''' </summary>
Friend Module ProcessFinalizer

  Friend Sub CollectGarbage()
    GC.Collect()
    GC.WaitForPendingFinalizers()
  End Sub

End Module
