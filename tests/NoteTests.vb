''' <summary>The jobs of a note window (Note.vb), opened by double-clicking its tab.</summary>
Public Class NoteTests
  Inherits UiTest

  ''' <summary>
  ''' VB runs field initializers after the base constructor, so the bar and its first tab already
  ''' exist when Open double-clicks it.
  ''' </summary>
  Private ReadOnly note As Note = Open(Tabs()(0))

  Private ReadOnly Property Title As TextBox
    Get
      Return note.Controls.OfType(Of TextBox).Single()
    End Get
  End Property

  <Fact>
  Sub TypingSavesTheTextAsRtf()
    ' SelectedText inserts at the caret as typing does; reloading right away shows the text is
    ' saved without closing the window.
    note.rtbText.SelectedText = "milk"
    Dim stored As String = Reload().Rows(0)("noteText")
    Assert.StartsWith("{\rtf", stored)
    Assert.Contains("milk", stored)
  End Sub

  <Fact>
  Sub EnterInTheTitleSavesItAndRenamesTheTab()
    Title.Text = "Shopping"
    ' Enter is sent straight to OnKeyDown; it must both save the title and rename the tab.
    CallHidden(Title, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    Assert.Equal("Shopping", Tabs()(0).Text)
    Assert.Equal("Shopping", Order(Reload()))
  End Sub

  <Fact>
  Sub ColourItemRecoloursTheNoteAndItsTabAndTheCloseSavesIt()
    Choose(note.rtbText, "Pink")
    Assert.Equal(ColorTranslator.FromHtml("#f5d2f5"), note.BackColor)
    Assert.Equal("f5d2f5", Tabs()(0).color)
    note.Close()
    ' noteBG is saved by colour name, while the tab keeps the hex value.
    Assert.Equal("Pink", Reload().Rows(0)("noteBG"))
  End Sub

  <Fact>
  Sub EachColourGivesTheTabTheNoteBodyColour()
    Dim seen As New List(Of Color)
    For Each name In {"Blue", "Green", "Pink", "Purple", "White", "Yellow"}
      Choose(note.rtbText, name)
      ' The tab's color has no leading '#', so one is added before FromHtml.
      Assert.Equal(note.BackColor, ColorTranslator.FromHtml("#" & Tabs()(0).color))
      seen.Add(note.BackColor)
    Next
    ' All six items must give distinct colours.
    Assert.Equal(6, seen.Distinct().Count())
  End Sub

  <Fact>
  Sub CutCopyPasteAndCtrlV()
    note.rtbText.Text = "abc def"
    note.rtbText.Select(0, 4)
    Choose(note.rtbText, "Copy")
    note.rtbText.Select(7, 0)
    Choose(note.rtbText, "Paste")
    ' Copy takes "abc " and pastes it at offset 7, the end; Trim drops the trailing space, giving
    ' "abc defabc".
    Assert.Equal("abc defabc", note.rtbText.Text.Trim())
    note.rtbText.Select(0, 4)
    Choose(note.rtbText, "Cut")
    Assert.Equal("defabc", note.rtbText.Text.Trim())
    note.rtbText.Select(0, 0)
    ' The clipboard still holds "abc " from Cut, so Ctrl+V at offset 0 restores "abc defabc".
    CallHidden(note.rtbText, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.V))
    Assert.Equal("abc defabc", note.rtbText.Text.Trim())
  End Sub

  <Fact>
  Sub FormatAppliesTheDialogsFontToTheSelection()
    note.rtbText.Text = "abc def"
    note.rtbText.Select(0, 3)
    ' The font dialog's list gets Bold before OK is pressed.
    Answer("OK", "Bold")
    Choose(note.rtbText, "Format")
    Assert.True(note.rtbText.SelectionFont.Bold)
    note.rtbText.Select(4, 3)
    ' Only the selected "abc" changes; "def" stays regular.
    Assert.False(note.rtbText.SelectionFont.Bold)
  End Sub

  <Fact>
  Sub FormatPainterCopiesTheFormatToTheNextSelectionOnce()
    note.rtbText.Text = "aaa bbb ccc"
    note.rtbText.Select(0, 3)
    note.rtbText.SelectionFont = New Font(note.rtbText.Font, FontStyle.Bold)
    ' Format Painter takes the bold format of "aaa"; the next mouse-up applies it to "bbb", and
    ' the one after leaves "ccc" unchanged, so it works once only.
    Choose(note.rtbText, "Format Painter")
    note.rtbText.Select(4, 3)
    CallHidden(note.rtbText, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    Assert.True(note.rtbText.SelectionFont.Bold)
    note.rtbText.Select(8, 3)
    CallHidden(note.rtbText, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    Assert.False(note.rtbText.SelectionFont.Bold)
  End Sub

  <Fact>
  Sub StayOnTopToggles()
    Choose(Title, "Stay on Top")
    Assert.True(note.TopMost)
    Choose(Title, "Stay on Top")
    Assert.False(note.TopMost)
  End Sub

  <Fact>
  Sub MovingResizingAndClosingSaveTheNote()
    ' Setting Location alone saves it, while the size is saved only through OnResizeEnd.
    note.Location = New Point(220, 130)
    Dim row = Reload().Rows(0)
    Assert.Equal(New Point(220, 130), New Point(row("noteX"), row("noteY")))
    note.Size = New Size(300, 150)
    CallHidden(note, "OnResizeEnd", EventArgs.Empty)
    row = Reload().Rows(0)
    Assert.Equal(New Size(300, 150), New Size(row("noteWidth"), row("noteHeight")))
    App.config.Rows(0)("noteTitle") = "Kept"
    ' The close button is the only Label inside the title box; "Kept" surviving shows the close
    ' saves without writing the title box text over it.
    CallHidden(Title.Controls.OfType(Of Label).Single(), "OnClick", EventArgs.Empty)
    Assert.False(note.Visible)
    Assert.Equal("Kept", Reload().Rows(0)("noteTitle"))
  End Sub
End Class
