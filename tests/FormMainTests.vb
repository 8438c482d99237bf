Imports videotexclient.resource
Imports System.Reflection

''' <summary>
''' The program's jobs, through FormMain as it runs.
''' </summary>
Public Class FormMainTests

    <Fact>
    Public Sub StartShowsMenusAndStatusBar()
        ' The three top-level menu captions are read in order, on the UI thread, from the main
        ' menu strip.
        Assert.Equal({"&File", "&View", "&Help"}, Run(Function() Form.MainMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()))
        ' Pane 2 holds a clock, so the test keeps its text and passes only if the text changes
        ' within three seconds.
        Dim time As String = Run(Function() Form.CommandBars.StatusBar.FindPane(2).Text)
        Assert.True(WaitFor(Function() Run(Function() Form.CommandBars.StatusBar.FindPane(2).Text) <> time, 3))
        ' Pane 0 shows the connection state, and pane 1 shows today's date in the current
        ' culture's short date format.
        Assert.Equal("Disconnected", Run(Function() Form.CommandBars.StatusBar.FindPane(0).Text))
        Assert.Equal(FormatDateTime(Now, vbShortDate), Run(Function() Form.CommandBars.StatusBar.FindPane(1).Text))
    End Sub

    <Fact>
    Public Sub ConnectDialogHandsServerToFormMain()
        Using server As New TestServer
            ' An empty server connects to nothing.
            Choose(ID_FILE_CONNECT)
            ' The dialog is modal, so Choose posts the command without waiting for it, and
            ' WaitForDialog picks up the window once it is visible.
            Dim dialog As videotexclient.FormConnect = WaitForDialog()
            Run(Sub()
                    dialog.TextBoxServer.Text = ""
                    dialog.TextBoxPort.Text = server.Port
                    dialog.ButtonOK.PerformClick()
                End Sub)
            ' An empty server name is given half a second to connect, and then connectionState
            ' must still be 0, the disconnected value that TestServer.Dispose also waits for.
            Thread.Sleep(500)
            Assert.Equal(0, GetField("connectionState"))

            Choose(ID_FILE_CONNECT)
            dialog = WaitForDialog()
            ' The dialog keeps the port that was entered on the first try.
            Assert.Equal(server.Port.ToString, Run(Function() dialog.TextBoxPort.Text))
            Run(Sub()
                    dialog.TextBoxServer.Text = "localhost"
                    dialog.ButtonOK.PerformClick()
                End Sub)
            ' On connecting, the client first sends the bytes 255, 253, 3; a byte 255 and the two
            ' bytes after it are what VideotexHost drops from its input.
            Assert.True(WaitFor(Function() server.Text = Chr(255) & Chr(253) & Chr(3)))
            ' A form feed clears the page, and escape plus "A" is stored in row 0 as Chr(1), the
            ' letter's code less 64 (65 - 64 = 1).
            server.Send(Chr(12) & Chr(27) & "AHello")
            Assert.True(WaitFor(Function() Row(0).StartsWith(Chr(1) & "Hello")))
            Assert.True(WaitFor(Function() Run(Function() Form.CommandBars.StatusBar.FindPane(0).Text) = "Connected to localhost:" & server.Port))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedConnectionIsReported()
        ' Disposing the server stops its listener, so nothing listens on this port any more.
        Dim closedPort As Integer
        Using server As New TestServer
            closedPort = server.Port
        End Using
        Run(Sub()
                Form.connectServer = "127.0.0.1"
                Form.connectPort = closedPort
            End Sub)
        ' BeginInvoke is used rather than Run because Connect shows a modal message box, and
        ' Invoke would not return while it is open.
        Form.BeginInvoke(Sub() CallPrivate("Connect"))
        Assert.Equal("Could not connect to the server", CloseMessageBox())
    End Sub

    <Fact>
    Public Sub KeysGoToTheHost()
        Using server As New TestServer
            server.ConnectForm()
            ' The expected text shows each key's mapping: "*" and "1" pass through, "#" is sent as
            ' "_" and space as "`".
            For Each key As Char In "*1# "
                CallPrivate("FocusBox_KeyPress", Form.FocusBox, New KeyPressEventArgs(key))
            Next
            ' Home is sent as "*0_", the request for page 0; PageUp as "*_", the previous frame;
            ' Up as Chr(11); and Backspace as Chr(8).
            For Each key As Keys In {Keys.Home, Keys.PageUp, Keys.Up, Keys.Back}
                CallPrivate("FocusBox_KeyDown", Form.FocusBox, New KeyEventArgs(key))
            Next
            Assert.True(WaitFor(Function() server.Text.EndsWith("*1_`*0_*_" & Chr(11) & Chr(8))))
        End Using
    End Sub

    <Fact>
    Public Sub StatusBarPopupSendsTeletextCodes()
        Using server As New TestServer
            server.ConnectForm()
            ' A right click on the status bar opens the teletext codes.
            Run(Sub()
                    Dim strip As StatusStrip = Form.Controls.OfType(Of StatusStrip).First()
                    ' OnMouseDown is protected, so it is reached by reflection; the click lands
                    ' two pixels inside status item 1.
                    GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(strip, {New MouseEventArgs(MouseButtons.Right, 1, strip.Items(1).Bounds.X + 2, 5, 0)})
                End Sub)
            Dim popup As ContextMenuStrip = Nothing
            Assert.True(WaitFor(Function()
                                    ' No public reference holds the popup, so the test scans
                                    ' ToolStripManager's private list of weak references for a
                                    ' visible ContextMenuStrip.
                                    Dim strips As IEnumerable = GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
                                    popup = strips.Cast(Of WeakReference).Select(Function(w) TryCast(w.Target, ContextMenuStrip)).FirstOrDefault(Function(s) s IsNot Nothing AndAlso s.Visible)
                                    Return popup IsNot Nothing
                                End Function))
            Assert.Equal(31, popup.Items.Count)
            Run(Sub() FindItem(popup.Items, ID_TT_DOUBLEHEIGHT).PerformClick())
            ' Double height goes out as escape plus "M", whose code 77 less 64 gives 13, the
            ' double-height code used in the renderer tests.
            Assert.True(WaitFor(Function() server.Text.EndsWith(Chr(27) & "M")))
        End Using
    End Sub

    <Fact>
    Public Sub ViewCommandsToggleWithCheckMarks()
        ' Every test shares one form, so the current state is read first and the checks compare
        ' against it instead of a fixed value.
        Dim shown As Boolean = GetField("showControlCodes")
        Choose(ID_VIEW_CONTROLCODES)
        Assert.True(WaitFor(Function() GetField("showControlCodes") = Not shown))
        ' Item 1 is the View menu, and opening its drop-down lets the check marks be read.
        Run(Sub() CType(Form.MainMenuStrip.Items(1), ToolStripMenuItem).ShowDropDown())
        Assert.Equal(Not shown, Run(Function() FindItem(Form.MainMenuStrip.Items, ID_VIEW_CONTROLCODES).Checked))
        Choose(ID_VIEW_SCANLINES)
        Assert.True(WaitFor(Function() Run(Function() Form.PictureBox3.Visible) = GetField("showScanlines")))
        ' Choosing both commands again restores the view for the tests that follow.
        Choose(ID_VIEW_CONTROLCODES)
        Choose(ID_VIEW_SCANLINES)
        Assert.True(WaitFor(Function() GetField("showControlCodes") = shown))
    End Sub

    <Fact>
    Public Sub ResizingFitsThePage()
        Run(Sub() Form.ClientSize = New Size(500, 400))
        Dim small As Integer = GetField("currentFontSize")
        Run(Sub() Form.ClientSize = New Size(1000, 800))
        Dim large As Integer = GetField("currentFontSize")
        Assert.True(large > small)
        Assert.True(GetField("rowHeight") * 24 <= Run(Function() Form.Panel1.Height))
        ' The image is 40 columns wide plus a 10-pixel margin on each side; a column width of 20
        ' would give 820 pixels.
        Assert.True(WaitFor(Function() Run(Function() Form.PictureBox1.Image.Width) = 2 * 10 + 40 * GetField("columnWidth")))
    End Sub

    <Fact>
    Public Sub SavedPageComesBackWithOpen()
        Dim file As String = Path.Combine(Path.GetTempPath(), "vtx-test.tti")
        If IO.File.Exists(file) Then IO.File.Delete(file)
        CallPrivate("VideotexCodeInsert", Chr(12) & Chr(27) & "ARed" & Chr(27) & "M" & Chr(127))
        Dim saved As String = Row(0)
        CallPrivate("SaveData", file)
        ' A lone form feed clears the page, so a matching row afterwards can only have come from
        ' the file.
        CallPrivate("VideotexCodeInsert", CStr(Chr(12)))
        Choose(ID_FILE_OPEN)
        AnswerFileDialog(file)
        Assert.True(WaitFor(Function() Row(0) = saved))
    End Sub

    <Fact>
    Public Sub EditTFLinkComesBackWithItsCharacterSet()
        CallPrivate("VideotexCodeInsert", Chr(12) & Chr(27) & "BGreen")
        Dim saved As String = Row(0)
        ' The link carries character set 3 in its "#3:" part, and ImportEditTF must restore both
        ' that set and the page.
        Dim link As String = "http://edit.tf/#3:" & CallPrivate("EncodeEditTFFormat")
        Dim charSet As Integer = GetField("charSet")
        CallPrivate("VideotexCodeInsert", CStr(Chr(12)))
        CallPrivate("ImportEditTF", link)
        Assert.Equal(3, GetField("charSet"))
        Assert.Equal(saved, Row(0))
        ' charSet is put back so the tests that follow see the form's original set.
        SetField("charSet", charSet)
    End Sub

    <Fact>
    Public Sub PrintPutsThePageOnThePrinter()
        ' The print dialog is accepted as it opens, and the test passes once a new file appears in
        ' the PDF folder of the user profile within 30 seconds.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim before As Integer = If(Directory.Exists(folder), Directory.GetFiles(folder).Length, 0)
        Choose(ID_FILE_PRINT)
        Dim dialog As Form = WaitForDialog()
        Run(Sub() dialog.AcceptButton.PerformClick())
        Assert.True(WaitFor(Function() Directory.Exists(folder) AndAlso Directory.GetFiles(folder).Length > before, 30))
    End Sub

    <Fact>
    Public Sub GifExportHoldsTheBlinkPhases()
        Dim file As String = Path.Combine(Path.GetTempPath(), "vtx-test.gif")
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Choose(ID_FILE_EXPORTTOIMAGE)
        AnswerFileDialog(file)
        Assert.True(WaitFor(Function() IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0))
        ' The file can exist and be non-empty before writing ends, so there is a further wait
        ' before it is loaded.
        Thread.Sleep(500)
        Using gif As SixLabors.ImageSharp.Image = SixLabors.ImageSharp.Image.Load(file)
            ' The image must have six frames, and the last must have a delay of 17, in the
            ' hundredths of a second that GIF uses.
            Assert.Equal(6, gif.Frames.Count)
            Assert.Equal(17, SixLabors.ImageSharp.MetadataExtensions.GetGifMetadata(gif.Frames(5).Metadata).FrameDelay)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersion()
        Choose(ID_HELP_ABOUT)
        Dim dialog As Form = WaitForDialog()
        Assert.Contains("Version ", String.Join(" ", Run(Function() AllControls(dialog).Select(Function(c) c.Text).ToArray())))
        Run(Sub() dialog.AcceptButton.PerformClick())
        Assert.True(WaitFor(Function() Not Run(Function() dialog.Visible)))
    End Sub

    <Fact>
    Public Sub DownloadSavesTheServedFile()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "vtx-download")
        Directory.CreateDirectory(folder)
        Dim served As String = Path.Combine(folder, "served.bin")
        Dim saved As String = Path.Combine(folder, "saved.bin")
        If IO.File.Exists(saved) Then IO.File.Delete(saved)
        ' Byte i holds i * 7 mod 256; for example, byte 40 is 280 - 256 = 24, and neighbouring
        ' bytes always differ by 7, so a lost or shifted byte would show.
        IO.File.WriteAllBytes(served, Enumerable.Range(0, 1024).Select(Function(i) CByte((i * 7) Mod 256)).ToArray())
        Dim port As Integer
        ' Opening and disposing a TestServer gives a port that was free a moment earlier, for
        ' VideotexHost to listen on.
        Using free As New TestServer
            port = free.Port
        End Using
        ' VideotexHost serves frames from the folder, with served.bin encoded as page 9; Main
        ' never returns, so the background thread lasts until the test process ends.
        Dim host As New Thread(Sub() VideotexHost.Main({port, folder, served, "9"}))
        host.IsBackground = True
        host.Start()
        Thread.Sleep(500)
        Run(Sub()
                Form.connectServer = "127.0.0.1"
                Form.connectPort = port
            End Sub)
        CallPrivate("Connect")
        ' "*9_" asks VideotexHost for frame a of page 9, which is the telesoftware header.
        GetField("client").SendAsync("*9_")
        ' A frame begins with a form feed and a 40-character title row, so "|A" starts row 1; the
        ' number of data frames follows "|L".
        Assert.True(WaitFor(Function() Row(1).StartsWith("|A|Ga|Iserved.bin|L")))
        Choose(ID_FILE_DOWNLOAD)
        AnswerFileDialog(saved)
        Assert.Equal("Download finished", CloseMessageBox())
        ' The file may still be being written after the message, so the test waits for its length
        ' before comparing bytes.
        WaitFor(Function() New FileInfo(saved).Length = 1024)
        Assert.Equal(IO.File.ReadAllBytes(served), IO.File.ReadAllBytes(saved))
        ' A connection that closes leaves FormMain disconnected for the tests after this one.
        Using server As New TestServer
            server.ConnectForm()
        End Using
    End Sub

    <Fact>
    Public Sub GarbledChecksumAsksForTheFrameAgain()
        Using server As New TestServer
            server.ConnectForm()
            ' A form feed, a blank title row, then frame b with the check field "1x2", which is
            ' not a number and so can never match.
            server.Send(Chr(12) & Space(40) & "|A|GbData|Z1x2")
            Assert.True(WaitFor(Function() Row(1).StartsWith("|A|GbData|Z1x2")))
            ' 98 is the character code of frame letter b.
            SetField("currentFrame", 98)
            SetField("downloadAttempts", 0)
            CallPrivate("InterpretDownloadPage")
            ' "*00" is the request to send the same frame again, and downloadAttempts counts this
            ' one retry.
            Assert.True(WaitFor(Function() server.Text.EndsWith("*00")))
            Assert.Equal(1, GetField("downloadAttempts"))
        End Using
    End Sub

End Class
