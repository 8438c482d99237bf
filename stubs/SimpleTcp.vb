' Stand-in for the SimpleTcp package (SuperSimpleTcp), which the registry here does not serve:
' a TCP client on System.Net.Sockets with the members that vtx-client calls.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SimpleTcp

    Public Class SimpleTcpClient
        Implements IDisposable
        Public Settings As New SimpleTcpClientSettings
        Public Events As New SimpleTcpClientEvents
        Public Keepalive As New SimpleTcpKeepaliveSettings
        Public Logger As Action(Of String)

        Private ReadOnly serverAddress As IPAddress
        Private ReadOnly serverPort As Integer
        Private tcp As TcpClient
        Private stream As NetworkStream

        ''' <summary>
        ''' Resolves the server name at once, and throws when it can't be found.
        ''' </summary>
        Public Sub New(ByVal server As String, ByVal port As Integer)
            ' An IPv4 address comes first, so "localhost" reaches a host on 127.0.0.1.
            serverAddress = Dns.GetHostAddresses(server).OrderBy(Function(a) a.AddressFamily <> AddressFamily.InterNetwork).First()
            serverPort = port
        End Sub

        Public Sub Connect()
            tcp = New TcpClient(serverAddress.AddressFamily)
            If Not tcp.ConnectAsync(serverAddress, serverPort).Wait(Settings.ConnectTimeoutMs) Then
                tcp.Close()
                Throw New TimeoutException("Timeout connecting to " & serverAddress.ToString & ":" & serverPort)
            End If
            tcp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, Keepalive.EnableTcpKeepAlives)
            stream = tcp.GetStream()
            Events.RaiseConnected(Me)
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start()
        End Sub

        Private Sub ReadLoop()
            Dim buffer(4095) As Byte
            Dim count As Integer
            Do
                Try
                    count = stream.Read(buffer, 0, buffer.Length)
                Catch ex As Exception
                    If Logger IsNot Nothing Then Logger(ex.Message)
                    count = 0
                End Try
                If count = 0 Then Exit Do
                Dim data(count - 1) As Byte
                Array.Copy(buffer, data, count)
                Events.RaiseDataReceived(Me, New DataReceivedEventArgs(data))
            Loop
            tcp.Close()
            Events.RaiseDisconnected(Me)
        End Sub

        ''' <summary>
        ''' Each character goes out as one byte, Chr 0 to 255.
        ''' </summary>
        Public Sub SendAsync(ByVal data As String)
            ' Unlike SimpleTcp, which encodes a string as UTF-8 and returns a Task, this stub
            ' keeps only the low byte of each character's Asc code and writes the bytes before it
            ' returns.
            Dim bytes(data.Length - 1) As Byte
            For loop1 As Integer = 0 To data.Length - 1
                bytes(loop1) = CByte(Asc(data(loop1)) And 255)
            Next loop1
            SendAsync(bytes)
        End Sub

        ' The bytes are written before this returns.
        Public Sub SendAsync(ByVal data As Byte())
            SyncLock Me
                stream.Write(data, 0, data.Length)
            End SyncLock
        End Sub

        ' Closing the socket ends the reader thread.
        Public Sub Dispose() Implements IDisposable.Dispose
            If tcp IsNot Nothing Then tcp.Close()
        End Sub
    End Class

    Public Class SimpleTcpClientSettings
        Public ConnectTimeoutMs As Integer = 5000
    End Class

    Public Class SimpleTcpKeepaliveSettings
        Public EnableTcpKeepAlives As Boolean
    End Class

    Public Class SimpleTcpClientEvents
        Public Event Connected As EventHandler
        Public Event Disconnected As EventHandler
        Public Event DataReceived As EventHandler(Of DataReceivedEventArgs)

        Friend Sub RaiseConnected(ByVal sender As Object)
            RaiseEvent Connected(sender, EventArgs.Empty)
        End Sub

        Friend Sub RaiseDisconnected(ByVal sender As Object)
            RaiseEvent Disconnected(sender, EventArgs.Empty)
        End Sub

        Friend Sub RaiseDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
            RaiseEvent DataReceived(sender, e)
        End Sub
    End Class

    Public Class DataReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Data As Byte()

        Public Sub New(ByVal data As Byte())
            Me.Data = data
        End Sub
    End Class

End Namespace
