Imports System.IO
Imports System.Net
Imports System.Security
Imports Xunit

' The tests share the echo server's request log and the configs folder, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the add-in as Excel does: each call runs the Excel stand-in, with the add-in beside it in
''' the tests' output folder, under the environment that the README's start command sets. The web
''' API and the stand-in server, whose repo is the tests' configs folder, start before the first.
''' </summary>
Public Module Excel
    Public ReadOnly Folder As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory)

    Sub New()
        WebApi.Start()
        Call New Server(8931, Path.Combine(Folder, "../../../configs")).Start()
    End Sub

    Public Function Cell(ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("mono", "ExcelHost.exe " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = Folder
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:8931/"
        info.EnvironmentVariables("PATH") = Path.GetFullPath(Path.Combine(Folder, "../../../../stubs/Windows")) & ":" & info.EnvironmentVariables("PATH")
        Using p As Process = Process.Start(info)
            Dim value As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return value.TrimEnd()
        End Using
    End Function
End Module

''' <summary>
''' A plain web API on 127.0.0.1:8932 that answers with what it was sent: the method, the query,
''' the body and the X-Key header, as JSON, a JSON array, XML or text according to its path.
''' </summary>
Public Class WebApi
    Public Shared ReadOnly Requests As New List(Of String)
    Private Shared ReadOnly listener As New HttpListener

    Public Shared Sub Start()
        listener.Prefixes.Add("http://127.0.0.1:8932/")
        listener.Start()
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Shared Sub Answer(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext = listener.EndGetContext(result)
        listener.BeginGetContext(AddressOf Answer, Nothing)
        Dim request As HttpListenerRequest = context.Request
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        Dim query As String = request.Url.Query.TrimStart("?"c)
        SyncLock Requests
            Requests.Add(request.RawUrl & " " & body)
        End SyncLock
        Dim echo As String = String.Format("""method"":""{0}"",""query"":""{1}"",""body"":""{2}"",""key"":""{3}""", request.HttpMethod, query, body, request.Headers("X-Key"))
        Dim reply As String
        Select Case request.Url.AbsolutePath
            Case "/array"
                reply = "[{" & echo & "},{""query"":""second""}]"
            Case "/xml"
                reply = If(query.Contains("fail"), "<reply><error>refused</error></reply>", "<reply xmlns:e=""urn:echo""><ok/><e:query>" & SecurityElement.Escape(query) & "</e:query></reply>")
            Case "/txt"
                reply = body
            Case Else
                reply = "{" & echo & "}"
        End Select
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Class
