' Stand-in for a videotex (viewdata) host, which can't be had here. It listens on 127.0.0.1 and
' serves frames from a folder, and one file as telesoftware on a page of its own.
' Start: VideotexHost <port> <folder of frames> [<telesoftware file> <page>]
' A frame is the file <page><frame letter> in the folder (0a, 1a, 1b ...), sent as it is.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class VideotexHost
    Private ReadOnly folder As String
    Private ReadOnly telesoftwarePage As String = ""
    Private ReadOnly telesoftwareFrames As New List(Of String)

    Public Shared Sub Main(ByVal args As String())
        Dim host As New VideotexHost(args)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() host.Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Private Sub New(ByVal args As String())
        folder = args(1)
        If args.Length >= 4 Then
            telesoftwarePage = args(3)
            EncodeTelesoftware(args(2))
        End If
    End Sub

    ''' <summary>
    ''' "*page_" goes to that page's frame a, "_" to the next frame, "*_" to the frame before and
    ''' "*00" sends the frame again. Anything else is echoed. 255 and the two bytes after it are
    ''' dropped.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim page As String = "0"
        Dim frame As Integer = 97
        Dim entry As String = Nothing
        Dim skip As Integer = 0
        Dim buffer(255) As Byte
        Dim count As Integer
        SendFrame(stream, page, frame)
        Do
            Try
                count = stream.Read(buffer, 0, buffer.Length)
            Catch ex As IOException
                count = 0
            End Try
            If count = 0 Then Exit Do
            For loop1 As Integer = 0 To count - 1
                Dim c As Char = ChrW(buffer(loop1))
                If buffer(loop1) = 255 Then skip = 3
                If skip > 0 Then
                    skip -= 1
                ElseIf entry IsNot Nothing Then
                    If c = "_" And entry = "" Then
                        If GetFrame(page, frame - 1) IsNot Nothing Then frame -= 1
                        SendFrame(stream, page, frame)
                        entry = Nothing
                    ElseIf c = "_" Then
                        If GetFrame(entry, 97) IsNot Nothing Then
                            page = entry
                            frame = 97
                        End If
                        SendFrame(stream, page, frame)
                        entry = Nothing
                    ElseIf Char.IsDigit(c) Then
                        entry &= c
                        If entry = "00" Then
                            SendFrame(stream, page, frame)
                            entry = Nothing
                        End If
                    Else
                        entry = Nothing
                    End If
                ElseIf c = "*" Then
                    entry = ""
                ElseIf c = "_" Then
                    If GetFrame(page, frame + 1) IsNot Nothing Then frame += 1
                    SendFrame(stream, page, frame)
                Else
                    stream.Write(buffer, loop1, 1)
                End If
            Next loop1
        Loop
        client.Close()
    End Sub

    Private Function GetFrame(ByVal page As String, ByVal frame As Integer) As Byte()
        If page = telesoftwarePage Then
            If frame - 97 >= 0 And frame - 97 < telesoftwareFrames.Count Then Return telesoftwareFrames(frame - 97).Select(Function(c) CByte(AscW(c))).ToArray()
            Return Nothing
        End If
        Dim fileName As String = Path.Combine(folder, page & ChrW(frame))
        If File.Exists(fileName) Then Return File.ReadAllBytes(fileName)
        Return Nothing
    End Function

    Private Sub SendFrame(ByVal stream As NetworkStream, ByVal page As String, ByVal frame As Integer)
        Dim data As Byte() = GetFrame(page, frame)
        If data IsNot Nothing Then stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Frame a is the header with the name and the frame count, and the data frames follow in
    ''' letter order. Rows 1 to 22 hold "|A", "|G" and the frame letter, the data, "|F" on the
    ''' last, and "|Z" with the XOR checksum of the characters between "|A" and "|Z".
    ''' </summary>
    Private Sub EncodeTelesoftware(ByVal fileName As String)
        ' "|0" to "|5" set the offset that is added to each plain character.
        Dim offsets() As Integer = {0, -64, 64, 96, 128, 160}
        Dim offset As Integer = 0
        Dim tokens As New List(Of String)
        For Each b As Byte In File.ReadAllBytes(fileName)
            If b = 124 Then
                tokens.Add("|E")
            ElseIf b = 125 Then
                tokens.Add("|}")
            ElseIf b = 13 Then
                tokens.Add("|L")
            Else
                If Not IsPlain(b - offset) Then
                    For loop1 As Integer = 0 To 5
                        If IsPlain(b - offsets(loop1)) Then
                            offset = offsets(loop1)
                            tokens.Add("|" & loop1)
                            Exit For
                        End If
                    Next loop1
                End If
                ' A space is sent as "}".
                If b - offset = 32 Then tokens.Add("}") Else tokens.Add(ChrW(b - offset))
            End If
        Next
        Dim frames As New List(Of String)
        Dim body As String = ""
        For Each token As String In tokens
            If body.Length + token.Length > 868 Then
                frames.Add(body)
                body = ""
            End If
            body &= token
        Next
        frames.Add(body & "|F")
        telesoftwareFrames.Add(MakeFrame("|Ga|I" & Path.GetFileName(fileName) & "|L" & frames.Count, "header"))
        For loop1 As Integer = 0 To frames.Count - 1
            telesoftwareFrames.Add(MakeFrame("|G" & ChrW(98 + loop1) & frames(loop1), "frame " & ChrW(98 + loop1)))
        Next loop1
    End Sub

    Private Shared Function IsPlain(ByVal c As Integer) As Boolean
        Return c >= 32 And c <= 126 And c <> 124 And c <> 125
    End Function

    Private Shared Function MakeFrame(ByVal content As String, ByVal title As String) As String
        Dim checksum As Integer = 0
        For Each c As Char In content
            checksum = checksum Xor AscW(c)
        Next
        Return ChrW(12) & ("Telesoftware " & title).PadRight(40) & ("|A" & content & "|Z" & checksum.ToString("000")).PadRight(880)
    End Function
End Class
