' Stand-in web server for what the add-in reaches on the web and can't be had here: the
' function-sources repo (GET /repo/<name> answers <name>.xml from a folder), Amazon's Product
' Advertising API (Amazon.vb), which the add-in reaches through it as a proxy, and the Bing
' translator with its token service (Bing.vb). It listens on 127.0.0.1 only. It reads HTTP/1.1
' itself, because requests that reach it as a proxy name another host in their request line,
' which HttpListener refuses.
'   Server <port> <folder of the repo's source configs>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Server
    Private ReadOnly listener As TcpListener
    Private ReadOnly repoFolder As String

    Public Sub New(ByVal port As Integer, ByVal repoFolder As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        Me.repoFolder = repoFolder
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Call New Server(CInt(args(0)), args(1)).Start()
        Console.WriteLine("Listening on http://127.0.0.1:{0}/", args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        listener.Start()
        listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ByVal result As IAsyncResult)
        Using client As TcpClient = listener.EndAcceptTcpClient(result)
            listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reply As Reply = Answer(New Request(stream))
                Dim body As Byte() = Encoding.UTF8.GetBytes(reply.Body)
                Dim head As Byte() = Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0}" & vbCrLf & "Content-Type: {1}; charset=utf-8" & vbCrLf & "Content-Length: {2}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf, reply.Status, reply.ContentType, body.Length))
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>A data file of the server's, beside it.</summary>
    Public Shared Function DataFile(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    Private Function Answer(ByVal request As Request) As Reply
        Dim path As String = request.Url.AbsolutePath
        If path.StartsWith("/repo/") Then
            Dim file As String = IO.Path.Combine(repoFolder, path.Substring(6) & ".xml")
            If IO.File.Exists(file) Then Return New Reply("200 OK", "text/xml", IO.File.ReadAllText(file))
        End If
        If path = "/onca/xml" Then Return Amazon.Answer(request)
        If path = "/v2/OAuth2-13" Then Return Bing.Token(request)
        If path.StartsWith("/v2/Http.svc/") Then Return Bing.Answer(request)
        Return New Reply("404 Not Found", "text/plain", "Not found: " & path)
    End Function
End Class

Public Class Reply
    Public ReadOnly Status As String, ContentType As String, Body As String

    Public Sub New(ByVal status As String, ByVal contentType As String, ByVal body As String)
        Me.Status = status
        Me.ContentType = contentType
        Me.Body = body
    End Sub
End Class

''' <summary>One HTTP request: its request line, headers and body, read from the connection.</summary>
Public Class Request
    Public ReadOnly Method As String, Url As Uri, Body As String
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal stream As Stream)
        Dim requestLine As String() = ReadLine(stream).Split(" "c)
        Dim line As String = ReadLine(stream)
        While line <> ""
            Dim colon As Integer = line.IndexOf(":"c)
            Headers(line.Substring(0, colon)) = line.Substring(colon + 1).Trim()
            line = ReadLine(stream)
        End While
        Method = requestLine(0)
        ' A proxy's request names the host; a server's names only the path.
        Url = New Uri(New Uri("http://" & Headers("Host") & "/"), requestLine(1))
        Dim length As Integer = If(Headers.ContainsKey("Content-Length"), CInt(Headers("Content-Length")), 0)
        Dim bytes(length - 1) As Byte
        Dim read As Integer = 0
        While read < length
            read += stream.Read(bytes, read, length - read)
        End While
        Body = Encoding.UTF8.GetString(bytes)
    End Sub

    ''' <summary>The fields of a query or of a form body, unescaped.</summary>
    Public Shared Function Fields(ByVal text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair As String In text.TrimStart("?"c).Split("&"c)
            Dim parts As String() = pair.Split(New Char() {"="c}, 2)
            If parts(0) <> "" Then result(Uri.UnescapeDataString(parts(0))) = Uri.UnescapeDataString(If(parts.Length > 1, parts(1), ""))
        Next
        Return result
    End Function

    Private Shared Function ReadLine(ByVal stream As Stream) As String
        Dim line As New StringBuilder
        Dim b As Integer = stream.ReadByte()
        While b <> -1 AndAlso b <> 10
            line.Append(ChrW(b))
            b = stream.ReadByte()
        End While
        Return line.ToString().TrimEnd(ChrW(13))
    End Function
End Class
