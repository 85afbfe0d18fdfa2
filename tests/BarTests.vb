Imports System.IO

''' <summary>The jobs of the bar and its tab menu (MainApp.vb, NoteLabel.vb).</summary>
Public Class BarTests
  Inherits UiTest

  <Fact>
  Sub StartDocksOneUntitledBlueTabAndWritesTheNotesFileEncrypted()
    ' Single() fails unless exactly one tab exists, which is what a start on the empty data folder
    ' made by UiTest must give.
    Dim tab = Tabs().Single()
    Assert.Equal("Untitled", tab.Text)
    Assert.Equal("d7f1f9", tab.color)
    ' A Left of 0 is the docked place; the UnPin test shows the undocked bar at -30.
    Assert.Equal(0, App.Left)
    Dim stored = File.ReadAllText(NotesFile)
    ' The stored file never holds the title in plain text, yet a fresh MainApp still reads noteBG
    ' back from it.
    Assert.DoesNotContain("Untitled", stored)
    Assert.Equal("Blue", Reload().Rows(0)("noteBG"))
  End Sub

  <Fact>
  Sub ReloadReadsBackTheSameNotes()
    MakeNotes("Shopping", "Calls")
    ' Moving the second tab to the top makes "Calls" first, so the reload is checked against
    ' noteIndex order rather than creation order.
    Choose(Tabs()(1), "Move to Top")
    App.config.Rows(0)("noteBG") = "Pink"
    App.config.Rows(0)("noteText") = "{\rtf1 milk}"
    App.saveConfig()
    Dim again As New MainApp
    Assert.Equal({"Calls", "Shopping"}, again.Controls.Cast(Of NoteLabel).Select(Function(t) t.Text))
    ' Rows are compared as pipe-joined item arrays, so every column, noteText and noteBG included,
    ' must come back with the same values in the same order.
    Assert.Equal(App.config.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)),
                 again.config.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    again.Dispose()
  End Sub

  <Fact>
  Sub NewNoteAddsAnUntitledBlueTabAtTheEnd()
    MakeNotes("Shopping")
    Choose(Tabs()(0), "New Note")
    Assert.Equal("Shopping,Untitled", Order())
    Assert.Equal("d7f1f9", Tabs()(1).color)
    Assert.Equal("Shopping,Untitled", Order(Reload()))
  End Sub

  <Fact>
  Sub DeleteNoteAsksAndOnOkRemovesTheNoteAndClosesTheGap()
    MakeNotes("A", "B", "C")
    ' Answer arms its timer first because Choose blocks inside the modal box until the timer
    ' presses a button; Cancel must leave all three notes.
    Answer("Cancel")
    Choose(Tabs()(1), "Delete Note")
    Assert.Equal("Delete this note?", Answered)
    Assert.Equal("A,B,C", Order())
    Answer("OK")
    Choose(Tabs()(1), "Delete Note")
    ' Deleting B moves C from noteIndex 2 to 1, and Order asserts the indices run 0 to Count-1
    ' with no gap.
    Assert.Equal("A,C", Order())
    Assert.Equal("A,C", Order(Reload()))
  End Sub

  <Fact>
  Sub DeletingTheLastNoteLeavesANewUntitledNote()
    MakeNotes("Only")
    Dim id = Tabs()(0).Id
    Answer("OK")
    Choose(Tabs()(0), "Delete Note")
    Assert.Equal("Untitled", Order())
    ' A different Id shows the Untitled note is a new row, not the old one renamed.
    Assert.NotEqual(id, Tabs()(0).Id)
    Assert.Equal("Untitled", Order(Reload()))
  End Sub

  <Fact>
  Sub HideAllClosesEveryNoteWindowAndKeepsTheBar()
    MakeNotes("A", "B")
    Open(Tabs()(0))
    Open(Tabs()(1))
    Choose(Tabs()(0), "Hide All")
    Assert.Empty(Application.OpenForms.OfType(Of Note))
    Assert.True(App.Visible)
  End Sub

  <Fact>
  Sub MovesReorderTheTabsAndKeepNoteIndexContiguous()
    MakeNotes("A", "B", "C")
    ' Trace: A,B,C; A to bottom gives B,C,A; A up gives B,A,C; C to top gives C,B,A; C down gives
    ' B,C,A.
    Choose(Tabs()(0), "Move to Bottom")
    Assert.Equal("B,C,A", Order())
    Choose(Tabs()(2), "Move Up")
    Assert.Equal("B,A,C", Order())
    Choose(Tabs()(2), "Move to Top")
    Assert.Equal("C,B,A", Order())
    Choose(Tabs()(0), "Move Down")
    Assert.Equal("B,C,A", Order())
    Assert.Equal("B,C,A", Order(Reload()))
  End Sub

  <Fact>
  Sub MovingTheFirstUpOrTheLastDownChangesNothing()
    MakeNotes("A", "B")
    Dim stored = NotesFile
    ' With the file deleted, any save would create it again, so its absence afterwards shows
    ' neither edge move saved.
    File.Delete(stored)
    Choose(Tabs()(0), "Move Up")
    Choose(Tabs()(1), "Move Down")
    Assert.Equal("A,B", Order())
    Assert.False(File.Exists(stored))
  End Sub

  <Fact>
  Sub TabsFollowNoteIndexPastTenNotes()
    Dim titles = Enumerable.Range(0, 12).Select(Function(i) "N" & i).ToArray()
    MakeNotes(titles)
    ' Twelve notes give two-digit indices; N11 to the top must give N11,N0..N10, so tabs and
    ' indices follow numeric order, not text order where 10 sorts before 2.
    Choose(Tabs()(11), "Move to Top")
    Assert.Equal("N11," & String.Join(",", titles.Take(11)), Order())
  End Sub

  <Fact>
  Sub UnPinHidesTheBarAwayFromTheEdgeAndPinDocksItAgain()
    Choose(Tabs()(0), "UnPin")
    Assert.Equal(-30, App.Left)
    ' At x=0 the bar slides out, and at x=300 it slides back; WaitFor pumps messages so this can
    ' happen while the test waits.
    Cursor.Position = New Point(0, 300)
    WaitFor(Function() App.Left = 0)
    Cursor.Position = New Point(300, 300)
    WaitFor(Function() App.Left = -30)
    Choose(Tabs()(0), "Pin")
    Assert.Equal(0, App.Left)
    ' After Pin the tab menu offers UnPin again.
    Assert.Contains("UnPin", Tabs()(0).ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
  End Sub

  <Fact>
  Sub AboutShowsNameVersionAndCopyright()
    Answer("OK")
    Choose(Tabs()(0), "About")
    Assert.StartsWith("StickyNotes" & vbNewLine & "version " & Application.ProductVersion & vbNewLine & "Copyright", Answered)
  End Sub

  <Fact>
  Sub ExitEndsTheProgram()
    ' The bar from the base constructor is disposed so Program.Main can build its own;
    ' Application.Run blocks until that bar closes.
    App.Dispose()
    Dim ticks = 0
    Dim exitClick As New Timer With {.Interval = 500}
    ' The first tick clicks Exit; a second one only comes while the program still runs.
    AddHandler exitClick.Tick, Sub()
                                 ticks += 1
                                 ' A second tick closes the bar, so a failed Exit ends in a wrong
                                 ' count instead of a hang.
                                 If ticks = 1 Then Choose(Tabs()(0), "Exit") Else App.Close()
                               End Sub
    exitClick.Start()
    Program.Main()
    exitClick.Dispose()
    Assert.Equal(1, ticks)
  End Sub

  <Fact>
  Sub ClickingATabBringsItToTheFront()
    MakeNotes("A", "B")
    CallHidden(Tabs()(1), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    ' Control index 0 is the front of the z-order, so B there means the click raised its tab.
    Assert.Equal("B", App.Controls(0).Text)
  End Sub

  <Fact>
  Sub DoubleClickOpensTheNoteAtItsPlaceOnceOnly()
    App.config.Rows(0)("noteX") = 200
    App.config.Rows(0)("noteWidth") = 300
    Dim note = Open(Tabs()(0))
    ' A new note defaults to 100,100 with size 400 by 200; only X and width were changed, giving
    ' 200,100,300,200.
    Assert.Equal(New Rectangle(200, 100, 300, 200), note.Bounds)
    Open(Tabs()(0))
    ' The second double-click must reuse the open window; Single fails if two exist.
    Assert.Single(Application.OpenForms.OfType(Of Note))
  End Sub

  <Fact>
  Sub NoteMostlyOffScreenOpensAtTheDefaultPlace()
    App.config.Rows(0)("noteX") = Screen.PrimaryScreen.Bounds.Width - 50
    ' At screen width minus 50, only 50 of the 400 pixels stay on screen, so the stored X is
    ' ignored and the default place is used.
    Assert.Equal(New Rectangle(100, 100, 400, 200), Open(Tabs()(0)).Bounds)
  End Sub

  ''' <summary>
  ''' Polls every 10 ms for up to 5 seconds, then asserts once more, so a timeout fails instead of
  ''' passing silently.
  ''' </summary>
  Shared Sub WaitFor(condition As Func(Of Boolean))
    Dim deadline = Now.AddSeconds(5)
    Do Until condition() OrElse Now > deadline
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    Loop
    Assert.True(condition())
  End Sub
End Class
