Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Runs the program's FormMain, its default instance, on one UI thread for all tests, and reaches
''' into it where a modal dialog stands in the way.
''' </summary>
Public Module UI
    ''' <summary>
    ''' This is set once, on the UI thread, and every test reuses the same instance after that.
    ''' </summary>
    Private mainForm As videotexclient.FormMain

    Public ReadOnly Property Form As videotexclient.FormMain
        Get
            ' On first use this starts an STA thread with its own message loop, and then waits
            ' until the form is shown, so that Invoke has a window to post to.
            If mainForm Is Nothing Then
                Dim shown As New ManualResetEvent(False)
                Dim ui As New Thread(Sub()
                                         mainForm = videotexclient.My.MyProject.Forms.FormMain
                                         AddHandler mainForm.Shown, Sub() shown.Set()
                                         Application.Run(mainForm)
                                     End Sub)
                ui.SetApartmentState(ApartmentState.STA)
                ui.IsBackground = True
                ui.Start()
                shown.WaitOne()
            End If
            Return mainForm
        End Get
    End Property

    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        ' Invoke blocks the test thread until the delegate has run on the UI thread, and passes
        ' back its value.
        Return Form.Invoke(f)
    End Function

    Public Sub Run(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Public Function GetField(ByVal name As String) As Object
        ' This reads a private instance field of FormMain by name; an unknown name makes the call
        ' fail.
        Return Run(Function() GetType(videotexclient.FormMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        Run(Sub() GetType(videotexclient.FormMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value))
    End Sub

    Public Function CallPrivate(ByVal name As String, ParamArray args As Object()) As Object
        ' This calls a private FormMain method on the UI thread and returns its result, or Nothing
        ' for a Sub.
        Return Run(Function() GetType(videotexclient.FormMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, args))
    End Function

    Public Function Row(ByVal index As Integer) As String
        Return CType(GetField("currentPP"), videotexclient.FormMain.PageProperties).row(index)
    End Function

    ''' <summary>
    ''' Chooses the command with this id from the menus, without waiting for what it opens.
    ''' </summary>
    Public Sub Choose(ByVal id As Integer)
        ' BeginInvoke returns at once, so a command that opens a modal dialog does not block the
        ' test thread.
        Form.BeginInvoke(Sub()
                             Dim item As ToolStripMenuItem = FindItem(Form.MainMenuStrip.Items, id)
                             ' The parent menu is opened before the click, as it would be when a
                             ' user picks the item.
                             CType(item.OwnerItem, ToolStripMenuItem).ShowDropDown()
                             item.PerformClick()
                         End Sub)
    End Sub

    ''' <summary>
    ''' Types a file name into the open file dialog and accepts it.
    ''' </summary>
    Public Sub AnswerFileDialog(ByVal fileName As String)
        Dim dialog As Form = WaitForDialog()
        ' The file name box is the editable combo box, which is the one with DropDown style.
        Run(Sub() AllControls(dialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName)
        ' The click is posted rather than invoked, because accepting can open further modal
        ' windows, such as a message box.
        Form.BeginInvoke(Sub() dialog.AcceptButton.PerformClick())
        WaitFor(Function() Not Run(Function() dialog.Visible))
    End Sub

    ''' <summary>
    ''' Closes the message box that is open and returns its text.
    ''' </summary>
    Public Function CloseMessageBox() As String
        Dim dialog As Form = WaitForDialog()
        ' The message box is found only as a plain Form, so its text is read from its private
        ' msgbox_text field.
        Dim text As String = Run(Function() dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog))
        Run(Sub() dialog.Close())
        WaitFor(Function() Not Run(Function() dialog.Visible))
        Return text
    End Function

    Public Function FindItem(ByVal items As ToolStripItemCollection, ByVal id As Integer) As ToolStripMenuItem
        For Each item As ToolStripMenuItem In items
            ' Each item's Tag carries the CommandBarControl whose Id names the command; the search
            ' goes depth first through the drop-downs and returns Nothing when no item matches.
            If CType(item.Tag, XtremeCommandBars.CommandBarControl).Id = id Then Return item
            Dim found As ToolStripMenuItem = FindItem(item.DropDownItems, id)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' This polls every 50 ms and returns False at the timeout instead of throwing, so callers wrap
    ''' it in Assert.True where the wait is itself the check.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Waits for a window other than FormMain to open, and returns it.
    ''' </summary>
    Public Function WaitForDialog() As Form
        Dim dialog As Form = Nothing
        WaitFor(Function()
                    ' This finds the first visible open form other than FormMain; if none appears
                    ' within ten seconds, it returns Nothing.
                    dialog = Run(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot Form And f.Visible))
                    Return dialog IsNot Nothing
                End Function)
        Return dialog
    End Function

    Public Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        ' Each child comes before all of its descendants, and the parent itself is left out.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function
End Module

''' <summary>
''' A host on 127.0.0.1 that takes one client and keeps what it sends.
''' </summary>
Public Class TestServer
    Implements IDisposable
    ''' <summary>
    ''' Port 0 lets the system choose a free port, which is read back through Port.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private client As TcpClient
    Private ReadOnly received As New List(Of Byte)

    Public Sub New()
        listener.Start()
        Dim reader As New Thread(Sub()
                                     Dim buffer(1023) As Byte
                                     ' count starts at 1 so the loop runs at least once; a Read
                                     ' that returns 0 means the client has closed its end.
                                     Dim count As Integer = 1
                                     Try
                                         ' Only one client is ever accepted, so a second
                                         ' connection to this server is never read.
                                         client = listener.AcceptTcpClient()
                                         Do While count > 0
                                             count = client.GetStream().Read(buffer, 0, buffer.Length)
                                             ' The test thread reads received through Text, so
                                             ' both sides lock it.
                                             SyncLock received
                                                 received.AddRange(buffer.Take(count))
                                             End SyncLock
                                         Loop
                                     Catch ex As Exception
                                         ' The server was stopped.
                                     End Try
                                 End Sub)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            SyncLock received
                ' Each byte becomes the character with the same code from 0 to 255, so a byte 255
                ' compares equal to Chr(255).
                Return New String(received.Select(Function(b) ChrW(b)).ToArray())
            End SyncLock
        End Get
    End Property

    Public Sub Send(ByVal data As String)
        ' The reader thread sets client once the form connects, so Send waits for it first.
        WaitFor(Function() client IsNot Nothing)
        ' One byte is written per character, so the character count is also the byte count.
        client.GetStream().Write(data.Select(Function(c) CByte(AscW(c))).ToArray(), 0, data.Length)
    End Sub

    ''' <summary>
    ''' Connects FormMain to this server, as File > Connect does.
    ''' </summary>
    Public Sub ConnectForm()
        Run(Sub()
                Form.connectServer = "127.0.0.1"
                Form.connectPort = Port
            End Sub)
        CallPrivate("Connect")
        ' 2 is the connected value of connectionState.
        WaitFor(Function() GetField("connectionState") = 2)
    End Sub

    ' Closing the connection leaves FormMain disconnected.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes a pending AcceptTcpClient throw, and that ends the reader
        ' thread.
        listener.Stop()
        If client Is Nothing Then Return
        client.Close()
        ' This waits for FormMain to notice the close and return to state 0.
        WaitFor(Function() GetField("connectionState") = 0)
    End Sub
End Class
