' Implements a videotex terminal window. It opens a TCP connection, feeds each received chunk
' through a character interpreter into a 25-row by 40-column page held in currentPP, and draws
' that page as a bitmap through TeletextRenderer. A background thread steps blinkStatus and
' redraws roughly six times a second. A timer refreshes the status bar, and once a second passes
' with no new data during a download it parses the page as a telesoftware frame, appends the
' decoded bytes to a file and sends the keys that request the next frame. Keystrokes and menu
' commands become the codes sent to the server, and pages can be loaded and saved as tagged text,
' exported as images, printed, or packed into a six-bit-symbol hash. Form1_Load has to run before
' any redraw, because it creates the renderer and sizes currentPP.row.
Imports SimpleTcp
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Web
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports KGySoft.Drawing.Imaging
Imports KGySoft.Drawing

Partial Public Class FormMain
    ''' <summary>
    ''' Serves as the application key for GetSetting and SaveSetting and for the command bar layout,
    ''' and is printed as the heading on printed pages.
    ''' </summary>
    Public Const APP_NAME = "vtx-client"

    ''' <summary>
    ''' Read by Connect and shown in the status bar; the Connect menu command only calls Connect
    ''' when this is non-empty and connectPort is non-zero.
    ''' </summary>
    Public connectServer As String = ""
    Public connectPort As Integer
    ''' <summary>
    ''' When True, Connected skips the three-byte sequence it otherwise sends right after the
    ''' connection is made.
    ''' </summary>
    Public connectSlow As Boolean

    ' 0 = offline, 1 = connecting, 2 = connected
    Dim connectionState As Integer = 0

    ''' <summary>
    ''' One page: metadata strings that map to the PN, CT, DE, PS and FL lines of the saved text
    ''' format, plus row(), one string per row with one character per cell. Form1_Load sizes row to
    ''' 25 entries (0 to 24) and LoadData builds pages with 29.
    ''' </summary>
    Public Structure PageProperties
        Public Details As String
        Public Caption As String
        Public PageNumber As String
        Public Subtitle As String
        Public Flags As String
        Public row() As String
    End Structure
    ''' <summary>
    ''' The page on screen. The byte interpreter, LoadData and DecodeEditTFPageFormat write it; the
    ''' renderer, SaveData, the encoders and the downloader read it.
    ''' </summary>
    Dim currentPP As PageProperties
    ''' <summary>
    ''' Starts at 10 and is recomputed by CalculateCurrentFontSize each time the command bars
    ''' resize.
    ''' </summary>
    Dim currentFontSize As Integer = 10
    ''' <summary>
    ''' Cell size in pixels, set together with currentFontSize and used by UpdateCursorPosition to
    ''' size and place the cursor box; both stay 0 until the first resize.
    ''' </summary>
    Dim rowHeight As Integer
    Dim columnWidth As Integer
    ''' <summary>
    ''' Cursor cell as a 0-based column and row. UpdateCursorPosition wraps the column at 40 and the
    ''' row at 24.
    ''' </summary>
    Dim cursorX As Integer
    Dim cursorY As Integer
    ''' <summary>
    ''' Holds exactly one of 1, 2, 4, 8, 16 or 32 and is handed to the renderer as the blink phase;
    ''' ThreadBlink rotates it and SaveAsAnimatedBlink renders one frame per value.
    ''' </summary>
    Dim blinkStatus As Integer = 1
    ''' <summary>
    ''' Per-cell properties indexed (column, row), taken from the Tag of the last rendered bitmap;
    ''' UpdateCursorPosition tints the cursor box with the foregroundColor of the cell under it.
    ''' </summary>
    Dim charProps(,) As TeletextRenderer.CharacterProperties

    Private ReadOnly teletextCode(32) As String

    ''' <summary>
    ''' The stored strings convert implicitly to Boolean, and Form1_Closing writes the current
    ''' values back.
    ''' </summary>
    Dim showHiddenInfo As Boolean = GetSetting(APP_NAME, "Settings", "showHiddenInfo", "false")
    Dim showScanlines As Boolean = GetSetting(APP_NAME, "Settings", "showScanlines", "false")
    Dim showControlCodes As Boolean = GetSetting(APP_NAME, "Settings", "showControlCodes", "false")
    Dim statusBar As XtremeCommandBars.StatusBar
    Dim formLoaded As Boolean = False
    ''' <summary>
    ''' Character set index, set by ImportEditTF from the first hash field, mapped back to a number
    ''' by the encoders and passed to the renderer when printing.
    ''' </summary>
    Dim charSet As Integer = 0
    ''' <summary>
    ''' Pixel offset of the first cell inside the rendered bitmap, copied from the renderer and
    ''' added when positioning the cursor box.
    ''' </summary>
    Dim cursorXoffset As Integer
    Dim cursorYoffset As Integer

    ''' <summary>
    ''' Persists across calls, so an ESC that ends one received chunk still applies to the first
    ''' printable character of the next chunk.
    ''' </summary>
    Dim ESCSeenInFlow As Boolean = False
    Dim client As SimpleTcpClient
    ''' <summary>
    ''' Number of incoming bytes still to be dropped after a 255 byte. It persists across
    ''' DataReceived calls, so a sequence split between two packets is still removed whole.
    ''' </summary>
    Dim dismissBytesCounter As Integer
    ' Keeps track of when the last downloaded block came in
    Dim lastUpdate As Date
    ' Downloader
    Dim downloading As Boolean = False
    ''' <summary>
    ''' 0 means no header frame has been accepted yet; otherwise it holds the character code of the
    ''' latest frame letter read after "|G".
    ''' </summary>
    Dim currentFrame As Integer = 0
    ''' <summary>
    ''' The frame letter the next data frame must carry, advanced through AddFrame so it wraps from
    ''' z back to a.
    ''' </summary>
    Dim expectedFrame As Integer = 0
    ''' <summary>
    ''' Frame count parsed from the header's "|L" field.
    ''' </summary>
    Dim totalFramesToDownload As Integer = 0
    ''' <summary>
    ''' Counts bad checksums and out-of-order frames; a "|Z" in a decoded frame resets it, and at 5
    ''' the download is abandoned.
    ''' </summary>
    Dim downloadAttempts As Integer = 0
    Dim downloadFilename As String = ""
    ''' <summary>
    ''' Added to each plain character's code before it is written as a byte. The shift escapes "|0"
    ''' to "|5" select it, and it stays in force across frames until the next shift.
    ''' </summary>
    Dim downloadByteOffset As Integer = 0

    ''' <summary>
    ''' Shared renderer for the on-screen page and the animated GIF export; printing and still-image
    ''' export create their own.
    ''' </summary>
    Dim pageRenderer As TeletextRenderer

    ''' <summary>
    ''' Called from the blink thread, the socket events and UI handlers, so it re-enters itself on
    ''' the UI thread through Invoke before touching controls. The new bitmap replaces the shown one
    ''' only when rendering returned a bitmap with a non-zero character count per line; otherwise
    ''' the previous image stays up.
    ''' </summary>
    Private Sub UpdateTeletext()
        If InvokeRequired Then
            Invoke(Sub()
                       UpdateTeletext()
                   End Sub)
            Return
        End If

        Dim bm As Bitmap = pageRenderer.GenerateBitmap(currentPP, currentFontSize, 2, False, blinkStatus, showHiddenInfo, showControlCodes, 10, False, Nothing, True)
        If Not IsNothing(bm) And Not pageRenderer.charactersperLine = 0 Then
            cursorXoffset = pageRenderer.cursorXoffset
            cursorYoffset = pageRenderer.cursorYoffset
            ' The renderer returns per-cell properties in the bitmap's Tag; they are kept for the
            ' cursor tint.
            charProps = bm.Tag
            ' The bitmap shown before is released once the new one is in place.
            Dim oldImage As Image = PictureBox1.Image
            PictureBox1.Image = bm
            If Not IsNothing(oldImage) Then oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Replaces any existing client, blanks the page, creates the client, wires its three events
    ''' and connects. A failure while creating the client shows an error and returns before any
    ''' handler is attached. A failure while connecting shows an error and leaves the new client in
    ''' place with its handlers attached.
    ''' </summary>
    Private Sub Connect()
        If Not IsNothing(client) Then
            ' The previous client's handlers are detached before it is disposed, so its events no
            ' longer reach this form, and its socket and threads are released.
            RemoveHandler client.Events.Connected, AddressOf Connected
            RemoveHandler client.Events.Disconnected, AddressOf Disconnected
            RemoveHandler client.Events.DataReceived, AddressOf DataReceived
            client.Dispose()
            connectionState = 0
        End If
        ' The page starts blank with the cursor at the top left, so nothing from the previous
        ' session remains on screen.
        ClearScreen()
        Try
            client = New SimpleTcpClient(connectServer, connectPort)
        Catch ex As Exception
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Error"
            td.Text = "Server not found"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
            Return
        End Try
        AddHandler client.Events.Connected, AddressOf Connected
        AddHandler client.Events.Disconnected, AddressOf Disconnected
        AddHandler client.Events.DataReceived, AddressOf DataReceived
        ' Connecting gives up after 10 seconds, and the resulting exception reaches the catch
        ' block below.
        client.Settings.ConnectTimeoutMs = 10000
        client.Keepalive.EnableTcpKeepAlives = False
        client.Logger = AddressOf Logger
        ' Reset so a skip left half-finished by the previous connection cannot eat the first bytes
        ' of this one.
        dismissBytesCounter = 0
        Try
            ' On success the library raises Connected, which sets connectionState to 2 and so
            ' enables the keyboard handlers and the Download and Send commands.
            client.Connect()
        Catch ex As Exception
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Error"
            td.Text = "Could not connect to the server"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Interprets one chunk of received text on the UI thread, one character at a time: control
    ''' codes move or show the cursor or clear the page, ESC flags the next printable character, and
    ''' printable characters are written at the cursor. The page is redrawn once per chunk, not once
    ''' per character. The timestamp lets Timer1 detect a second with no data.
    ''' </summary>
    Private Sub VideotexCodeInsert(buffer As String)
        If InvokeRequired Then
            Invoke(Sub()
                       VideotexCodeInsert(buffer)
                   End Sub)
            Return
        End If
        lastUpdate = Date.Now
        Dim ch As Integer
        For loop1 = 0 To buffer.Length - 1
            ch = Asc(buffer.Substring(loop1, 1))
            ' Codes with no case here (0 to 7, 14 to 16, 19, 21 to 26, 28, 29, 31 and anything
            ' above 127) are ignored, and 18 is matched but does nothing.
            Select Case (ch)
                Case 8 '  cursor left
                    cursorX -= 1
                    UpdateCursorPosition()
                Case 9 '  cursor right
                    cursorX += 1
                    UpdateCursorPosition()
                Case 10 ' cursor down
                    cursorY += 1
                    UpdateCursorPosition()
                Case 11 ' cursor up
                    cursorY -= 1
                    UpdateCursorPosition()
                ' Blanks all 25 rows and homes the cursor, then shows the cursor box at the top
                ' left.
                Case 12 ' form feed, home and clear
                    ClearScreen()
                    PictureBox2.Visible = True
                    UpdateCursorPosition()
                Case 13 ' carriage return
                    cursorX = 0
                    UpdateCursorPosition()
                Case 17 '  cursor on
                    PictureBox2.Visible = True
                Case 18 '  alphanumeric flash, so don't do flash
                Case 20 '  cursor off
                    PictureBox2.Visible = False
                ' ESC writes nothing by itself. Control codes that arrive before the next
                ' printable character leave the flag set.
                Case 27
                    ESCSeenInFlow = True
                ' The cursor box is not moved here; it catches up at the next movement or written
                ' character.
                Case 30 '  cursor home
                    cursorX = 0
                    cursorY = 0
                ' With ESC pending, 64 to 95 become control codes 0 to 31 (ESC then "A", code 65,
                ' stores code 1) and 97 to 122 become 1 to 26. Any other printable character after
                ' ESC is dropped but still clears the flag.
                Case 32 To 127
                    If ESCSeenInFlow Then
                        ESCSeenInFlow = False
                        If ch >= 64 And ch <= 95 Then
                            SetValueAtCursorLocation(ch - 64)
                        End If
                        If ch >= 97 And ch <= 122 Then
                            SetValueAtCursorLocation(ch - 96)
                        End If
                    Else
                        SetValueAtCursorLocation(ch)
                    End If
            End Select
        Next loop1
        UpdateTeletext()
    End Sub

    ''' <summary>
    ''' Increments the column before writing, so the 1-based Mid position equals the old 0-based
    ''' column. With cursorX at 0 the character lands in column 0 and cursorX becomes 1, the next
    ''' free cell. A write into column 39 leaves cursorX at 40, which UpdateCursorPosition wraps to
    ''' column 0 of the next row. Mid assignment replaces one character in place, so the row keeps
    ''' its length.
    ''' </summary>
    Private Sub SetValueAtCursorLocation(ByVal asciiValue As Integer)
        cursorX += 1
        Mid(currentPP.row(cursorY), cursorX, 1) = Chr(asciiValue)
        UpdateCursorPosition()
    End Sub

    Private Sub StatusBar_MouseDownEvent(ByVal Button As Short, ByVal Shift As Short, ByVal x As Integer, ByVal y As Integer)
        ' Button 2 is the right mouse button; the codes popup opens only when the click falls on a
        ' status bar pane.
        If Button = 2 Then
            If CommandBars.StatusBar.HitTest(x, y) IsNot Nothing Then
                ShowPopupMenu(ID_CONTEXTMENUTELETEXTCODES)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new popup each time by copying the controls of the designer-only command bar added
    ''' in Form1_Load, then shows it; choosing an entry arrives in CommandBars_Execute like any menu
    ''' command.
    ''' </summary>
    Private Sub ShowPopupMenu(ByVal id As Integer, Optional extraLines As ArrayList = Nothing)
        Dim barItem As XtremeCommandBars.CommandBarControl
        barItem = CommandBars.DesignerControls.Find(, id)
        Dim pMenu As XtremeCommandBars.CommandBar
        pMenu = CommandBars.Add("Popup", XtremeCommandBars.XTPBarPosition.xtpBarPopup)
        For Each ctrl As XtremeCommandBars.CommandBarControl In barItem.CommandBar.Controls
            ctrl.Copy(pMenu)
        Next
        pMenu.ShowPopup()
    End Sub

    ''' <summary>
    ''' Fills rows 0 to 24 with 40 spaces and homes the cursor. It needs row to have at least 25
    ''' entries, which Form1_Load provides; on a page from LoadData, rows 25 to 28 are left as they
    ''' are.
    ''' </summary>
    Private Sub ClearScreen()
        For loop1 = 0 To 24
            currentPP.row(loop1) = Space(40)
        Next loop1
        cursorX = 0
        cursorY = 0
    End Sub

    ''' <summary>
    ''' Makes PictureBox1 the size of its bitmap, gives the scanline overlay the same size, and
    ''' centres the page in Panel1 with integer division; a 640-pixel image in an 800-pixel panel
    ''' gets Left = 80.
    ''' </summary>
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        If Not IsNothing(PictureBox1.Image) Then
            PictureBox1.Width = PictureBox1.Image.Width
            PictureBox1.Height = PictureBox1.Image.Height
            PictureBox3.Width = PictureBox1.Width
            PictureBox3.Height = PictureBox1.Height

            PictureBox1.Left = (Panel1.Width - PictureBox1.Width) \ 2
            PictureBox1.Top = (Panel1.Height - PictureBox1.Height) \ 2
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Load, AddressOf Form1_Load
    End Sub

    ''' <summary>
    ''' Order matters here: the renderer and the row array must exist before ClearScreen and before
    ''' the blink thread starts redrawing, so that thread is started last, after the menus, status
    ''' bar, window bounds and overlay are set up.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs)
        pageRenderer = New TeletextRenderer
        ReDim currentPP.row(24)
        ClearScreen()

        Dim menu As XtremeCommandBars.CommandBarControls
        ' The top-level menus are created in code; choosing an item raises CommandBars.Execute
        ' with the ID given here.
        menu = CommandBars.ActiveMenuBar.Controls.Add(0, "&File").CommandBar.Controls
        menu.Add(ID_FILE_CONNECT, "&Connect...")
        menu.Add(ID_FILE_DOWNLOAD, "&Download")
        menu.Add(ID_FILE_SEND, "S&end")
        menu.Add(ID_FILE_OPEN, "&Open...")
        menu.Add(ID_FILE_SAVE, "&Save...")
        menu.Add(ID_FILE_EXPORTTOEDITTF, "Export to edit.&tf")
        menu.Add(ID_FILE_EXPORTTOIMAGE, "Export to &image...")
        menu.Add(ID_FILE_PRINTPREVIEW, "Print pre&view")
        menu.Add(ID_FILE_PRINT, "&Print...")
        menu.Add(ID_FILE_EXIT, "E&xit")
        menu = CommandBars.ActiveMenuBar.Controls.Add(0, "&View").CommandBar.Controls
        menu.Add(ID_VIEW_CONTROLCODES, "&Control codes")
        menu.Add(ID_VIEW_HIDDENTEXT, "&Hidden text")
        menu.Add(ID_VIEW_SCANLINES, "&Scanlines")
        menu = CommandBars.ActiveMenuBar.Controls.Add(0, "&Help").CommandBar.Controls
        menu.Add(ID_HELP_VIEWHELP, "View &help")
        menu.Add(ID_HELP_ABOUT, "&About")

        ' The status bar popup holds every teletext code.
        menu = CommandBars.DesignerControls.Add(ID_CONTEXTMENUTELETEXTCODES, "Teletext codes").CommandBar.Controls
        menu.Add(ID_TT_ALPHABLACK, "Alpha black")
        menu.Add(ID_TT_ALPHARED, "Alpha red")
        menu.Add(ID_TT_ALPHAGREEN, "Alpha green")
        menu.Add(ID_TT_ALPHAYELLOW, "Alpha yellow")
        menu.Add(ID_TT_ALPHABLUE, "Alpha blue")
        menu.Add(ID_TT_ALPHAMAGENTA, "Alpha magenta")
        menu.Add(ID_TT_ALPHACYAN, "Alpha cyan")
        menu.Add(ID_TT_ALPHAWHITE, "Alpha white")
        menu.Add(ID_TT_MOSAICSBLACK, "Mosaics black")
        menu.Add(ID_TT_MOSAICSRED, "Mosaics red")
        menu.Add(ID_TT_MOSAICSGREEN, "Mosaics green")
        menu.Add(ID_TT_MOSAICSYELLOW, "Mosaics yellow")
        menu.Add(ID_TT_MOSAICSBLUE, "Mosaics blue")
        menu.Add(ID_TT_MOSAICSMAGENTA, "Mosaics magenta")
        menu.Add(ID_TT_MOSAICSCYAN, "Mosaics cyan")
        menu.Add(ID_TT_MOSAICSWHITE, "Mosaics white")
        menu.Add(ID_TT_FLASH, "Flash")
        menu.Add(ID_TT_STEADY, "Steady")
        menu.Add(ID_TT_STARTBOX, "Start box")
        menu.Add(ID_TT_ENDBOX, "End box")
        menu.Add(ID_TT_NORMALSIZE, "Normal size")
        menu.Add(ID_TT_DOUBLEHEIGHT, "Double height")
        menu.Add(ID_TT_DOUBLEWIDTH, "Double width")
        menu.Add(ID_TT_DOUBLESIZE, "Double size")
        menu.Add(ID_TT_CONCEAL, "Conceal")
        menu.Add(ID_TT_CONTIGUOUSMOSAICGRAPHICS, "Contiguous mosaic graphics")
        menu.Add(ID_TT_SEPARATEDMOSAICGRAPHICS, "Separated mosaic graphics")
        menu.Add(ID_TT_BLACKBACKGROUND, "Black background")
        menu.Add(ID_TT_NEWBACKGROUND, "New background")
        menu.Add(ID_TT_HOLDMOSAICS, "Hold mosaics")
        menu.Add(ID_TT_RELEASEMOSAICS, "Release mosaics")

        ' Panes 99, 0, 1 and 2 are filled by UpdateStatusBar.
        statusBar = CommandBars.StatusBar
        statusBar.AddPane(99)
        statusBar.AddPane(0)
        statusBar.AddPane(1)
        statusBar.AddPane(2)
        AddHandler statusBar.MouseDownEvent, AddressOf StatusBar_MouseDownEvent
        UpdateStatusBar()

        ' The window comes back where Form1_Closing left it.
        If Not GetSetting(APP_NAME, "Settings", "windowPositionWidth", "") = "" Then
            ' The saved strings convert implicitly to Integers for the rectangle; the saved
            ' position is used only once a width has been stored.
            StartPosition = FormStartPosition.Manual
            DesktopBounds = New Rectangle(GetSetting(APP_NAME, "Settings", "windowPositionLeft", "0"), GetSetting(APP_NAME, "Settings", "windowPositionTop", "0"), GetSetting(APP_NAME, "Settings", "windowPositionWidth", "0"), GetSetting(APP_NAME, "Settings", "windowPositionHeight", "0"))
        End If
        ' SaveSetting stored a Boolean as its string form, which converts back to Boolean here.
        If GetSetting(APP_NAME, "Settings", "isMaximized", "false") Then WindowState = FormWindowState.Maximized

        ' The scanline overlay lies over the page.
        DrawScanlinesOnPicturebox()
        ' With PictureBox1 as parent, Color.Transparent makes the overlay show the page through
        ' every pixel the scanline bitmap leaves clear.
        PictureBox3.Parent = PictureBox1
        PictureBox3.Location = New Point(0, 0)
        PictureBox3.BackColor = Color.Transparent
        PictureBox3.Visible = showScanlines

        Dim blinker As New Thread(AddressOf ThreadBlink)
        ' A background thread does not keep the process alive once the form has closed.
        blinker.IsBackground = True
        blinker.Start()
        ' FocusBox receives keyboard focus so that its KeyPress and KeyDown handlers get the
        ' user's keys.
        ActiveControl = FocusBox
        formLoaded = True
    End Sub

    ''' <summary>
    ''' Doubles blinkStatus and wraps it, 1, 2, 4, 8, 16, 32, then back to 1, redrawing after each
    ''' step. Six phases of 166 ms give a cycle of about one second. Invoke inside UpdateTeletext
    ''' blocks this thread until the UI thread has rendered.
    ''' </summary>
    Private Sub ThreadBlink()
        Do While True
            blinkStatus <<= 1
            If blinkStatus > 32 Then blinkStatus = 1
            UpdateTeletext()
            Thread.Sleep(166)
        Loop
    End Sub

    Private Sub FocusBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles FocusBox.KeyPress

        ' Keys are sent only while connected, and every key is marked handled so FocusBox never
        ' keeps any typed text; outside the range 32 to 127 nothing is sent.
        If connectionState = 2 Then
            If Asc(e.KeyChar) >= 32 And Asc(e.KeyChar) <= 127 Then
                Select Case e.KeyChar
                    ' A space is sent as "`" and "#" as "_"; every other printable character goes
                    ' out unchanged.
                    Case " "
                        client.SendAsync("`")
                    Case "#"
                        client.SendAsync("_")
                    Case Else
                        client.SendAsync(e.KeyChar)

                End Select

            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The arrow keys and Backspace send the same cursor codes that VideotexCodeInsert interprets
    ''' (8 left, 9 right, 10 down, 11 up). Home, End, Enter, PageUp and PageDown send fixed key
    ''' sequences, and Escape sends code 27. Nothing is sent when not connected.
    ''' </summary>
    Private Sub FocusBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FocusBox.KeyDown

        If connectionState = 2 Then
            Select Case e.KeyCode
                Case Keys.Up
                    client.SendAsync(Chr(11))
                    e.Handled = True
                Case Keys.Down
                    client.SendAsync(Chr(10))
                    e.Handled = True
                Case Keys.Left, Keys.Back
                    client.SendAsync(Chr(8))
                    e.Handled = True
                Case Keys.Right
                    client.SendAsync(Chr(9))
                    e.Handled = True
                Case Keys.Home
                    e.Handled = True
                    client.SendAsync("*0_")
                Case Keys.End
                    e.Handled = True
                    client.SendAsync("*90_")
                    e.Handled = True
                Case Keys.Enter
                    client.SendAsync("_")
                    e.Handled = True
                Case Keys.PageUp
                    client.SendAsync("*_")
                    e.Handled = True
                Case Keys.PageDown
                    client.SendAsync("_")
                    e.Handled = True
                Case Keys.Escape
                    client.SendAsync(Chr(27))
                    e.Handled = True

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Raised by the client library, not on the UI thread; setting the state to 2 enables the
    ''' keyboard handlers, SendESCcode and the Download and Send commands.
    ''' </summary>
    Private Sub Connected(ByVal sender As Object, ByVal e As EventArgs)
        Console.WriteLine("*** Server connected")
        connectionState = 2
        If Not connectSlow Then
            Dim flushRowBuffer() As Byte = New Byte() {255, 253, 3}
            client.SendAsync(flushRowBuffer)
        End If
    End Sub

    ''' <summary>
    ''' Setting the state to 0 makes the keyboard handlers send nothing and turns the status text to
    ''' Disconnected on the next timer tick.
    ''' </summary>
    Private Sub Disconnected(ByVal sender As Object, ByVal e As EventArgs)
        connectionState = 0
        Console.WriteLine("*** Server disconnected")
    End Sub

    ''' <summary>
    ''' Drops each 255 byte together with the two bytes after it and passes the rest on as
    ''' characters. Example: 65, 255, 1, 2, 66 gives "AB": the 255 sets the counter to 3 and is
    ''' dropped as it drops to 2, then 1 and 2 bring it to 0, and 66 is kept. A 255 inside a skipped
    ''' run restarts the count at 3.
    ''' </summary>
    Private Sub DataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        Dim loop1 As Integer
        Dim buffer As String = ""
        For loop1 = 0 To e.Data.Length - 1
            If e.Data(loop1) = 255 Then dismissBytesCounter = 3
            If dismissBytesCounter Then
                dismissBytesCounter -= 1
            Else
                buffer = buffer + Chr(e.Data(loop1))
            End If
        Next loop1
        VideotexCodeInsert(buffer)
    End Sub

    ''' <summary>
    ''' Receives the client library's log messages and writes them to the console.
    ''' </summary>
    Private Shared Sub Logger(ByVal msg As String)
        Console.WriteLine("LOGGER: ")
        Console.WriteLine(msg)
    End Sub

    ''' <summary>
    ''' Wraps the cursor one step past any edge: column -1 becomes column 39 of the previous row,
    ''' column 40 becomes column 0 of the next row, row -1 becomes row 23 and row 24 becomes row 0.
    ''' Backspace at the top left therefore lands on column 39 of row 23. The cursor box is then
    ''' placed over that cell and filled with its foreground colour at half opacity.
    ''' </summary>
    Private Sub UpdateCursorPosition()
        If InvokeRequired Then
            Invoke(Sub()
                       UpdateCursorPosition()
                   End Sub)
            Return
        End If
        If cursorX = -1 Then
            cursorY -= 1
            cursorX = 39
        ElseIf cursorX = 40 Then
            cursorY += 1
            cursorX = 0
        End If
        If cursorY = -1 Then
            cursorY = 23
        ElseIf cursorY = 24 Then
            cursorY = 0
        End If
        SyncLock PictureBox1
            PictureBox2.Left = PictureBox1.Left + cursorXoffset + cursorX * columnWidth
            PictureBox2.Top = PictureBox1.Top + cursorYoffset + cursorY * rowHeight
        End SyncLock
        PictureBox2.Width = columnWidth
        PictureBox2.Height = rowHeight
        PictureBox2.BackColor = Color.FromArgb(128, charProps(cursorX, cursorY).foregroundColor)
    End Sub

    ''' <summary>
    ''' Runs at load and on every timer tick. Pane 99 shows icon 1 when connected and icon 2
    ''' otherwise, pane 0 shows the connection text, and panes 1 and 2 show the current date and
    ''' time.
    ''' </summary>
    Private Sub UpdateStatusBar()
        Dim pPane As XtremeCommandBars.StatusBarPane

        pPane = CommandBars.StatusBar.FindPane(99)
        If connectionState = 2 Then pPane.IconIndex = 1 Else pPane.IconIndex = 2
        pPane = CommandBars.StatusBar.FindPane(0)
        If connectionState = 2 Then pPane.Text = "Connected to " & connectServer & ":" & connectPort
        If connectionState = 1 Then pPane.Text = "Connecting to " & connectServer & ":" & connectPort
        If connectionState = 0 Then pPane.Text = "Disconnected"
        pPane = CommandBars.StatusBar.FindPane(1)
        pPane.Text = FormatDateTime(Now, vbShortDate)
        pPane = CommandBars.StatusBar.FindPane(2)
        pPane.Text = FormatDateTime(Now, vbLongTime)
    End Sub

    ''' <summary>
    ''' Expects a hash such as "#8:hash". After ":" becomes "&amp;", neither piece has "=", so the
    ''' query parser files both under one null key, and Get(0) returns them joined by a comma, which
    ''' Split takes apart. The first field selects the character set: 0 to 5 map directly, 8 to 13
    ''' map to the same sets, and 6, 7, 14 and 15 all map to 3. Any other value leaves charSet
    ''' unchanged.
    ''' </summary>
    Private Sub ImportEditTF(ByVal input As String)
        input = input.Substring(input.IndexOf("#") + 1)
        input = input.Replace(":", "&")
        Dim parts As String() = HttpUtility.ParseQueryString(input).Get(0).Split(",")
        If (parts(0) = "0" Or parts(0) = "8") Then charSet = 0
        If (parts(0) = "1" Or parts(0) = "9") Then charSet = 1
        If (parts(0) = "2" Or parts(0) = "10") Then charSet = 2
        If (parts(0) = "3" Or parts(0) = "11") Then charSet = 3
        If (parts(0) = "4" Or parts(0) = "12") Then charSet = 4
        If (parts(0) = "5" Or parts(0) = "13") Then charSet = 5
        If (parts(0) = "6" Or parts(0) = "14") Then charSet = 3
        If (parts(0) = "7" Or parts(0) = "15") Then charSet = 3
        DecodeEditTFPageFormat(parts(1))
    End Sub

    ''' <summary>
    ''' Uses a temporary renderer to try font sizes from 10 upward and stops at the first size whose
    ''' full page no longer fits Panel1 in width or height, keeping the size before it. If 10 to 17
    ''' fit and 18 does not, the size is 17. If every size fits, the loop ends at 31 and size 30 is
    ''' used. If 10 already fails, size 9 is used.
    ''' </summary>
    Private Sub CalculateCurrentFontSize()
        Dim loop1 As Integer
        Dim rx As New TeletextRenderer
        rx.UpdateWidthParameters(currentPP, 1, True)
        For loop1 = 10 To 30
            If (rx.fontSizes(loop1).Width * rx.charactersperLine <= Panel1.Width) And (rx.fontSizes(loop1).Height * rx.rowsPerScreen <= Panel1.Height) Then
                Continue For
            Else
                Exit For
            End If
        Next loop1
        currentFontSize = loop1 - 1
        cursorXoffset = rx.cursorXoffset
        cursorYoffset = rx.cursorYoffset
        rowHeight = rx.fontSizes(loop1 - 1).Height
        columnWidth = rx.fontSizes(loop1 - 1).Width
    End Sub

    ''' <summary>
    ''' Panel1 is resized to the client area left free by the command bars, then the font size is
    ''' recomputed; the blink thread's next redraw uses the new size.
    ''' </summary>
    Private Sub CommandBars_ResizeEvent(sender As Object, e As EventArgs) Handles CommandBars.ResizeEvent
        Dim nLeft As Integer
        Dim nTop As Integer
        Dim nRight As Integer
        Dim nBottom As Integer
        CommandBars.GetClientRect(nLeft, nTop, nRight, nBottom)
        Panel1.SetBounds(nLeft, nTop, nRight - nLeft, nBottom - nTop)

        CalculateCurrentFontSize()
    End Sub

    ''' <summary>
    ''' Packs all 25 rows of 40 cells, seven bits per cell, into six-bit symbols taken from a
    ''' 64-character alphabet, most significant bit first. The eighth bit of each character is not
    ''' stored. 1000 cells give 7000 bits, which fill 1166 symbols and 4 bits of a 1167th, so the
    ''' result is always 1167 characters long, a length DecodeEditTFPageFormat accepts.
    ''' </summary>
    Private Function EncodeEditTFFormat() As String
        Dim binArray(2000) As Integer
        Dim result As String = ""

        For loop2 = 0 To 24
            For loop1 = 0 To 39
                For loop3 = 0 To 6
                    ' Bits are numbered across the whole page, seven per cell, most significant
                    ' first, and packed six per output symbol. Example: row 1, column 2, loop3 0
                    ' gives bitIndex = 7 * 42 = 294, so word 49, bitNo 0, mask 32.
                    Dim bitIndex As Integer = loop3 + 7 * (40 * loop2 + loop1)
                    Dim bitNo = bitIndex Mod 6
                    Dim wordNo As Integer = (bitIndex - bitNo) \ 6
                    ' Reads bit (6 - loop3) of the character code, bit 6 first. For "A" (65) the
                    ' pass with loop3 = 0 sees 64 and the pass with loop3 = 6 sees 1, and the next
                    ' lines reduce either to a single 1 bit.
                    Dim sourceBitMask As Integer = (Asc(currentPP.row(loop2).Substring(loop1, 1)) And 1 << (6 - loop3))
                    If (sourceBitMask > 0) Then
                        sourceBitMask = 1
                    End If
                    ' Arithmetic binds tighter than the shift, so this is a shift by (5 - bitNo):
                    ' bitNo 0 sets the symbol's top bit, 32.
                    binArray(wordNo) = binArray(wordNo) Or sourceBitMask << 5 - bitNo
                Next
            Next loop1
        Next loop2

        ' Each six-bit value, 0 to 63, picks the alphabet character at that position; the last
        ' symbol's two unused low bits stay 0.
        For loop1 = 0 To 1166
            result = result & "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_".Substring(binArray(loop1), 1)
        Next loop1
        Return result
    End Function

    ''' <summary>
    ''' Builds "&lt;hex charset&gt;:&lt;1167 symbols&gt;" and opens the web editor with it through
    ''' Process.Start, which passes the address to the default browser. charSet 0 to 4 is written as
    ''' itself, while 5, 6 and any other value are written as 0.
    ''' </summary>
    Private Sub EncodeEditTF()
        Dim result As String = ""
        Dim charsetValue As Integer
        If charSet = 0 Then charsetValue = 0
        If charSet = 1 Then charsetValue = 1
        If charSet = 2 Then charsetValue = 2
        If charSet = 3 Then charsetValue = 3
        If charSet = 4 Then charsetValue = 4
        If charSet = 5 Then charsetValue = 0
        If charSet = 6 Then charsetValue = 0
        result = result & Hex(charsetValue)
        result = result & ":" & EncodeEditTFFormat()
        Process.Start("http://edit.tf/#" & result)
    End Sub

    ''' <summary>
    ''' Builds the same charset-and-page string and opens it at a second web editor address.
    ''' </summary>
    Private Sub EncodeZxnet()
        Dim result As String = ""
        Dim charsetValue As Integer
        If charSet = 0 Then charsetValue = 0
        If charSet = 1 Then charsetValue = 1
        If charSet = 2 Then charsetValue = 2
        If charSet = 3 Then charsetValue = 3
        If charSet = 4 Then charsetValue = 4
        If charSet = 5 Then charsetValue = 0
        If charSet = 6 Then charsetValue = 0
        result = result & Hex(charsetValue)
        result = result & ":" & EncodeEditTFFormat()
        Process.Start("http://zxnet.co.uk/teletext/editor#" & result)
    End Sub

    ''' <summary>
    ''' Chooses the decoding by length, and any other length leaves the page as it was. 1920
    ''' characters are two hex digits per cell for 24 rows of 40. 1120 or 1167 characters are
    ''' six-bit symbols carrying seven bits per cell: 1120 symbols fill 960 cells (24 rows) and 1167
    ''' symbols fill 1000 cells (25 rows).
    ''' </summary>
    Private Sub DecodeEditTFPageFormat(ByVal hashstring As String)
        If hashstring.Length = 1920 Then
            Dim refString As String = "0123456789abcdef"
            For loop1 As Integer = 0 To 23
                For loop2 As Integer = 39 To 0 Step -1
                    ' Cells are independent, so scanning each row from the right leaves the same
                    ' result as scanning from the left.
                    Dim i As Integer = 2 * (loop1 * 40 + loop2)
                    If (i + 1) < hashstring.Length Then
                        Dim p1 As Integer = refString.IndexOf(hashstring.Substring(i, 1))
                        Dim p2 As Integer = refString.IndexOf(hashstring.Substring(i + 1, 1))
                        If p1 > -1 And p2 > -1 Then
                            ' Only lowercase hex digits are found; a cell with any other character
                            ' keeps its old value. The high digit comes first and bit 7 is masked
                            ' off, so "c1" gives 12 * 16 + 1 = 193, then 65, "A".
                            Dim ch As Integer = ((p1 * 16) + p2) Mod 128
                            Mid(currentPP.row(loop1), loop2 + 1, 1) = Chr(ch)
                        End If
                    End If

                Next loop2
            Next loop1
        End If
        If hashstring.Length = 1120 Or hashstring.Length = 1167 Then
            Dim cellCode As Long = 0
            For loop1 As Integer = 0 To hashstring.Length - 1
                ' A character outside the alphabet gives -1, whose bits are all set, so it decodes
                ' as six one bits.
                Dim symbolValue As Integer = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_".IndexOf(hashstring.Substring(loop1, 1))
                For loop3 As Integer = 0 To 5
                    ' The global bit number 6 * loop1 + loop3, taken mod 7, gives the bit's place
                    ' in its cell; cells fill from bit 6 down and are complete at place 6. With
                    ' 1167 symbols there are 7002 bits, so the last two start a cell that never
                    ' completes and is not written.
                    Dim bitInCell As Integer = (6 * (loop1) + loop3) Mod 7
                    Dim bit As Long = (symbolValue And 1 << (5 - loop3))
                    If (bit > 0) Then
                        bit = 1
                    End If
                    cellCode = cellCode Or (bit << (6 - bitInCell))
                    If bitInCell = 6 Then
                        ' cellIndex is the index of the cell just completed. Example: bit 6999
                        ' gives cell 999, which is column 39, row 24.
                        Dim cellIndex As Double = ((6 * loop1 + loop3 - bitInCell) / 7)
                        Dim cellColumn As Integer = Fix(cellIndex) Mod 40
                        ' cellIndex minus its column is an exact multiple of 40, so the division
                        ' gives the row exactly.
                        Dim cellRow As Integer = (Fix(cellIndex - cellColumn) / 40)
                        Mid(currentPP.row(cellRow), (cellColumn + 1), 1) = Chr(cellCode)
                        cellCode = 0
                    End If
                Next loop3
            Next loop1
        End If
    End Sub

    ''' <summary>
    ''' Maps 0 to 31 onto 32 to 63 and larger values up by 64: 5 gives 37 and 40 gives 104.
    ''' </summary>
    Private Function ValueToMosaic(ByVal i As Integer) As Integer

        If i <= 31 Then
            i += 32
        Else
            i += 64
        End If

        Return i
    End Function

    ''' <summary>
    ''' Writes the page as tagged text lines: PN, FL, CT, DE, DS, PS and SC, then one OL line per
    ''' row that is not all spaces, with the row number unpadded, as in "OL,5,". pages is always 1,
    ''' so a page number "100" is saved as "PN,10001" and SC as "0001". If writing fails, an error
    ''' dialog shows the exception message.
    ''' </summary>
    Private Sub SaveData(file_name As String)
        Dim rowtext As String = ""
        Dim pages As Integer = 0
        Dim loop1 As Integer
        pages = pages + 1
        rowtext = rowtext + "PN," & currentPP.PageNumber & pages.ToString.PadLeft(2, "0") & vbCrLf
        rowtext = rowtext + "FL," & currentPP.Flags & vbCrLf
        rowtext = rowtext + "CT," & currentPP.Caption & vbCrLf
        rowtext = rowtext + "DE," & currentPP.Details & vbCrLf
        rowtext = rowtext + "DS,inserter" & vbCrLf
        rowtext = rowtext + "PS," & currentPP.Subtitle & vbCrLf
        rowtext = rowtext + "SC," & pages.ToString.PadLeft(4, "0") & vbCrLf
        For loop1 = 0 To 24
            Dim s As String = currentPP.row(loop1)
            If Not s = Space(40) Then
                ' Each control code 0 to 31 becomes ESC followed by the character 64 + code, so
                ' code 1 is saved as ESC "A". The replacement goes through a 255 marker first;
                ' writing ESC directly would let the pass for code 27 rewrite the ESC characters
                ' inserted by the earlier passes.
                For loop2 = 0 To 31
                    s = s.Replace(Chr(loop2), Chr(255) & Chr(64 + loop2))
                Next
                s = s.Replace(Chr(255), Chr(27))
                rowtext = rowtext + "OL," & loop1 & "," & s & vbCrLf
            End If
        Next loop1

        Try
            Dim objStreamWriter As StreamWriter
            objStreamWriter = New StreamWriter(file_name)
            objStreamWriter.Write(rowtext)
            objStreamWriter.Close()

        Catch ex As Exception
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Save Error"
            td.Text = "Error saving file " & file_name & vbCrLf & ex.Message
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the page in a temporary 29-row structure, so currentPP is replaced only when the
    ''' whole file has been read; on a read error it is left untouched. Lines are decoded as
    ''' Windows-1252, so each byte becomes exactly one character. Tag lines update whichever page is
    ''' being built, including lines that come before the first PN.
    ''' </summary>
    Private Sub LoadData(ByVal fileName As String)
        If Not File.Exists(fileName) Then
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Load Error"
            td.Text = "Error opening file"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
            Return
        End If
        Dim loop1 As Integer
        Dim temporaryPageProperties As PageProperties
        ReDim temporaryPageProperties.row(28)

        For loop1 = 0 To 28
            temporaryPageProperties.row(loop1) = Space(40)
        Next

        Dim rowPointer As Integer = -1
        Try
            For Each line In File.ReadAllLines(fileName, System.Text.Encoding.GetEncoding(1252))
                If Microsoft.VisualBasic.Left(line, 3) = "PN," Then
                    ' A second PN line discards the page collected so far and starts a new blank
                    ' one, so only the last page in the file reaches the screen.
                    If rowPointer <> -1 Then
                        ShiftDown(temporaryPageProperties.row)
                        temporaryPageProperties = New PageProperties
                        ReDim temporaryPageProperties.row(28)
                        For loop1 = 0 To 28
                            temporaryPageProperties.row(loop1) = Space(40)
                        Next
                    Else
                        rowPointer = 0
                    End If
                    ' Keeps the first three characters after "PN,", so "PN,10001" written by
                    ' SaveData gives back "100".
                    temporaryPageProperties.PageNumber = Microsoft.VisualBasic.Left(Mid(line, 4), 3)
                End If
                If Microsoft.VisualBasic.Left(line, 3) = "CT," Then
                    temporaryPageProperties.Caption = Mid(line, 4)
                End If
                If Microsoft.VisualBasic.Left(line, 3) = "DE," Then
                    temporaryPageProperties.Details = Mid(line, 4)
                End If
                If Microsoft.VisualBasic.Left(line, 3) = "PS," Then
                    temporaryPageProperties.Subtitle = Mid(line, 4)
                End If
                If Microsoft.VisualBasic.Left(line, 3) = "FL," Then
                    temporaryPageProperties.Flags = Mid(line, 4)
                End If
                If Microsoft.VisualBasic.Left(line, 3) = "OL," Then
                    ' Turns each ESC + (64 + n) pair back into control code n, reversing the
                    ' escaping done by SaveData.
                    For loop2 = 0 To 31
                        line = line.Replace(Chr(27) & Chr(64 + loop2), Chr(loop2))
                    Next
                End If
                ' Rows 0 to 9 are accepted as "OL,n," or "OL,0n," and rows 10 to 24 as "OL,nn,".
                ' Row numbers above 24 are ignored. The text after the prefix is padded to at
                ' least 40 characters but never shortened.
                For loop1 = 0 To 9
                    If Microsoft.VisualBasic.Left(line, 5) = "OL," & loop1 & "," Then
                        temporaryPageProperties.row(loop1) = Replace(line, "OL," & loop1 & ",", "").PadRight(40)
                    End If
                    If Microsoft.VisualBasic.Left(line, 6) = "OL,0" & loop1 & "," Then
                        temporaryPageProperties.row(loop1) = Replace(line, "OL,0" & loop1 & ",", "").PadRight(40)
                    End If
                Next loop1
                For loop1 = 10 To 24
                    If Microsoft.VisualBasic.Left(line, 6) = "OL," & loop1 & "," Then
                        temporaryPageProperties.row(loop1) = Replace(line, "OL," & loop1 & ",", "").PadRight(40)
                    End If
                Next loop1
            Next
        Catch ex As Exception
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Load Error"
            td.Text = "Error loading file " & fileName & vbCrLf & ex.Message
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
            Return
        End Try
        ' Clears bit 7 of every character before the page goes live, so a byte of 193 shows as 65,
        ' "A". The page's metadata replaces the current page's metadata as well.
        ShiftDown(temporaryPageProperties.row)
        currentPP = temporaryPageProperties
        UpdateTeletext()
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Saves the window bounds, the maximized flag, the three view toggles and the command bar
    ''' layout. End then stops the whole process at once, which also ends the blink thread and the
    ''' network client without further events.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

        SaveSetting(APP_NAME, "Settings", "isMaximized", WindowState = FormWindowState.Maximized)
        SaveSetting(APP_NAME, "Settings", "windowPositionLeft", DesktopBounds.Left)
        SaveSetting(APP_NAME, "Settings", "windowPositionTop", DesktopBounds.Top)
        SaveSetting(APP_NAME, "Settings", "windowPositionWidth", DesktopBounds.Width)
        SaveSetting(APP_NAME, "Settings", "windowPositionHeight", DesktopBounds.Height)

        SaveSetting(APP_NAME, "Settings", "showHiddenInfo", showHiddenInfo)
        SaveSetting(APP_NAME, "Settings", "showScanlines", showScanlines)
        SaveSetting(APP_NAME, "Settings", "showControlCodes", showControlCodes)

        CommandBars.SaveCommandBars(APP_NAME, "Settings", "commandbarlayout")

        End
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim rx As TeletextRenderer
        rx = New TeletextRenderer
        ' A fresh renderer draws the page at size 16 with hidden text shown and blink phase 0, and
        ' the image is centred on the sheet: a 640-pixel image on an 850-pixel-wide page starts at
        ' x = 105. The application name is drawn at a fixed spot near the top left.
        Dim bm As Bitmap = rx.GenerateBitmap(currentPP, 16, charSet, False, 0, True, False, 1, False, Nothing, True)
        e.Graphics.DrawImage(bm, Convert.ToSingle(e.PageBounds.Width - bm.Width) / 2, Convert.ToSingle(e.PageBounds.Height - bm.Height) / 2, bm.Width, bm.Height)
        e.Graphics.DrawString(APP_NAME, New Font("Arial", 16), Brushes.Black, 95, 70)
        bm.Dispose()
    End Sub

    ''' <summary>
    ''' Fills a bitmap the size of the primary screen, so it covers the page at any font size, with
    ''' a repeating three-line pattern. The first and third lines of each group get semi-transparent
    ''' black; the middle line is drawn with a fully transparent pen, which leaves the fresh
    ''' bitmap's clear pixels as they were. Rows 0, 2, 3, 5, 6 and 8 end up dark and rows 1, 4 and 7
    ''' clear.
    ''' </summary>
    Private Sub DrawScanlinesOnPicturebox()
        Dim bmp As Bitmap
        bmp = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        Dim g As Graphics
        g = Graphics.FromImage(bmp)
        Dim pTransparent As Pen
        pTransparent = New Pen(Color.FromArgb(0, 0, 0, 0), 1)
        Dim pBlack As Pen
        pBlack = New Pen(Color.FromArgb(80, 0, 0, 0), 1)
        Dim loop1 As Integer
        For loop1 = 0 To bmp.Height Step 3
            g.DrawLine(pBlack, 0, loop1, My.Computer.Screen.Bounds.Size.Width, loop1)
            g.DrawLine(pTransparent, 0, loop1 + 1, My.Computer.Screen.Bounds.Size.Width, loop1 + 1)
            g.DrawLine(pBlack, 0, loop1 + 2, My.Computer.Screen.Bounds.Size.Width, loop1 + 2)
        Next
        PictureBox3.Image = bmp
        g.Dispose()
        pTransparent.Dispose()
        pBlack.Dispose()
    End Sub

    ' Convert an integer to binary format.
    Private Function ToBinary(ByVal i As Integer) As String
        ' 5 gives "00000101". PadLeft never shortens, so 256 gives nine digits and a negative
        ' value gives 32.
        Return Convert.ToString(i, 2).PadLeft(8, "0")
    End Function

    ' Convert a string of ones and zeros to an integer.
    Public Function ToDecimal(ByVal input As String) As Integer
        ' "101" gives 5; a character other than 0 or 1 makes Convert.ToInt32 throw.
        Return Convert.ToInt32(input, 2)
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash: "C:\a\b.tti" gives "b.tti". A string compared
    ''' with Nothing in Visual Basic also matches "", so both give "". Forward slashes are not
    ''' treated as separators.
    ''' </summary>
    Public Function FileTitle(ByVal file_name As String) As String
        If file_name = Nothing Then
            Return ""
        End If

        Dim pos0 As Integer = file_name.LastIndexOf("\")
        If pos0 >= 0 Then
            Return file_name.Substring(pos0 + 1)
        Else
            Return file_name
        End If
    End Function

    Private Function IsBitSet(ByVal b As Int32, ByVal pos As Int32) As Boolean
        ' IsBitSet(5, 2) is True, because 5 is binary 101 and bit 2 is set.
        Return (b And (1 << pos)) <> 0
    End Function

    ''' <summary>
    ''' Renders one frame for each of the six blink phases with the shared renderer at size 16 and
    ''' writes them as an animated GIF with the same 166 ms per phase as ThreadBlink, so the file
    ''' flashes like the screen. The frames are disposed once the file has been written.
    ''' </summary>
    Public Sub SaveAsAnimatedBlink(ByVal fileToWrite As String)
        Dim delay As TimeSpan() = New TimeSpan(5) {}
        Dim images As Image() = New Image(5) {}
        ' generating images on the fly; delays are 166 ms for all
        delay(0) = TimeSpan.FromMilliseconds(166)
        delay(1) = TimeSpan.FromMilliseconds(166)
        delay(2) = TimeSpan.FromMilliseconds(166)
        delay(3) = TimeSpan.FromMilliseconds(166)
        delay(4) = TimeSpan.FromMilliseconds(166)
        delay(5) = TimeSpan.FromMilliseconds(166)

        images(0) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 1, False, False, 10, False, Nothing, True)
        images(1) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 2, False, False, 10, False, Nothing, True)
        images(2) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 4, False, False, 10, False, Nothing, True)
        images(3) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 8, False, False, 10, False, Nothing, True)
        images(4) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 16, False, False, 10, False, Nothing, True)
        images(5) = pageRenderer.GenerateBitmap(currentPP, 16, 2, False, 32, False, False, 10, False, Nothing, True)

        ' Can specify any optional quantizer and/or ditherer here:
        ImageExtensions.SaveAsAnimatedGif(images, fileToWrite, delay)
        Dim loop1 As Integer
        For loop1 = 0 To 5
            images(loop1).Dispose()
        Next loop1
    End Sub

    Private Sub CommandBars_Execute(sender As Object, e As AxXtremeCommandBars._DCommandBarsEvents_ExecuteEvent) Handles CommandBars.Execute

        ' Routes every menu and popup command by its control ID.
        Select Case e.control.Id
            Case ID_FILE_EXPORTTOEDITTF
                EncodeEditTF()
            Case ID_FILE_CONNECT
                If FormConnect.ShowDialog = DialogResult.OK Then
                    ' The form's default instance is disposed after each use, so the next
                    ' ShowDialog gets a fresh instance.
                    FormConnect.Dispose()
                    ' The Boolean is -1 or 0 and And with the Integer port acts bitwise, so this
                    ' is true only for a non-empty server and a non-zero port.
                    If Not connectServer = "" And connectPort Then Connect()
                Else
                    FormConnect.Dispose()
                End If
            Case ID_FILE_EXPORTTOIMAGE
                Dim saveFile As New CommonSaveFileDialog("Export to image")
                saveFile.Filters.Add(New CommonFileDialogFilter("PNG", "*.png"))
                saveFile.Filters.Add(New CommonFileDialogFilter("GIF", "*.gif"))
                saveFile.Filters.Add(New CommonFileDialogFilter("BMP", "*.bmp"))
                saveFile.Filters.Add(New CommonFileDialogFilter("JPEG", "*.jpg"))
                If saveFile.ShowDialog() = CommonFileDialogResult.Ok Then
                    ' The extension check ignores case: ".gif" gives the animated blink export,
                    ' and any other name gets a single frame, rendered with hidden text shown,
                    ' saved through Bitmap.Save with just the file name.
                    If LCase(Microsoft.VisualBasic.Right(saveFile.FileName, 4)) = ".gif" Then
                        SaveAsAnimatedBlink(saveFile.FileName)
                    Else
                        Dim rx As New TeletextRenderer
                        Dim bm As Bitmap = rx.GenerateBitmap(currentPP, 16, 2, False, 0, True, False, 10, False, Nothing, True)
                        bm.Save(saveFile.FileName)
                        bm.Dispose()
                    End If
                End If
                saveFile.Dispose()
            Case ID_FILE_EXIT
                Close()
            Case ID_FILE_SEND
                Dim td As New TaskDialog()
                td.Icon = TaskDialogStandardIcon.Error
                td.Caption = "Error"
                td.Text = "Not supported yet"
                td.OwnerWindowHandle = Handle
                td.Show()
                td.Dispose()
            Case ID_FILE_PRINT
                PrintDialog1.Document = PrintDocument1
                If PrintDialog1.ShowDialog() = DialogResult.OK Then PrintDocument1.Print()
            Case ID_FILE_PRINTPREVIEW
                PrintPreviewDialog1.Document = PrintDocument1
                PrintPreviewDialog1.ShowDialog()
            Case ID_FILE_OPEN
                Dim openFile As New CommonOpenFileDialog("Open")
                openFile.Filters.Add(New CommonFileDialogFilter("TTI Files (*)", "*.tti"))
                If openFile.ShowDialog() = CommonFileDialogResult.Ok Then
                    LoadData(openFile.FileName)
                End If
                openFile.Dispose()
            Case ID_FILE_SAVE
                Dim saveFile As New CommonSaveFileDialog("Save")
                saveFile.Filters.Add(New CommonFileDialogFilter("TTI Files (*)", "*.tti"))
                If saveFile.ShowDialog() = CommonFileDialogResult.Ok Then
                    SaveData(saveFile.FileName)
                End If
                saveFile.Dispose()
            Case ID_HELP_ABOUT
                AboutBox1.ShowDialog()
                AboutBox1.Close()
            Case ID_HELP_VIEWHELP
                Help.ShowHelp(ParentForm, Path.Combine(Application.StartupPath, "vtx-client.chm"), HelpNavigator.TableOfContents, "")
            ' Each teletext entry sends ESC followed by the character 64 + code, the same form
            ' SaveData uses for control codes: Alpha red is code 1 and sends ESC "A". Code 27 has
            ' no entry, and nothing is sent unless connected.
            Case ID_TT_ALPHABLACK
                SendESCcode(0)
            Case ID_TT_ALPHARED
                SendESCcode(1)
            Case ID_TT_ALPHAGREEN
                SendESCcode(2)
            Case ID_TT_ALPHAYELLOW
                SendESCcode(3)
            Case ID_TT_ALPHABLUE
                SendESCcode(4)
            Case ID_TT_ALPHAMAGENTA
                SendESCcode(5)
            Case ID_TT_ALPHACYAN
                SendESCcode(6)
            Case ID_TT_ALPHAWHITE
                SendESCcode(7)
            Case ID_TT_FLASH
                SendESCcode(8)
            Case ID_TT_STEADY
                SendESCcode(9)
            Case ID_TT_ENDBOX
                SendESCcode(10)
            Case ID_TT_STARTBOX
                SendESCcode(11)
            Case ID_TT_NORMALSIZE
                SendESCcode(12)
            Case ID_TT_DOUBLEHEIGHT
                SendESCcode(13)
            Case ID_TT_DOUBLEWIDTH
                SendESCcode(14)
            Case ID_TT_DOUBLESIZE
                SendESCcode(15)
            Case ID_TT_MOSAICSBLACK
                SendESCcode(16)
            Case ID_TT_MOSAICSRED
                SendESCcode(17)
            Case ID_TT_MOSAICSGREEN
                SendESCcode(18)
            Case ID_TT_MOSAICSYELLOW
                SendESCcode(19)
            Case ID_TT_MOSAICSBLUE
                SendESCcode(20)
            Case ID_TT_MOSAICSMAGENTA
                SendESCcode(21)
            Case ID_TT_MOSAICSCYAN
                SendESCcode(22)
            Case ID_TT_MOSAICSWHITE
                SendESCcode(23)
            Case ID_TT_CONCEAL
                SendESCcode(24)
            Case ID_TT_CONTIGUOUSMOSAICGRAPHICS
                SendESCcode(25)
            Case ID_TT_SEPARATEDMOSAICGRAPHICS
                SendESCcode(26)
            Case ID_TT_BLACKBACKGROUND
                SendESCcode(28)
            Case ID_TT_NEWBACKGROUND
                SendESCcode(29)
            Case ID_TT_HOLDMOSAICS
                SendESCcode(30)
            Case ID_TT_RELEASEMOSAICS
                SendESCcode(31)
            Case ID_VIEW_CONTROLCODES
                ' Each view toggle redraws at once; CommandBars_UpdateEvent keeps the menu check
                ' mark in step with the flag.
                showControlCodes = Not showControlCodes
                UpdateTeletext()
            Case ID_VIEW_HIDDENTEXT
                showHiddenInfo = Not showHiddenInfo
                UpdateTeletext()
            Case ID_VIEW_SCANLINES
                showScanlines = Not showScanlines
                PictureBox3.Visible = showScanlines
                UpdateTeletext()
            Case ID_FILE_DOWNLOAD
                ' Restarts the downloader state and parses the page now on screen, which has to be
                ' a header frame with "|I" and "|L" fields for the download to begin.
                downloading = True
                currentFrame = 0
                downloadByteOffset = 0
                downloadAttempts = 0

                InterpretDownloadPage()
        End Select
    End Sub

    Private Sub SendESCcode(ByVal code As Integer)
        ' Sends nothing unless connected, so choosing a code while offline has no effect.
        If connectionState = 2 Then client.SendAsync(Chr(27) & Chr(64 + code))
    End Sub

    ''' <summary>
    ''' Clears bit 7 of each character in rows 0 to 24. The array is a reference, so even when
    ''' passed ByVal, the rows are changed in the caller's array.
    ''' </summary>
    Private Sub ShiftDown(ByVal s() As String)
        Dim loop1 As Integer
        Dim loop2 As Integer

        For loop1 = 0 To 24
            For loop2 = 1 To 40
                If Asc(Mid(s(loop1), loop2, 1)) > 127 Then
                    Mid(s(loop1), loop2, 1) = Chr(Asc(Mid(s(loop1), loop2, 1)) - 128)
                End If
            Next loop2
        Next loop1
    End Sub

    ''' <summary>
    ''' Runs when the command bars ask for a control's state: the View items show check marks that
    ''' mirror the flags, and Download and Send are enabled only while connected and not
    ''' downloading.
    ''' </summary>
    Private Sub CommandBars_UpdateEvent(ByVal sender As Object, ByVal e As AxXtremeCommandBars._DCommandBarsEvents_UpdateEvent) Handles CommandBars.UpdateEvent
        Dim pCommandBarControl As XtremeCommandBars.CommandBarControl
        pCommandBarControl = e.control
        Select Case pCommandBarControl.Id
            Case ID_VIEW_CONTROLCODES
                pCommandBarControl.Checked = showControlCodes
            Case ID_VIEW_HIDDENTEXT
                pCommandBarControl.Checked = showHiddenInfo
            Case ID_VIEW_SCANLINES
                pCommandBarControl.Checked = showScanlines
            Case ID_FILE_DOWNLOAD
                pCommandBarControl.Enabled = Not downloading And connectionState = 2
            Case ID_FILE_SEND
                pCommandBarControl.Enabled = Not downloading And connectionState = 2
        End Select
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        ' Moving lastUpdate far into the future makes the quiet-period branch run once; it runs
        ' again only after VideotexCodeInsert stamps the time of newly received data. So the
        ' downloader sees each page once, after it has stopped changing for a second.
        If lastUpdate.AddSeconds(1) < Date.Now Then
            ' Timeout
            lastUpdate = New Date(2300, 1, 1)
            If downloading Then
                InterpretDownloadPage()
            End If
        End If
        UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' Steps a frame letter by character code and wraps after z: 99 ("c") gives 100 ("d"), and 122
    ''' ("z") gives 97 ("a").
    ''' </summary>
    Private Function AddFrame(fc As Integer) As Integer
        fc += 1
        If fc = 123 Then fc = 97
        Return fc
    End Function

    ''' <summary>
    ''' Reads rows 1 to 22 as one 880-character frame. A frame whose checksum passes is either the
    ''' header (when currentFrame is 0), which sets up the target file, or a data frame, which is
    ''' decoded and appended. After any frame that passes, the key for the next page is sent; a
    ''' failed checksum sends "*00" and counts an attempt. Five attempts end the download.
    ''' </summary>
    Private Sub InterpretDownloadPage()
        Dim loop1 As Integer
        Dim binaryOutput(1) As Byte

        Dim output As String = ""
        For loop1 = 1 To 22
            output = output & currentPP.row(loop1)
        Next loop1

        ' Only the first frame is tested for the header fields; a page without both "|I" and "|L"
        ' stops the download before any checksum is checked.
        If currentFrame = 0 AndAlso (GetStringBetween(output, "|I", "|") = "" Or GetStringBetween(output, "|L", "|") = "") Then
            downloading = False
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Error"
            td.Text = "Page does not contain telesoftware"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
            Exit Sub
        End If

        If IsChecksumFrameCorrect(output) Then
            If currentFrame = 0 Then
                ' Cleared while the save dialog is open, so a timer tick during the modal dialog
                ' cannot start processing this page again; it is set back once a file has been
                ' chosen.
                downloading = False
                currentFrame = Asc(GetStringBetween(output, "|G", "|"))
                expectedFrame = AddFrame(currentFrame)
                downloadFilename = GetStringBetween(output, "|I", "|")
                totalFramesToDownload = GetStringBetween(output, "|L", "|")

                Dim saveFile As New CommonSaveFileDialog("Save Downloaded File")
                saveFile.DefaultFileName = downloadFilename
                saveFile.Title = "Save Downloaded File"
                With saveFile
                    .Filters.Add(New CommonFileDialogFilter("All files", "*.*"))
                    If Not .ShowDialog(Me.Handle) = CommonFileDialogResult.Ok Then
                        .Dispose()
                        Dim td As New TaskDialog()
                        td.Icon = TaskDialogStandardIcon.Error
                        td.Caption = "Error"
                        td.Text = "Downloading cancelled"
                        td.OwnerWindowHandle = Handle
                        td.Show()
                        td.Dispose()
                        Exit Sub
                    End If
                    ' Asterisks are removed from the chosen path, and an existing file of that
                    ' name is deleted because data frames are appended.
                    downloadFilename = Replace(.FileName, "*", "")
                    .Dispose()
                    If File.Exists(downloadFilename) Then File.Delete(downloadFilename)
                End With
                downloading = True
            Else

                Using objWriter As New System.IO.FileStream(downloadFilename, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                    For loop1 = 0 To Len(output) - 1
                        If output.Substring(loop1, 1) = "|" Then
                            loop1 += 1
                            Select Case output.Substring(loop1, 1)
                                Case "A"
                                Case "T"
                                Case "D"
                                Case "}"
                                    binaryOutput(0) = 125
                                    objWriter.Write(binaryOutput, 0, 1)
                                Case "E"
                                    binaryOutput(0) = 124
                                    objWriter.Write(binaryOutput, 0, 1)
                                Case "L"
                                    binaryOutput(0) = 13
                                    objWriter.Write(binaryOutput, 0, 1)
                                Case "F"
                                    downloading = False
                                    Dim td As New TaskDialog()
                                    td.Icon = TaskDialogStandardIcon.Information
                                    td.Caption = "Info"
                                    td.Text = "Download finished"
                                    td.OwnerWindowHandle = Handle
                                    td.Show()
                                    td.Dispose()
                                    Exit For
                                Case "I"
                                Case "G"
                                    loop1 += 1
                                    currentFrame = Asc(output.Substring(loop1, 1))
                                    ' A frame letter other than the expected one sends "*_",
                                    ' counts an attempt and stops decoding this frame; a matching
                                    ' letter advances expectedFrame.
                                    If currentFrame <> expectedFrame Then
                                        client.SendAsync("*_")
                                        downloadAttempts += 1
                                        Exit For
                                    Else
                                        expectedFrame = AddFrame(currentFrame)
                                    End If
                                Case "Z"
                                    ' Setting the index to the length ends the loop after this
                                    ' pass.
                                    loop1 = Len(output)
                                    downloadAttempts = 0
                                Case "0"
                                    downloadByteOffset = 0
                                Case "1"
                                    downloadByteOffset = -64
                                Case "2"
                                    downloadByteOffset = 64
                                Case "3"
                                    downloadByteOffset = 96
                                Case "4"
                                    downloadByteOffset = 128
                                Case "5"
                                    downloadByteOffset = 160

                            End Select
                        Else
                            ' A plain "}" stands for a space. The offset is added to the character
                            ' code: with offset 64, "A" (65) is written as 129, and with -64, "a"
                            ' (97) is written as 33. A sum outside 0 to 255 makes Convert.ToByte
                            ' throw.
                            Dim character As String = output.Substring(loop1, 1)
                            If character = "}" Then character = " "
                            binaryOutput(0) = Convert.ToByte(Asc(character) + downloadByteOffset)
                            objWriter.Write(binaryOutput, 0, 1)
                        End If

                    Next loop1
                End Using
            End If

            ' After frame letter z (122) the key "0" is sent; after any other frame it is "_".
            If currentFrame = 122 Then
                client.SendAsync("0")
            Else
                client.SendAsync("_")
            End If

        Else
            client.SendAsync("*00")
            downloadAttempts += 1
        End If

        If downloadAttempts >= 5 Then
            downloading = False
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Error"
            td.Text = "Too many download errors"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a frame that starts with "|A" and has three decimal digits right after its first
    ''' "|Z" which equal the XOR of every character code between "|A" and "|Z". Example: "|Aab|Z003"
    ''' has "|Z" at index 4, so the loop XORs the Mid positions 3 and 4, "a" (97) and "b" (98),
    ''' giving 3, which matches "003". A page with more than one "|A" or "|Z" is rejected with a
    ''' message, and the download stops.
    ''' </summary>
    Private Function IsChecksumFrameCorrect(ByVal frameAsString As String) As Boolean
        Dim checksum As Integer = 0
        If Not Microsoft.VisualBasic.Left(frameAsString, 2) = "|A" Then Return False
        Dim checksumPos As Integer = frameAsString.IndexOf("|Z")
        If checksumPos = -1 Then Return False
        ' The three characters after "|Z" are read as a decimal number; a frame whose checksum
        ' digits are not a number fails.
        Dim i As Integer
        If Not Integer.TryParse(frameAsString.Substring(checksumPos + 2, 3), i) Then Return False
        For loop1 = 3 To checksumPos
            checksum = checksum Xor Asc(Mid(frameAsString, loop1, 1))
        Next loop1
        If Not checksum = i Then Return False
        If InstanceCount(frameAsString, "|A") > 1 Or InstanceCount(frameAsString, "|Z") > 1 Then
            Dim td As New TaskDialog()
            td.Icon = TaskDialogStandardIcon.Error
            td.Caption = "Error"
            td.Text = "Downloader does not support multiple blocks on one page"
            td.OwnerWindowHandle = Handle
            td.Show()
            td.Dispose()
            downloading = False
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splitting on the search text gives one more piece than it has occurrences, so the upper
    ''' bound equals the count: "x|Ay|Az" split on "|A" gives three pieces and a count of 2. Empty
    ''' search text gives 0.
    ''' </summary>
    Public Function InstanceCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long
        If Len(StringToFind) > 0 Then
            InstanceCount = UBound(Split(StringToSearch, StringToFind))
        Else
            InstanceCount = 0
        End If
    End Function

    ''' <summary>
    ''' Returns the text between the first occurrence of first and the next occurrence of second:
    ''' "x|Iname|y" with "|I" and "|" gives "name". If either is missing the result is "". The piece
    ''' taken ends at any second occurrence of first, so for "|Iab|Icd|" the result is "", because
    ''' "ab" contains no "|".
    ''' </summary>
    Public Shared Function GetStringBetween(token As String, first As String, second As String) As String
        If (Not token.Contains(first)) Then
            Return ""
        End If

        Dim afterFirst As String = token.Split(New String() {first}, StringSplitOptions.None)(1)

        If (Not afterFirst.Contains(second)) Then
            Return ""
        End If

        Dim beforeSecond As String = afterFirst.Split(New String() {second}, StringSplitOptions.None)(0)
        Return beforeSecond
    End Function

End Class
