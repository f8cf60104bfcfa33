Imports System.IO

Friend Module fx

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
''' Writes into a label the time a running job still needs. The estimate comes from the share of
''' the job done, as its ProgressTracker last reported it, and the time since that share started
''' to rise.
''' </summary>
Friend NotInheritable Class TransferManager

  Private Shared _started As Date = Date.Now
  Private Shared _lastShare As Double = 0

  ''' <summary>
  ''' A text given as prefix goes in front of the time.
  ''' </summary>
  Friend Shared Sub dlm(ByVal target As Label, ByVal prefix As String)
    Dim share As Double = ProgressHelper.GetProgress()
    ' A share that falls, or starts from nothing, belongs to a new job, whose time counts from now.
    If share < _lastShare OrElse _lastShare <= 0 Then _started = Date.Now
    _lastShare = share

    Dim text As String = String.Empty
    If share > 0 AndAlso share < 1 Then
      ' For example 10 minutes for the first quarter leave 30 minutes.
      Dim remaining As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_started).TotalSeconds * (1 - share) / share)
      text = CInt(Math.Floor(remaining.TotalHours)).ToString() & remaining.ToString("\:mm\:ss")
    End If
    If prefix IsNot Nothing Then text = prefix & text
    If target.Text <> text Then target.Text = text
  End Sub

End Class

''' <summary>
''' The end of a restore. The batch and chunk buffers it leaves behind are collected at once, so
''' their memory is back before the user goes on browsing.
''' </summary>
Friend Module ProcessFinalizer

  Friend Sub cwr()
    GC.Collect()
    GC.WaitForPendingFinalizers()
  End Sub

End Module

''' <summary>
''' The program's My host: the computer it runs on.
''' </summary>
Friend Module MyProjectHost

  Private ReadOnly _computer As New Microsoft.VisualBasic.Devices.Computer()

  Friend Function GetQa() As Microsoft.VisualBasic.Devices.Computer
    Return _computer
  End Function

End Module
