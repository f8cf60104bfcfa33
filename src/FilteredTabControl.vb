''' <summary>
''' Tab control that, outside design mode, answers one window message with result 1 and skips the
''' base handling.
''' </summary>
Public NotInheritable Class FilteredTabControl
    Inherits TabControl

    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not DesignMode Then
            If (m.Msg = &H1328) Then
                m.Result = New IntPtr(1L)
                ' Exiting here keeps MyBase.WndProc from processing this message.
                Exit Sub
            End If
        End If
        MyBase.WndProc(m)
    End Sub
End Class
