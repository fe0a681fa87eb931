' Stand-in for the Bing translator (v2/Http.svc: Translate, TranslateArray, Detect) and its token
' service (v2/OAuth2-13), both retired. The token service is a sign-in service, so it is plain: it
' issues a token for any client id and secret that aren't blank. Translation is plain too: word by
' word through words.txt, where words it lacks stay as they are, and Detect names the language whose
' words the text holds most.
Imports System.IO
Imports System.Xml.Linq

Public Module Bing
    ''' <summary>
    ''' Issued tokens stay valid for the life of the process and are never dropped, though the reply
    ''' below gives expires_in 600; the real service refused a token once those ten minutes had
    ''' passed.
    ''' </summary>
    Private ReadOnly tokens As New HashSet(Of String)
    Private ReadOnly serialization As XNamespace = "http://schemas.microsoft.com/2003/10/Serialization/"
    Private ReadOnly service As XNamespace = "http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2"
    Private ReadOnly list As List(Of Dictionary(Of String, String)) = Words()

    Public Function Token(ByVal request As Request) As Reply
        Dim form As Dictionary(Of String, String) = Request.Fields(request.Body)
        If Not form.ContainsKey("client_id") OrElse form("client_id").Trim() = "" OrElse Not form.ContainsKey("client_secret") OrElse form("client_secret").Trim() = "" Then
            Return New Reply("400 Bad Request", "application/json", "{""error"":""invalid_client"",""error_description"":""client_id and client_secret are required""}")
        End If
        Dim issued As String = Guid.NewGuid().ToString("N")
        SyncLock tokens
            tokens.Add(issued)
        End SyncLock
        Return New Reply("200 OK", "application/json", String.Format("{{""access_token"":""{0}"",""token_type"":""http://schemas.xmlsoap.org/ws/2009/11/swt-token-profile-1.0"",""expires_in"":""600"",""scope"":""http://api.microsofttranslator.com""}}", issued))
    End Function

    Public Function Answer(ByVal request As Request) As Reply
        Dim authorization As String = Nothing
        request.Headers.TryGetValue("Authorization", authorization)
        SyncLock tokens
            If authorization Is Nothing OrElse Not authorization.StartsWith("Bearer ") OrElse Not tokens.Contains(authorization.Substring(7)) Then
                Return New Reply("401 Unauthorized", "text/plain", "Argument Exception: the authorization header holds no valid token")
            End If
        End SyncLock
        Dim query As Dictionary(Of String, String) = Request.Fields(request.Url.Query)
        Dim reply As XElement
        Select Case request.Url.AbsolutePath.Substring("/v2/Http.svc/".Length)
            Case "Translate"
                reply = New XElement(serialization + "string", Translate(query("text"), query("from"), query("to")))
            Case "Detect"
                reply = New XElement(serialization + "string", Detect(query("text")))
            Case "TranslateArray"
                Dim body As XElement = XElement.Parse(request.Body)
                reply = New XElement(service + "ArrayOfTranslateArrayResponse", body.Element("Texts").Elements().Select(Function(t) New XElement(service + "TranslateArrayResponse", New XElement(service + "TranslatedText", Translate(t.Value, body.Element("From").Value, body.Element("To").Value)))))
            Case Else
                Return New Reply("404 Not Found", "text/plain", "Not found: " & request.Url.AbsolutePath)
        End Select
        Return New Reply("200 OK", "application/xml", reply.ToString())
    End Function

    ''' <summary>The word list, read once: each line's words by their language.</summary>
    Private Function Words() As List(Of Dictionary(Of String, String))
        Dim lines As String() = File.ReadAllLines(Server.DataFile("words.txt")).Where(Function(l) Not l.StartsWith("#")).ToArray()
        Dim languages As String() = lines(0).Split(ControlChars.Tab)
        Return lines.Skip(1).Select(Function(l) l.Split(ControlChars.Tab).Select(Function(w, i) New With {.w = w, .i = i}).ToDictionary(Function(x) languages(x.i), Function(x) x.w)).ToList()
    End Function

    Private Function Translate(ByVal text As String, ByVal fromLanguage As String, ByVal toLanguage As String) As String
        If fromLanguage = "" Then fromLanguage = Detect(text)
        Return String.Join(" ", text.Split(" "c).Select(Function(word)
                                                            Dim line As Dictionary(Of String, String) = list.FirstOrDefault(Function(l) l.ContainsKey(fromLanguage) AndAlso l.ContainsKey(toLanguage) AndAlso String.Equals(l(fromLanguage), word, StringComparison.OrdinalIgnoreCase))
                                                            Return If(line Is Nothing, word, line(toLanguage))
                                                        End Function))
    End Function

    Private Function Detect(ByVal text As String) As String
        Dim textWords As String() = text.ToLower().Split(" "c)
        Return list(0).Keys.OrderByDescending(Function(language) textWords.Count(Function(w) list.Any(Function(l) l(language).ToLower() = w))).First()
    End Function
End Module
