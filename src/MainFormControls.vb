''' <summary>
''' A grid of cells that holds one page of the main window, or a part of one.
''' </summary>
Friend Class CellTable
    Inherits TableLayoutPanel
End Class

''' <summary>
''' The list of found datasets. It runs in virtual mode: its rows are built on request.
''' </summary>
Friend Class FileListPanel
    Inherits ListView
End Class

''' <summary>
''' The label that heads the start page.
''' </summary>
Friend Class ProgressLabel
    Inherits Label
End Class

''' <summary>
''' A panel whose content is redrawn every second until StopRefresh is called.
''' </summary>
Friend Class StatusPanel
    Inherits Panel

    Private WithEvents _refreshTimer As New Timer With {.Interval = 1000, .Enabled = True}

    Private Sub OnRefreshTick(sender As Object, e As EventArgs) Handles _refreshTimer.Tick
        Invalidate(True)
    End Sub

    Friend Sub StopRefresh()
        _refreshTimer.Stop()
    End Sub
End Class

''' <summary>
''' The source part of the start page, with its four display switches.
''' </summary>
Friend Class CopySession
    Inherits UserControl

    Private _exz, _eyg, _exu, _exs As Boolean

    Friend Sub exz(ByVal value As Boolean)
        _exz = value
    End Sub

    Friend Sub eyg(ByVal value As Boolean)
        _eyg = value
    End Sub

    Friend Sub exu(ByVal value As Boolean)
        _exu = value
    End Sub

    Friend Sub exs(ByVal value As Boolean)
        _exs = value
    End Sub
End Class

''' <summary>
''' The running main window, for the parts of the program that show or marshal through it.
''' </summary>
Friend Module MainWindow
    Friend Instance As MainForm
End Module
