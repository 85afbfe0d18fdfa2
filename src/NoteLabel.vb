' Draws a small vertical tab for one note: a coloured quadrilateral sized to its rotated title,
' with shading strips and the title written downward. It imitates transparency by first painting
' any overlapping siblings that lie behind it, then drawing its own shape over them. It recomputes
' its size on each paint and raises After_paint with its note id when done.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class NoteLabel
  Inherits Control

  ''' <summary>
  ''' Hex colour without the leading "#", which OnPaintBackground adds.
  ''' </summary>
  Private noteColor As String = "FCFCCB"
  Private noteId As Integer = 0

  Public Sub New(id As Integer, text As String, color As String)
    MyBase.New()
    noteId = id
    noteColor = color
    Me.Text = text
    ' Starting size only; OnPaintBackground sets the real size from the text.
    Me.Width = 10
    Me.Height = 10

    Dim toolTip1 As New ToolTip()
    toolTip1.SetToolTip(Me, text)
  End Sub

  Public ReadOnly Property color As String
    Get
      Return noteColor
    End Get
  End Property

  Public ReadOnly Property Id As Integer
    Get
      Return noteId
    End Get
  End Property

  Public Event After_paint(id As Integer)

  Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    MyBase.OnPaintBackground(e)

    If Me.Parent IsNot Nothing Then
      Dim index As Integer = Me.Parent.Controls.GetChildIndex(Me)
      ' Higher child indexes sit behind this control in the z-order, so the loop paints those
      ' siblings from the farthest back forward.
      For i As Integer = Me.Parent.Controls.Count - 1 To index + 1 Step -1
        Dim background As Control = Me.Parent.Controls(i)
        If background.Bounds.IntersectsWith(Me.Bounds) AndAlso background.Visible Then
          Dim b As Bitmap = New Bitmap(background.Width, background.Height, e.Graphics)
          background.DrawToBitmap(b, background.ClientRectangle)
          ' Moves the origin to the sibling's position relative to this control; the next
          ' translate undoes it.
          e.Graphics.TranslateTransform(background.Left - Me.Left, background.Top - Me.Top)
          e.Graphics.DrawImageUnscaled(b, Point.Empty)
          e.Graphics.TranslateTransform(Me.Left - background.Left, Me.Top - background.Top)
          b.Dispose()
        End If
      Next

      ' Width and height are swapped because the text is drawn rotated 90 degrees. The extra 30
      ' pixels leave room around text that starts 15 pixels down.
      Me.Width = TextRenderer.MeasureText(Text, Font).Height
      Me.Height = TextRenderer.MeasureText(Text, Font).Width + 30

      ' The body's right edge is 10 pixels shorter at each end. The bottom strip follows its lower
      ' edge and the top strip its upper edge.
      Dim bodyPoints As Point() = New Point(3) {New Point(0, 0), New Point(Me.Width, 10), New Point(Me.Width, Me.Height - 10), New Point(0, Me.Height)}
      Dim bottomPoints As Point() = New Point(3) {New Point(0, Me.Height - 4), New Point(Me.Width, Me.Height - 10 - 4), New Point(Me.Width, Me.Height - 10 + 1), New Point(0, Me.Height + 1)}
      Dim topPoints As Point() = New Point(3) {New Point(0, 0), New Point(Me.Width, 10), New Point(Me.Width, 12), New Point(0, 2)}

      Using bodyBrush As New SolidBrush(ColorTranslator.FromHtml("#" & noteColor)), bottomBrush As New SolidBrush(System.Drawing.Color.FromArgb(100, 80, 80, 80)), topBrush As New SolidBrush(System.Drawing.Color.FromArgb(40, 0, 0, 0))
        e.Graphics.FillPolygon(bodyBrush, bodyPoints)
        e.Graphics.FillPolygon(bottomBrush, bottomPoints)
        e.Graphics.FillPolygon(topBrush, topPoints)
      End Using

      ' Moving the origin to the right edge and rotating 90 degrees makes the text run downward
      ' from 15 pixels below the top.
      e.Graphics.TranslateTransform(Me.Width, 15)
      e.Graphics.RotateTransform(90)
      e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
      e.Graphics.DrawString(Text, Font, Brushes.Black, 0.0F, 0.0F)

      RaiseEvent After_paint(noteId)
    End If

  End Sub

End Class
