' Calls a Microsoft Translator service for one configured function. runManagedBing first resolves
' the output path with parseOutput, then reads credentials and the from, to and text values from
' the function's inputs, where a non-empty runtime input wins over the configured value. It posts
' the credentials to the token endpoint in My.Settings and builds a bearer header from the
' returned token. By the function name, it then hands that header to bingTranslate,
' bingTranslateArray or bingDetect. Failures come back as strings rather than as thrown
' exceptions.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Text
Module bing

    ''' <summary>
    ''' Default credentials, used unless CONFIG inputs named CLIENTID or CLIENTSECRET supply
    ''' non-blank values.
    ''' </summary>
    Private Const clientID As String = "YOUR_CLIENT_ID"
    Private Const clientSecret As String = "YOUR_CLIENT_SECRET" 'Application Service Principal Secret Key




    ''' <summary>
    ''' Returns either the helper's result or an error message, so callers must read the string
    ''' itself to tell success from failure. Runtime values in inputs are matched to function inputs
    ''' by the number in each input's type.
    ''' </summary>
    Public Function runManagedBing(ByRef myIgniteFunc As igniteFunc, ByVal output As String, ByVal inputs() As String) As String

        Dim bingID As String
        Dim bingSecret As String
        Dim outputPath As String 'the output's path, which parseOutput fills

        Try


            outputPath = ""
            'Extract the Output Path
            bingID = clientID
            bingSecret = clientSecret

            Try
                ' A False result and an exception from parseOutput both end the call here, before
                ' any network request is made.
                If parseOutput(myIgniteFunc, output, outputPath) = False Then Return "Configuration error, path not found for the output -" & output
            Catch ex As Exception
                Return "Configuration error, path not found for the output"
            End Try


            Dim fromLang As String = ""
            Dim toLang As String = ""
            Dim textToTranslate As String = ""

            ' Entries are read in order, so a later entry with the same name overwrites an earlier
            ' one.
            For Each functionInput As igniteFuncInput In myIgniteFunc.inputs

                ' A blank CONFIG value leaves the default credential in place.
                If functionInput.type.ToUpper = "CONFIG" Then
                    If functionInput.name.ToUpper = "CLIENTID" And functionInput.value.Trim <> "" Then
                        bingID = functionInput.value
                    ElseIf functionInput.name.ToUpper = "CLIENTSECRET" And functionInput.value.Trim <> "" Then
                        bingSecret = functionInput.value
                    End If

                ElseIf Left(functionInput.type, 5).ToUpper = "INPUT" Then

                    If functionInput.name.ToUpper = "FROM" Then
                        ' The slot number comes from the type text after its fifth character: type
                        ' "INPUT2" gives Mid = "2", so i = 1 and inputs(1) is used when present
                        ' and non-empty, otherwise the configured value. A bare "INPUT" gives an
                        ' empty string, which Convert.ToInt16 rejects, so the outer Catch returns
                        ' that message.
                        Dim i As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > i AndAlso inputs(i) <> "" Then
                            fromLang = inputs(i)
                        Else
                            fromLang = functionInput.value
                        End If

                    ElseIf functionInput.name.ToUpper = "TO" Then
                        Dim i As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > i AndAlso inputs(i) <> "" Then
                            toLang = inputs(i)
                        Else
                            toLang = functionInput.value
                        End If

                    ElseIf functionInput.name.ToUpper = "TEXT" Then
                        ' The same text value feeds both translation and detection.
                        Dim i As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > i AndAlso inputs(i) <> "" Then
                            textToTranslate = inputs(i)
                        Else
                            textToTranslate = functionInput.value
                        End If

                    End If
                End If
            Next

            ' Escaping the ID and secret keeps characters such as & or = in them from splitting
            ' the form into extra fields.
            Dim args As String = String.Format("grant_type=client_credentials&client_id={0}&client_secret={1}&scope=http://api.microsofttranslator.com", System.Uri.EscapeDataString(bingID), System.Uri.EscapeDataString(bingSecret))

            Dim webRequest As WebRequest = WebRequest.Create(My.Settings.translatorAccessURI)

            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.Method = "POST"
            ' ASCII is enough here because every part of the form is plain ASCII once it has been
            ' escaped.
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(args)
            ' ContentLength must be set before GetRequestStream opens the body.
            webRequest.ContentLength = bytes.Length
            Using outputStream As Stream = webRequest.GetRequestStream()
                outputStream.Write(bytes, 0, bytes.Length)

            End Using
            Dim webResponse As WebResponse = webRequest.GetResponse()

            ' The token response is JSON; only its access_token field is used below.
            Dim serializer As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(BingAdmAccessToken))

            Dim token As BingAdmAccessToken = CType(serializer.ReadObject(webResponse.GetResponseStream), BingAdmAccessToken)
            webResponse.Close()

            ' This one header authorizes whichever helper is called next.
            Dim headerText As String = "Bearer " + token.access_token

            ' Name checks are exact and case-sensitive. Any other name falls through to the
            ' message below, after the token request has already been made.
            If myIgniteFunc.name = "Translate" Then
                runManagedBing = bingTranslate(headerText, fromLang, toLang, textToTranslate)
                Exit Function
            End If

            If myIgniteFunc.name = "TranslateArray" Then
                runManagedBing = bingTranslateArray(headerText, fromLang, toLang, textToTranslate)
                Exit Function
            End If
            If myIgniteFunc.name = "Detect" Then
                runManagedBing = bingDetect(headerText, textToTranslate)
                Exit Function

            End If

            Return "Only Translate method is supported for Microsoft Bing"
        Catch ex As Exception
            ' Only the message is returned here, while the helpers return the full exception text.
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Sends the text, source and target language as escaped query parameters in a GET request. The
    ''' reply is parsed as XML and its InnerText is returned, which strips the markup and leaves the
    ''' translated text.
    ''' </summary>
    Function bingTranslate(ByVal headervalue As String, ByVal fromLang As String, ByVal tolang As String, ByVal text As String) As String

        Try
            Dim url As String = String.Format(My.Settings.translatorURI & "Translate?text={0}&from={1}&to={2}", System.Uri.EscapeDataString(text),
                                              System.Uri.EscapeDataString(fromLang), System.Uri.EscapeDataString(tolang))
            Dim translationWebRequest As WebRequest = WebRequest.Create(url)
            translationWebRequest.Headers.Add("Authorization", headervalue)
            Dim response As WebResponse = translationWebRequest.GetResponse()
            Dim translatedStream As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

            Dim result As New XmlDocument()
            Using translatedStream
                result.LoadXml(translatedStream.ReadToEnd())
            End Using

            Return result.InnerText

        Catch ex As Exception
            ' The result is "Error: " followed by the exception's type, message and stack trace,
            ' so that prefix is the only sign of failure.
            Return "Error: " & ex.ToString
        End Try

    End Function



    ''' <summary>
    ''' Wraps the single text in a TranslateArrayRequest XML body and sends it as a POST, then
    ''' flattens the XML reply to its text.
    ''' </summary>
    Function bingTranslateArray(ByVal headervalue As String, ByVal fromLang As String, ByVal tolang As String, ByVal text As String) As String

        Try


            Dim uri As String = My.Settings.translatorURI & "TranslateArray"
            Dim body As String = "<TranslateArrayRequest><AppId /><From>{0}</From><Options> <Category xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2' /><ContentType xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2'>{1}</ContentType><ReservedFlags xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2' /><State xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2' /><Uri xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2' /><User xmlns='http://schemas.datacontract.org/2004/07/Microsoft.MT.Web.Service.V2' /></Options><Texts><string xmlns='http://schemas.microsoft.com/2003/10/Serialization/Arrays'>{2}</string></Texts><To>{3}</To></TranslateArrayRequest>"
            ' Placeholders are {0} from, {1} content type, {2} text, {3} to.
            ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities, so user
            ' text cannot break the XML structure.
            Dim strBody = String.Format(body, System.Security.SecurityElement.Escape(fromLang), "text/plain", System.Security.SecurityElement.Escape(text), System.Security.SecurityElement.Escape(tolang))

            ' ContentLength uses the UTF-8 byte count rather than the character count: "é" is one
            ' character but two bytes.
            Dim data As Byte() = Encoding.UTF8.GetBytes(strBody)

            ' Create request to Microsoft Translator Service
            Dim request As WebRequest = WebRequest.Create(uri)

            ' Configure the HTTP request for an HTTP Post.
            request.Headers.Add("Authorization", headervalue)

            request.ContentType = "text/xml"
            request.Method = "POST"
            request.ContentLength = data.Length

            ' Write the data contained in body to the stream contained in the HTTP request.
            Using requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
            End Using

            ' The response object will contain the translation of the text, fromLang and tolang.language values.
            Dim response As WebResponse = request.GetResponse()

            Dim translatedStream As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

            Dim result As New XmlDocument
            Using translatedStream
                result.LoadXml(translatedStream.ReadToEnd())
            End Using

            ' InnerText joins every text node in the reply, so any other text values returned
            ' alongside the translation end up in this same string.
            Return result.InnerText



        Catch ex As Exception
            Return "Error: " & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Asks the service to identify the language of the text, using only a text query parameter,
    ''' and returns the InnerText of the XML reply.
    ''' </summary>
    Function bingDetect(ByVal headervalue As String, ByVal text As String) As String

        Try
            Dim url As String = String.Format(My.Settings.translatorURI & "Detect?text={0}", System.Uri.EscapeDataString(text))
            Dim translationWebRequest As WebRequest = WebRequest.Create(url)
            translationWebRequest.Headers.Add("Authorization", headervalue)
            Dim response As WebResponse = translationWebRequest.GetResponse()
            Dim translatedStream As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

            Dim result As New XmlDocument()
            Using translatedStream
                result.LoadXml(translatedStream.ReadToEnd())
            End Using

            Return result.InnerText

        Catch ex As Exception
            ' Errors use the same "Error: " plus full exception format as the other helpers.
            Return "Error: " & ex.ToString
        End Try

    End Function

End Module
