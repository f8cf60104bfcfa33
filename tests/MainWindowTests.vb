Public Class MainWindowTests
    ''' <summary>
    ''' The start creates the main window, which builds its controls and shows its first page.
    ''' </summary>
    <Fact>
    Public Sub StartCreatesMainWindowOnFirstPage()
        Dim app As New My.MyApplication()
        Dim create = GetType(My.MyApplication).GetMethod("OnCreateMainForm", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.NotNull(create)
        create.Invoke(app, Nothing)
        Dim window As MainForm = MainForm2.dnv
        Assert.NotNull(window)
        window.Show()
        Try
            Assert.True(window.Job.Visible)
            Assert.False(window.SourceJob.Visible)
            Assert.Equal(10, window.GetFileListView().Columns.Count)
            Assert.Same(window.MainContextMenu, window.GetContextMenu())
        Finally
            window.Close()
        End Try
    End Sub
End Class
