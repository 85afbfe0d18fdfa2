' Shows one sticky note as a borderless form whose title, rich text, colour, position and size are
' loaded from a matching row of App.config and written back to it. The constructor builds the
' controls and menus and loads the row. Note_Load then restores the saved bounds and only
' afterwards attaches the change handlers, so loading does not write back. Each handler compares
' the control with the row, updates the row only when they differ and calls App.saveConfig. Title
' and colour changes also call App.refreshNoteLabels.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class Note
  Inherits Form

  ''' <summary>
  ''' Key of this note's row in App.config; the constructor selects the row with it.
  ''' </summary>
  Public id As Integer = 0
  ''' <summary>
  ''' Row shared by every handler; each persisted change is written here before App.saveConfig is
  ''' called.
  ''' </summary>
  Private noteRow As DataRow = Nothing
  Private XClose As New Label
  Private txtTitle As New TextBox
  Public rtbText As New RichTextBox
  Private contextText As New ContextMenuStrip()
  Private contextTitle As New ContextMenuStrip()

  ''' <summary>
  ''' Font and colour captured by Format Painter, then applied by formatPainter on the next mouse-up
  ''' in the text box.
  ''' </summary>
  Private fFont As Font
  Private fColor As Color

  Sub New(ByVal noteId As Integer)
    MyBase.New()
    id = noteId
    FormBorderStyle = Windows.Forms.FormBorderStyle.None
    ShowIcon = False
    ShowInTaskbar = False
    ClientSize = New Size(400, 200)

    txtTitle.Dock = DockStyle.Top
    txtTitle.Font = New Font("Verdana", 14)
    txtTitle.TextAlign = HorizontalAlignment.Center
    txtTitle.ContextMenuStrip = contextTitle
    ' Mono gives a TextBox its own edit menu, which would open instead of the title menu.
    txtTitle.ContextMenu = Nothing
    txtTitle.BorderStyle = BorderStyle.None
    txtTitle.Cursor = Cursors.Arrow
    Controls.Add(txtTitle)

    rtbText.BorderStyle = BorderStyle.None
    rtbText.Location = New Point(8, 28)
    ' Computed from the form's size at this point. With the 400 by 200 client area and no border
    ' this gives 384 by 164, and the anchors keep those margins when the form is resized.
    rtbText.Size = New Size(Width - 8 - 8, Height - 28 - 8)
    rtbText.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    rtbText.Font = New Font("Verdana", 12)
    rtbText.ContextMenuStrip = contextText
    Controls.Add(rtbText)

    XClose.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    XClose.Text = "x"
    XClose.Cursor = Cursors.Hand
    XClose.AutoSize = True
    ' Placed in the title box's coordinates near its right edge; the right anchor keeps it there
    ' as the title box widens with the form.
    XClose.Location = New Point(374, -3)
    txtTitle.Controls.Add(XClose)

    contextTitle.Items.Add("Stay on Top")
    ' The only title item is looked up by index 0 here and in Note_Load, so it must stay first.
    CType(contextTitle.Items(0), ToolStripMenuItem).CheckOnClick = True

    contextText.ShowImageMargin = False
    contextText.Items.Add("Cut")
    contextText.Items.Add("Copy")
    contextText.Items.Add("Paste")
    contextText.Items.Add("-")
    contextText.Items.Add("Format")
    contextText.Items.Add("Format Painter")
    contextText.Items.Add("-")
    ' The Case Else branch of contextText_ItemClicked passes these item texts unchanged to
    ' setNoteColors, so they must match its Case labels.
    contextText.Items.Add("Blue")
    contextText.Items.Add("Green")
    contextText.Items.Add("Pink")
    contextText.Items.Add("Purple")
    contextText.Items.Add("White")
    contextText.Items.Add("Yellow")

    ' Takes the first row matching the id; if none matches, indexing the empty result throws and
    ' the note is not built.
    noteRow = App.config.Select("noteId = " & id)(0)
    txtTitle.Text = noteRow("noteTitle")
    ' Rtf is assigned before Note_Load attaches the TextChanged handler, so loading the text does
    ' not trigger a save.
    rtbText.Rtf = noteRow("noteText")
    setNoteColors(noteRow("noteBG"))
  End Sub

  ''' <summary>
  ''' Stores the colour name in the row, then gives the title strip and close label the darker shade
  ''' and the form and text box the lighter one. Only the six names in the Case list set shades.
  ''' </summary>
  Sub setNoteColors(noteColor As String)
    noteRow("noteBG") = noteColor
    Dim dark As String = ""
    Dim light As String = ""
    Select Case noteColor
      Case "Blue"
        dark = "c8ebf7"
        light = "d7f1f9"
      Case "Green"
        dark = "c4f6c1"
        light = "d1fecc"
      Case "Pink"
        dark = "f0c3f0"
        light = "f5d2f5"
      Case "Purple"
        dark = "d3ccf2"
        light = "ddd9fd"
      Case "White"
        dark = "f4f4f4"
        light = "fdfdfd"
      Case "Yellow"
        dark = "f7f6b6"
        light = "fcfccb"
    End Select

    txtTitle.BackColor = ColorTranslator.FromHtml("#" & dark)
    XClose.BackColor = txtTitle.BackColor

    BackColor = ColorTranslator.FromHtml("#" & light)
    rtbText.BackColor = Backcolor
  End Sub

  Private Sub Note_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Location = New Point(noteRow("noteX"), noteRow("noteY"))
    Size = New Size(noteRow("noteWidth"), noteRow("noteHeight"))
    ' Example: a saved 400 by 200 note with only a 100 by 100 corner inside any working area
    ' covers 10000 of 80000 pixels. That is below the 16000 needed for 20 percent, so the note is
    ' reset to 100,100 at 400 by 200.
    If IsOnScreen(Location, Size) = False Then
      Location = New Point(100, 100)
      Size = New Size(400, 200)
    End If
    ' Handlers are attached only after the saved bounds are applied, so restoring them does not
    ' write the row back.
    AddHandler LocationChanged, AddressOf Me_LocationChanged
    AddHandler CType(contextTitle.Items(0), ToolStripMenuItem).CheckedChanged, AddressOf contextTitle_CheckedChanged
    AddHandler contextText.ItemClicked, AddressOf contextText_ItemClicked
    AddHandler XClose.Click, AddressOf XClose_Click
    AddHandler rtbText.KeyDown, AddressOf rtbText_KeyDown
    AddHandler rtbText.TextChanged, AddressOf rtbText_TextChanged
    AddHandler txtTitle.KeyDown, AddressOf txtTitle_KeyDown
    AddHandler txtTitle.LostFocus, AddressOf txtTitle_LostFocus
    AddHandler txtTitle.MouseDown, AddressOf txtTitle_MouseDown
  End Sub

  Private Sub Me_LocationChanged(sender As Object, e As EventArgs)
    ' Saves only when the position differs from the row, so moves that end on the stored values
    ' write nothing.
    If Not Me.Left = noteRow("noteX") Or Not Me.Top = noteRow("noteY") Then
      noteRow("noteX") = Me.Left
      noteRow("noteY") = Me.Top
      App.saveConfig(5)
    End If
  End Sub

  ''' <summary>
  ''' Handles ResizeEnd rather than Resize, so the size is stored once per drag instead of at every
  ''' step.
  ''' </summary>
  Private Sub Me_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
    If Not Me.Width = noteRow("noteWidth") Or Not Me.Height = noteRow("noteHeight") Then
      noteRow("noteWidth") = Me.Width
      noteRow("noteHeight") = Me.Height
      App.saveConfig(6)
    End If
  End Sub

  Private Sub Me_closing(sender As Object, e As EventArgs) Handles MyBase.FormClosing
    App.saveConfig(7)
  End Sub

  Private Sub txtTitle_MouseDown(sender As Object, e As MouseEventArgs)
    If e.Button = Windows.Forms.MouseButtons.Left Then
      ' The text box's mouse capture is released first, so the built message passed to DefWndProc
      ' is handled by the form's default window procedure instead of the text box.
      txtTitle.Capture = False
      Dim msg As Message = Message.Create(Handle, &HA1, New IntPtr(2), IntPtr.Zero)
      Me.DefWndProc(msg)
    End If
  End Sub

  ''' <summary>
  ''' Enter commits the title through the same path as leaving the box.
  ''' </summary>
  Private Sub txtTitle_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    If e.KeyCode = Keys.Enter Then
      txtTitle_LostFocus(Nothing, Nothing)
    End If
  End Sub

  Private Sub txtTitle_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
    ' Comparing with the row means Enter followed by a later loss of focus saves only once.
    If Not txtTitle.Text = noteRow("noteTitle") Then
      noteRow("noteTitle") = txtTitle.Text
      App.saveConfig(9)
      App.refreshNoteLabels()
    End If
  End Sub

  Private Sub XClose_Click(sender As Object, e As EventArgs)
    Me.Close()
  End Sub

  Private Sub contextText_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
    Select Case e.ClickedItem.Text

      Case "Cut"
        rtbText.Cut()

      Case "Copy"
        rtbText.Copy()

      Case "Paste"
        rtbText.Paste()

      Case "Format"
        ' The menu is hidden before the modal dialog opens.
        contextText.Hide()
        Dim fdlg As New FontDialog
        fdlg.ShowColor = True
        ' The dialog starts from the current selection's font and colour.
        fdlg.Font = rtbText.SelectionFont
        fdlg.Color = rtbText.SelectionColor
        If fdlg.ShowDialog = DialogResult.OK Then
          rtbText.SelectionFont = fdlg.Font
          rtbText.SelectionColor = fdlg.Color
        End If

      Case "Format Painter"
        contextText.Hide()

        ' The painter state is kept in fields because formatPainter reads it later; formatPainter
        ' is attached to MouseUp here and detaches itself after one use.
        fFont = rtbText.SelectionFont
        fColor = rtbText.SelectionColor

        rtbText.Cursor = Cursors.Hand

        AddHandler rtbText.MouseUp, AddressOf formatPainter

      Case Else
        ' Every item not matched above is treated as a colour name.
        setNoteColors(e.ClickedItem.Text)
        Dim curLoc As Integer = rtbText.SelectionStart
        rtbText.SuspendLayout()
        ' Selecting all the text and setting its highlight to the new body colour makes
        ' highlighted text blend in. The caret is then put back where it was.
        rtbText.SelectAll()
        rtbText.SelectionBackColor = Me.BackColor
        rtbText.DeselectAll()
        rtbText.SelectionStart = curLoc
        rtbText.Focus()
        rtbText.ResumeLayout()
        App.refreshNoteLabels()
    End Select
  End Sub

  Private Sub contextTitle_CheckedChanged(sender As Object, e As EventArgs)
    ' sender is the Stay on Top item, read late-bound.
    Me.TopMost = sender.checked
  End Sub

  Private Sub rtbText_KeyDown(sender As Object, e As KeyEventArgs)
    ' Ctrl+V is handled here instead of by the box, so the same highlight reset used for colour
    ' changes runs after pasting. The caret returns to where the paste began.
    If e.Control And e.KeyCode = Keys.V Then
      e.Handled = True
      Dim curLoc As Integer = rtbText.SelectionStart
      rtbText.SuspendLayout()
      rtbText.Paste()
      rtbText.SelectAll()
      rtbText.SelectionBackColor = Me.BackColor
      rtbText.DeselectAll()
      rtbText.SelectionStart = curLoc
      rtbText.Focus()
      rtbText.ResumeLayout()
    End If
  End Sub

  ''' <summary>
  ''' Runs on every change, so each edit that alters the RTF is saved.
  ''' </summary>
  Private Sub rtbText_TextChanged()
    If Not rtbText.Rtf = noteRow("noteText") Then
      noteRow("noteText") = rtbText.Rtf
      App.saveConfig(4)
    End If
  End Sub

  ''' <summary>
  ''' Adds up the area of the rectangle that lies inside each screen's working area and checks
  ''' whether the total reaches MinPercentOnScreen of the rectangle's own area. A rectangle with
  ''' zero area always passes.
  ''' </summary>
  Public Function IsOnScreen(ByVal RecLocation As Point, ByVal RecSize As Size, Optional ByVal MinPercentOnScreen As Double = 0.2) As Boolean
    Dim sum As Double = 0.0
    Dim r1 As New Rectangle(RecLocation, RecSize)
    For Each s As Screen In Screen.AllScreens
      Dim r2 As Rectangle = Rectangle.Intersect(r1, s.WorkingArea)
      If (r2.Width <> 0) And (r2.Height <> 0) Then sum += (r2.Width * r2.Height)
    Next
    Return (sum >= (r1.Width * r1.Height) * MinPercentOnScreen)
  End Function

  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim handleparam As CreateParams = MyBase.CreateParams
      ' These bits are added to the class style and window style here because both are read when
      ' the window handle is created.
      handleparam.ClassStyle = handleparam.ClassStyle Or &H20000
      handleparam.Style = handleparam.Style Or &H40000
      Return handleparam
    End Get
  End Property

  ''' <summary>
  ''' Applies the captured format to whatever is selected when the button is released, then restores
  ''' the cursor and detaches, so each Format Painter use formats one selection.
  ''' </summary>
  Private Sub formatPainter(sender As Object, e As Windows.Forms.MouseEventArgs)
    rtbText.SelectionFont = fFont
    rtbText.SelectionColor = fColor

    rtbText.Cursor = System.Windows.Forms.Cursors.Default
    RemoveHandler rtbText.MouseUp, AddressOf formatPainter
  End Sub

End Class
