Imports System.IO
Imports System.Reflection

''' <summary>
''' Starts the bar as Program.Main does, on an empty notes folder of its own, and drives it with
''' the events Mono delivers for a user's clicks: the right-click message to a control, then the
''' mouse over and up on a menu item.
''' </summary>
Public MustInherit Class UiTest
  Implements IDisposable

  Protected ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "StickyNotes.Tests", Guid.NewGuid().ToString())
  ''' <summary>The text of the last message box answered.</summary>
  Protected Answered As String
  Private answerer As Timer

  Sub New()
    Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataFolder)
    App = New MainApp
    App.Show()
    Application.DoEvents()
  End Sub

  Sub Dispose() Implements IDisposable.Dispose
    answerer?.Dispose()
    For Each f In Application.OpenForms.Cast(Of Form).ToList()
      f.Dispose()
    Next
    Directory.Delete(DataFolder, True)
  End Sub

  ''' <summary>The notes file the bar writes under this test's folder.</summary>
  Protected ReadOnly Property NotesFile As String
    Get
      Return Directory.GetFiles(DataFolder, "user.config", SearchOption.AllDirectories).Single()
    End Get
  End Property

  Shared Sub CallHidden(target As Object, name As String, ParamArray args() As Object)
    Dim flags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    target.GetType().GetMethods(flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
  End Sub

  ''' <summary>Right-clicks the control and clicks the item of its menu.</summary>
  Shared Sub Choose(source As Control, item As String)
    CallHidden(source, "WndProc", Message.Create(source.Handle, &H7B, source.Handle, New IntPtr(-1)))
    Dim menu = source.ContextMenuStrip
    Dim bounds = menu.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = item).Bounds
    Dim mouse As New MouseEventArgs(MouseButtons.Left, 1, bounds.X + 2, bounds.Y + 2, 0)
    CallHidden(menu, "OnMouseMove", mouse)
    CallHidden(menu, "OnMouseUp", mouse)
  End Sub

  ''' <summary>
  ''' Answers the next modal box as a user does: picks an entry of one of its lists, then presses
  ''' the button.
  ''' </summary>
  Sub Answer(button As String, Optional pick As String = Nothing)
    answerer = New Timer With {.Interval = 50}
    AddHandler answerer.Tick,
      Sub()
        Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
        If box Is Nothing Then Return
        answerer.Stop()
        Answered = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box)
        If pick IsNot Nothing Then
          box.Controls.OfType(Of ListBox).First(Function(l) l.Items.Contains(pick)).SelectedItem = pick
        End If
        box.Controls.OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
      End Sub
    answerer.Start()
  End Sub

  Shared Function Tabs() As List(Of NoteLabel)
    Return App.Controls.Cast(Of NoteLabel).ToList()
  End Function

  ''' <summary>Adds notes with New Note until there is one per title, then names them in order.</summary>
  Shared Sub MakeNotes(ParamArray titles() As String)
    For i = 2 To titles.Length
      Choose(Tabs()(0), "New Note")
    Next
    For Each r As DataRow In App.config.Rows
      r("noteTitle") = titles(r("noteIndex"))
    Next
    App.refreshNoteLabels()
  End Sub

  ''' <summary>
  ''' Titles by noteIndex, checking that the indices run from 0 to Count-1 and, for the running
  ''' bar, that the tabs stand in that order.
  ''' </summary>
  Shared Function Order(Optional table As DataTable = Nothing) As String
    Dim rows = If(table, App.config).Select("", "noteIndex ASC")
    Assert.Equal(Enumerable.Range(0, rows.Length), rows.Select(Function(r) CInt(r("noteIndex"))))
    Dim titles = String.Join(",", rows.Select(Function(r) r("noteTitle")))
    If table Is Nothing Then Assert.Equal(titles, String.Join(",", Tabs().Select(Function(t) t.Text)))
    Return titles
  End Function

  ''' <summary>The notes as the next start reads them back from the notes file.</summary>
  Shared Function Reload() As DataTable
    Using again As New MainApp
      Return again.config
    End Using
  End Function

  ''' <summary>Double-clicks the tab and returns the note window it shows.</summary>
  Shared Function Open(tab As NoteLabel) As Note
    CallHidden(tab, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
    Return Application.OpenForms.OfType(Of Note).Single(Function(n) n.id = tab.Id)
  End Function
End Class
