' Runs a narrow, borderless, topmost strip on the left screen edge that shows sticky notes as
' stacked labels and keeps their data in a DataTable stored as encrypted XML. The constructor
' builds the shared context menu, pins the strip as a shell app bar, creates Rijndael CBC
' transforms, and then either loads the config file or builds an empty table with one new note.
' Each edit (new, delete, move) first changes noteIndex values in the table. It then calls
' refreshNoteLabels to rebuild the labels in index order and saveConfig to rewrite the file.
' Unpinning releases the app bar and starts a timer that slides the strip in and out with the
' cursor.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml

Public Class MainApp
    Inherits Form

    ''' <summary>
    ''' Values follow the shell's app bar message order, so reordering breaks the calls.
    ''' </summary>
    Private Enum ABMsg
        ABM_NEW = 0
        ABM_REMOVE
        ABM_QUERYPOS
        ABM_SETPOS
        ABM_GETSTATE
        ABM_GETTASKBARPOS
        ABM_ACTIVATE
        ABM_GETAUTOHIDEBAR
        ABM_SETAUTOHIDEBAR
        ABM_WINDOWPOSCHANGED
        ABM_SETSTATE
    End Enum

    Private Enum ABNotify
        ABN_STATECHANGE = 0
        ABN_POSCHANGED
        ABN_FULLSCREENAPP
        ABN_WINDOWARRANGE
    End Enum

    ''' <summary>
    ''' These values fill the uEdge field, and ABSetPos uses only ABE_LEFT, which docks the bar to
    ''' the left edge.
    ''' </summary>
    Private Enum ABEdge
        ABE_LEFT = 0
        ABE_TOP
        ABE_RIGHT
        ABE_BOTTOM
    End Enum

    'Struct is NOT bound on 8 byte boundaries as the online
    'Microsoft example suggests.
    Private Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Passed by reference to SHAppBarMessage, so the field order must match the native structure.
    ''' Each caller sets cbSize to Marshal.SizeOf of it before the call.
    ''' </summary>
    Private Structure APPBARDATA
        Dim cbSize As Integer
        Dim hWnd As IntPtr
        Dim uCallbackMessage As Integer
        Dim uEdge As Integer
        Dim rc As RECT
        Dim lParam As IntPtr
    End Structure

    Private enc As UTF8Encoding
    Private encryptor As ICryptoTransform
    Private decryptor As ICryptoTransform

    Private configFile As String = Application.LocalUserAppDataPath.Replace(Application.ProductVersion, "user.config")

    Public Declare Auto Function GetCursorPos Lib "User32.dll" (ByRef lpPoint As Point) As Integer

    Private Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer

    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer

    Private Declare Function MoveWindow Lib "user32" (ByVal hwnd As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer

    Private curPos As Point
    Private cursorTimer As New Timer
    ''' <summary>
    ''' -999 marks this form as the main strip. Hide All closes every open form whose id differs,
    ''' and the double-click handler matches form ids against label ids.
    ''' </summary>
    Public id As Integer = -999

    Public config As New DataTable()
    Private pinned As Boolean = True
    Private contextMain As New ContextMenuStrip

    ''' <summary>
    ''' The id returned by RegisterWindowMessage, which is handed to the shell as the app bar
    ''' callback message.
    ''' </summary>
    Dim uCallBack As Integer

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' Clearing the caption and border bits on top of FixedToolWindow leaves only a client
            ' area, so the strip's visible width is its 25-pixel size.
            Dim cp As CreateParams = MyBase.CreateParams

            cp.Style = cp.Style And Not &HC00000      ' turn off WS_CAPTION 
            cp.Style = cp.Style And Not &H800000 ' Turn off WS_BORDER

            Return cp
        End Get
    End Property

    Public Sub New()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.MinimumSize = New Size(1, 1)
        ' The width of 25 is also the width reserved by ABSetPos, and it is the cursor threshold
        ' in cursorTimer_Tick.
        Me.Size = New Size(25, Screen.PrimaryScreen.WorkingArea.Height)
        ' Using the back colour as the transparency key makes the form background see-through, so
        ' only the labels show.
        Me.TransparencyKey = Me.BackColor
        Me.TopMost = True
        Me.DoubleBuffered = True

        ' Closing the form calls unpin, which releases the app bar reservation.
        AddHandler Me.FormClosing, AddressOf unpin


        'Set up context menu
        cursorTimer.Interval = 10
        ' While unpinned, the tick polls the cursor position every 10 ms.
        AddHandler cursorTimer.Tick, AddressOf cursorTimer_Tick
        contextMain.ShowImageMargin = False
        AddHandler contextMain.ItemClicked, AddressOf contextMain_ItemClicked

        contextMain.Items.Add("New Note")
        contextMain.Items.Add("Delete Note")
        contextMain.Items.Add("Hide All")
        contextMain.Items.Add("-")
        contextMain.Items.Add("Move Up")
        contextMain.Items.Add("Move Down")
        contextMain.Items.Add("Move to Top")
        contextMain.Items.Add("Move to Bottom")
        contextMain.Items.Add("-")
        ' The item starts as "UnPin" because pin() runs next. Its text toggles between Pin and
        ' UnPin, and the click handler dispatches on that text, so the strings must match.
        contextMain.Items.Add("UnPin")

        ' pin() uses Me.Handle, and reading Handle creates the window at this point.
        pin()
        contextMain.Items.Add("About")
        contextMain.Items.Add("Exit")

        'CREATE KEY
        Dim key() As Byte = New Byte(31) {} 'Placeholder: 32-byte key
        Dim IV() As Byte = New Byte(15) {} 'Placeholder: 16-byte IV

        Dim cipher As New RijndaelManaged

        cipher.Mode = CipherMode.CBC

        enc = New UTF8Encoding

        ' Both transforms come from the same key and IV and are kept in fields, so saveConfig and
        ' the load below use matching settings.
        encryptor = cipher.CreateEncryptor(key, IV)
        decryptor = cipher.CreateDecryptor(key, IV)

        'load config
        If File.Exists(configFile) Then
            'Read and decrypt config file
            Dim encFile As Byte() = Convert.FromBase64String(File.ReadAllText(configFile))
            Dim memEncStream As New MemoryStream(encFile)

            Dim csDecrypt As New CryptoStream(memEncStream, decryptor, CryptoStreamMode.Read)
            Dim bytesDec As Byte() = New Byte(encFile.Length) {}
            ' The plaintext left after padding is removed is never longer than the ciphertext.
            ' decSize, not the buffer length, bounds what is passed on.
            Dim decSize As Integer = csDecrypt.Read(bytesDec, 0, bytesDec.Length)

            Dim memDecStream As New MemoryStream(enc.GetBytes(enc.GetString(bytesDec, 0, decSize)))
            Using memDecStream
                Dim readerSettings As New XmlReaderSettings
                ' With DTDs prohibited and no resolver, the reader processes no DTDs and fetches
                ' no external entities.
                readerSettings.DtdProcessing = DtdProcessing.Prohibit
                readerSettings.XmlResolver = Nothing
                ' ReadXml rebuilds the table and its columns from the schema that saveConfig
                ' writes inline.
                config.ReadXml(XmlReader.Create(memDecStream, readerSettings))
            End Using

            memEncStream.Close()
            csDecrypt.Close()

            refreshNoteLabels()
        Else
            'Setup default config
            config = New DataTable
            config.TableName = "conig"
            config.Columns.Add("noteID")
            ' noteID counts up from 1, so a row added with Nothing in that column gets the next
            ' number. Within a run, ids are not reused after a delete.
            config.Columns("noteID").AutoIncrement = True
            config.Columns("noteID").AutoIncrementSeed = 1
            config.Columns("noteID").AutoIncrementStep = 1
            ' noteIndex is the only typed column, and the others default to strings. The Integer
            ' type keeps sorting and the += and -= arithmetic numeric.
            config.Columns.Add("noteIndex", GetType(Integer))
            config.Columns.Add("noteX")
            config.Columns.Add("noteY")
            config.Columns.Add("noteWidth")
            config.Columns.Add("noteHeight")
            config.Columns.Add("noteTitle")
            config.Columns.Add("noteBG")
            config.Columns.Add("noteText")

            newNote()
        End If

    End Sub

    Private Sub newNote()
        ' Because the index equals the current row count, the new note goes last: with notes
        ' indexed 0–2 it gets 3. It starts at 100,100 with size 400x200, titled Untitled, coloured
        ' Blue, with empty text.
        config.Rows.Add(Nothing, config.Rows.Count, 100, 100, 400, 200, "Untitled", "Blue", "")
        refreshNoteLabels()
        ' The argument is only printed to the debug output, and it tags which action saved.
        saveConfig(1)
    End Sub

    Public Sub refreshNoteLabels()
        ' Labels are rebuilt from the table on each call, so a label holds nothing that its row
        ' does not.
        Controls.Clear()
        ' The empty filter selects every row, and sorting by noteIndex gives the stacking order.
        Dim dr() As DataRow = config.Select("", "noteIndex ASC")
        For Each r As DataRow In dr
            createNoteLabel(CStr(r("noteId")), CStr(r("noteTitle")), getColorHex(CStr(r("noteBG"))))
        Next

        ' The last label's end is estimated as its Top plus its rendered text width plus 30, the
        ' same spacing that createNoteLabel uses. delta is how far that end passes the form's
        ' height.
        Dim delta As Integer = Controls(Controls.Count - 1).Top + TextRenderer.MeasureText(Controls(Controls.Count - 1).Text, Controls(Controls.Count - 1).Font).Width + 30 - Me.Height
        If delta > 0 Then
            For index As Integer = 1 To Controls.Count - 1
                ' Label i moves up by i shares of delta. With delta 90 and 4 labels, labels 1, 2
                ' and 3 move up 30, 60 and 90, so the last one ends at the edge and the gaps
                ' shrink evenly.
                Controls(index).Top -= (delta / (Controls.Count - 1)) * index
            Next
        End If
    End Sub

    Private Sub createNoteLabel(noteId As String, noteName As String, noteColor As String)
        Dim lbl As New NoteLabel(CInt(noteId), noteName, noteColor)

        lbl.Font = New Font("Vendana", 14)
        ' All labels share one menu, and the menu handlers find the note through SourceControl.
        lbl.ContextMenuStrip = contextMain
        If Controls.Count > 0 Then
            ' The first label stays at Top 0. Each later label starts at the previous one's Top
            ' plus that label's measured text width plus 30.
            lbl.Top = Controls(Controls.Count - 1).Top + TextRenderer.MeasureText(Controls(Controls.Count - 1).Text, Controls(Controls.Count - 1).Font).Width + 30
        End If
        AddHandler lbl.After_paint, AddressOf lbl_AfterPaint
        AddHandler lbl.MouseClick, AddressOf lbl_MouseClick 'Brings label to front
        AddHandler lbl.MouseDoubleClick, AddressOf lbl_MouseDoubleClick

        Controls.Add(lbl)
    End Sub

    ''' <summary>
    ''' Acts only when the event comes from the last label. It then unhooks that label's handler and
    ''' invalidates every control, so all labels repaint once after the last has painted.
    ''' </summary>
    Private Sub lbl_AfterPaint(id As Integer)
        Dim lbl As NoteLabel = CType(Controls(Controls.Count - 1), NoteLabel)
        If id = lbl.Id Then
            For Each c In Me.Controls
                RemoveHandler lbl.After_paint, AddressOf lbl_AfterPaint
                c.invalidate()
            Next
        End If
    End Sub

    Private Sub deleteNote(noteId As String)
        ' Takes the first row that matches the id. If no row matches, indexing the empty result
        ' throws.
        Dim dr As DataRow = config.Select("noteId = " & noteId)(0)
        Dim drU() As DataRow = config.Select("noteIndex > " & dr("noteIndex"))

        'Reduce noteIndex of all higher indices
        For Each r As DataRow In drU
            ' Keeps the indices contiguous: deleting index 1 of 0..3 turns 2 and 3 into 1 and 2.
            r("noteIndex") -= 1
        Next

        dr.Delete()
        ' Delete only marks the row. AcceptChanges removes it so that Rows.Count reflects the
        ' deletion.
        config.AcceptChanges()

        '''''''''''''''''''''''''''''''''''''''''
        'Add new Untitled note if deleted all 
        '''''''''''''''''''''''''''''''''''''''''
        If config.Rows.Count > 0 Then
            refreshNoteLabels()
        Else
            newNote()
        End If

        saveConfig(2)

    End Sub

    Private Sub moveNote(noteId As String, moveIndex As String)
        ' Any exception leaves without refreshing or saving. For example, UP on index 0 selects
        ' noteIndex = -1, finds no row, and throws on (0).
        Try
            Dim dr As DataRow = config.Select("noteId = " & noteId)(0)
            Dim drT As DataRow
            Select Case moveIndex
                Case "UP"
                    drT = config.Select("noteIndex = " & dr("noteIndex") - 1)(0)
                    dr("noteIndex") -= 1
                    drT("noteIndex") += 1
                Case "DOWN"
                    drT = config.Select("noteIndex = " & dr("noteIndex") + 1)(0)
                    dr("noteIndex") += 1
                    drT("noteIndex") -= 1
                Case "TOP"
                    ' Notes above this one shift down by one and this note takes 0. Moving index 2
                    ' of 0..3 gives it 0 and turns 0 and 1 into 1 and 2.
                    Dim drU() As DataRow = config.Select("noteIndex < " & dr("noteIndex"))
                    dr("noteIndex") = 0
                    For Each r As DataRow In drU
                        r("noteIndex") += 1
                    Next
                Case "BOTTOM"
                    Dim drU() As DataRow = config.Select("noteIndex > " & dr("noteIndex"))
                    ' Rows.Count - 1 is the last index because the indices run contiguously from
                    ' 0.
                    dr("noteIndex") = config.Rows.Count - 1
                    For Each r As DataRow In drU
                        r("noteIndex") -= 1
                    Next
            End Select
        Catch ex As Exception
            Exit Sub
        End Try

        refreshNoteLabels()
        saveConfig(3)
    End Sub

    Private Sub contextMain_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
        ' sender is the ContextMenuStrip. Its SourceControl is the right-clicked label, and that
        ' label's late-bound Id is the note id.
        Select Case e.ClickedItem.Text
            Case "New Note"
                newNote()
            Case "Delete Note"
                If MsgBox("Delete this note?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                    deleteNote(sender.sourceControl.Id)
                End If
            Case "Hide All"
                Dim fList As New List(Of Form)
                ' Forms are collected first and closed afterwards, because closing a form changes
                ' OpenForms during enumeration. The main strip's -999 keeps it open.
                For Each f In Application.OpenForms
                    If Not f.id = -999 Then
                        fList.Add(f)
                    End If
                Next

                For Each f In fList
                    f.Close()
                Next
            Case "Move Up"
                moveNote(sender.sourceControl.Id, "UP")
            Case "Move Down"
                moveNote(sender.sourceControl.Id, "DOWN")
            Case "Move to Top"
                moveNote(sender.sourceControl.Id, "TOP")
            Case "Move to Bottom"
                moveNote(sender.sourceControl.Id, "BOTTOM")
            Case "Pin"
                'Pin
                e.ClickedItem.Text = "UnPin"
                pin()
            Case "UnPin"
                'Unpin
                e.ClickedItem.Text = "Pin"
                unpin()
            Case "About"
                ' Closes the menu before the message box appears.
                sender.close()
                MsgBox("StickyNotes" & vbNewLine & "version " & Application.ProductVersion & vbNewLine & "Copyright © Example Author" & vbNewLine & "https://apps.example/StickyNotes/", MsgBoxStyle.Information, "About")
            Case "Exit"
                Application.Exit()
        End Select
    End Sub

    Private Sub lbl_MouseClick(sender As Object, e As MouseEventArgs)
        sender.bringtofront()
        sender.Invalidate()
    End Sub

    Private Sub lbl_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        'Check if a note window is already open
        For Each f In Application.OpenForms
            If f.id = sender.id Then
                f.BringToFront()
                Return
            End If
        Next

        Dim note As New Note(sender.id)
        note.Show()
        ' Focusing the text box lets typing go straight into the note.
        note.rtbText.Focus()
    End Sub
    ''' <summary>
    ''' Maps the colour names stored in noteBG to hex strings without a '#'. Any other name gives
    ''' "000000".
    ''' </summary>
    Private Function getColorHex(color As String) As String
        Select Case color
            Case "Blue"
                Return "d7f1f9"
            Case "Green"
                Return "d1fecc"
            Case "Pink"
                Return "f5d2f5"
            Case "Purple"
                Return "ddd9fd"
            Case "White"
                Return "fdfdfd"
            Case "Yellow"
                Return "fcfccb"
        End Select
        Return "000000"
    End Function
    ''' <summary>
    ''' Writes the whole table with its schema inline so that loading restores the column types. The
    ''' XML is then encrypted with the shared encryptor and stored as Base64 text, overwriting the
    ''' file.
    ''' </summary>
    Public Sub saveConfig(Optional ByVal caller As Integer = 0)
        Debug.Print(caller)
        Dim configXML As String
        Using memStream As New MemoryStream
            config.WriteXml(memStream, XmlWriteMode.WriteSchema)
            configXML = System.Text.Encoding.UTF8.GetString(memStream.ToArray)
        End Using

        'Use encryption while writing to file
        Dim memEncStream As New MemoryStream
        Dim csEncrypt As New CryptoStream(memEncStream, encryptor, CryptoStreamMode.Write)

        Dim xmlBytes As Byte() = enc.GetBytes(configXML)
        csEncrypt.Write(xmlBytes, 0, xmlBytes.Length)
        ' FlushFinalBlock writes the last padded block. Without it, ToArray would miss the final
        ' block.
        csEncrypt.FlushFinalBlock()
        File.WriteAllText(configFile, Convert.ToBase64String(memEncStream.ToArray()))

        memEncStream.Close()
        csEncrypt.Close()
    End Sub

    ''' <summary>
    ''' With the strip at Left -30, touching the screen's left edge (X = 0) shows it at 0. Moving
    ''' more than 25 px right hides it again, unless the context menu is open.
    ''' </summary>
    Private Sub cursorTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        GetCursorPos(curPos)

        If curPos.X = 0 Then
            Me.Left = 0
        ElseIf curPos.X > 25 And Not contextMain.Visible Then
            Me.Left = -30
        End If
    End Sub
    ''' <summary>
    ''' Reserves the left strip through the shell, stops cursor polling and fixes the form at the
    ''' left edge.
    ''' </summary>
    Private Sub pin()
        CreateAppBar()
        cursorTimer.Stop()

        Me.Left = 0
        pinned = True
    End Sub
    ''' <summary>
    ''' ABM_REMOVE releases the reserved strip. The form then moves to -30, past its 25-pixel width,
    ''' until the timer brings it back.
    ''' </summary>
    Private Sub unpin()
        Dim abData As New APPBARDATA
        abData.cbSize = Marshal.SizeOf(abData)
        abData.hWnd = Me.Handle
        SHAppBarMessage(ABMsg.ABM_REMOVE, abData)

        cursorTimer.Start()

        pinned = False
        Me.Left = -30
    End Sub
    Private Sub CreateAppBar()
        Dim abd As New APPBARDATA
        abd.cbSize = Marshal.SizeOf(abd)
        abd.hWnd = Me.Handle

        uCallBack = RegisterWindowMessage("AppBarMessage")
        abd.uCallbackMessage = uCallBack

        ' Registration must come before any position query.
        SHAppBarMessage(ABMsg.ABM_NEW, abd)
        ABSetPos()
    End Sub

    Private Sub ABSetPos()
        Dim abd As New APPBARDATA()
        abd.cbSize = Marshal.SizeOf(abd)
        abd.hWnd = Me.Handle
        ' Proposes a strip on the left edge that spans the primary monitor's height and the form's
        ' width.
        abd.uEdge = ABEdge.ABE_LEFT
        abd.rc.top = 0
        abd.rc.bottom = SystemInformation.PrimaryMonitorSize.Height
        abd.rc.left = 0
        abd.rc.right = Me.Size.Width
        ' The shell may shift rc to avoid other bars. right is then recomputed from the returned
        ' left so the width stays the form width.
        SHAppBarMessage(ABMsg.ABM_QUERYPOS, abd)
        abd.rc.right = abd.rc.left + Me.Size.Width
        ' ABM_SETPOS reserves the strip. MoveWindow then places the form in the granted rectangle.
        SHAppBarMessage(ABMsg.ABM_SETPOS, abd)
        MoveWindow(abd.hWnd, abd.rc.left, abd.rc.top, abd.rc.right - abd.rc.left, abd.rc.bottom - abd.rc.top, True)
    End Sub
End Class
