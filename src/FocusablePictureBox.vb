''' <summary>
''' Lets a picture box take keyboard focus by click or Tab, receive arrow keys, and draw a focus
''' rectangle while focused.
''' </summary>
Friend NotInheritable Class FocusablePictureBox
  Inherits PictureBox

  Public Sub New()
    ' Without the Selectable style the box cannot take focus, so the click and Tab handling would
    ' have no effect.
    Me.SetStyle(ControlStyles.Selectable, True)
    TabStop = True
  End Sub

  Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
    Me.Focus()
    MyBase.OnMouseDown(e)
  End Sub

  Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
    ' Arrow keys are treated as input keys, so they reach the key events instead of moving focus
    ' to another control.
    If keyData = Keys.Up OrElse keyData = Keys.Down Then
      Return True
    ElseIf keyData = Keys.Left OrElse keyData = Keys.Right Then
      Return True
    Else
      Return MyBase.IsInputKey(keyData)
    End If
  End Function

  Protected Overrides Sub OnEnter(e As EventArgs)
    ' Repainting makes the focus rectangle appear on enter and disappear on leave.
    Me.Invalidate()
    MyBase.OnEnter(e)
  End Sub

  Protected Overrides Sub OnLeave(e As EventArgs)
    Me.Invalidate()
    MyBase.OnLeave(e)
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)
    If Me.Focused Then
      Dim rc As Rectangle = Me.ClientRectangle
      ' The 2-pixel inset keeps the rectangle inside the control's edge.
      rc.Inflate(-2, -2)
      ControlPaint.DrawFocusRectangle(e.Graphics, rc)
    End If
  End Sub
End Class
