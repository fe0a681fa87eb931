' Reads web API function definitions from XML source files, calls the endpoints they describe and
' pulls values out of each reply. loadSource deserializes a source file into an ignite object and
' selects one function definition. If the file is missing locally, it first fetches it from the
' configured repository. runFunction then resolves the requested output to a path with
' parseOutput, builds the URL, body and headers from configured and caller-supplied inputs, and
' sends the request with a WebClient. The reply goes by format to one of the retrieveDataFrom
' helpers, which apply the path as XPath, a JSON token path or a key lookup. Failures come back as
' message strings in place of data.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Excel_Ignite
    Public Const URL_STRING As String = "http://www.addin-vendor.example/ignite"

    ''' <summary>
    ''' Downloads the repo setting followed by the lowercased source name into configs under the
    ''' application base folder, asking the user before replacing an existing file. Declining leaves
    ''' the old file and still returns True. Any exception returns a message string, so the result
    ''' is untyped; loadSource ignores it and checks the file again.
    ''' </summary>
    Function getSourceFromRepo(ByVal source)
        Try
            Dim fileName = System.AppDomain.CurrentDomain.BaseDirectory & "configs\" & source & ".xml"
            If File.Exists(fileName) Then
                If MsgBox("source file for " & source & " already exists, do you want to overwrite it?", vbYesNo) = vbYes Then
                    ' The arguments pass an empty user name and password, no UI, a 100000 ms
                    ' timeout and overwrite True, which lets the confirmed case replace the file.
                    My.Computer.Network.DownloadFile(My.Settings.repo & source.ToLower, fileName, "", "", False, 100000, True)
                End If
            Else
                My.Computer.Network.DownloadFile(My.Settings.repo & source.ToLower, fileName, "", "", False, 100000, True)
            End If
            Return True
        Catch ex As Exception
            Return "Cannot download source from repo " & source
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when a usable definition was found, otherwise a message. source is the full local
    ''' path, while src is the bare name used for the repository download. myIgnite gets the whole
    ''' document and myIgniteFunc the first function whose trimmed name equals function_name
    ''' ignoring case. In wizard mode an unmatched name returns "" instead of an error.
    ''' </summary>
    Function loadSource(ByVal source As String, ByVal function_name As String, ByRef myIgniteFunc As igniteFunc, ByRef myIgnite As ignite, ByVal inWizard As Boolean, ByVal src As String) As String
        Dim ser As New Xml.Serialization.XmlSerializer(GetType(ignite))
        Try
            ' The second check confirms the download worked, since getSourceFromRepo's result is
            ' not inspected.
            If Not File.Exists(source) Then getSourceFromRepo(src)
            If Not File.Exists(source) Then Return "Source file for " & src & " cannot be found local or online."
            Using reader As New StreamReader(source)
                myIgnite = CType(ser.Deserialize(reader), ignite)
            End Using
            ser = Nothing
            For Each func As igniteFunc In myIgnite.func
                If func.name.Trim.ToUpper = function_name.Trim.ToUpper Then
                    myIgniteFunc = func
                    Exit For
                End If
            Next
            If myIgniteFunc.name = "" Then Return IIf(inWizard, "", "No matching function found for " & function_name & " in " & source)
            ' Format names are compared case-insensitively against the four formats runFunction
            ' has branches for.
            If myIgniteFunc.format.ToUpper <> "JSON" And myIgniteFunc.format.ToUpper <> "JSON_ARRAY" And myIgniteFunc.format.ToUpper <> "XML" And myIgniteFunc.format.ToUpper <> "TXT" Then Return "Invalid function format type. Only JSON, XML and TXT are accepted"
            ' Definitions whose endpoint is MANAGED skip the method check; runFunction sends GET
            ' as a download and any other method as an upload.
            If myIgniteFunc.endpoint.ToUpper <> "MANAGED" And myIgniteFunc.method.Trim.ToUpper <> "GET" And myIgniteFunc.method.Trim.ToUpper <> "POST" Then Return "Invalid function method. Only GET or POST is supported"
            Return ""
        Catch ex As Exception
            Return "Source  file Exception: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks an optional success marker, then evaluates path as XPath and joins the matches with
    ''' commas. Exceptions, including bad XPath, come back as their message text.
    ''' </summary>
    Function retrieveDataFromXML(ByRef doc As XmlDocument, ByVal ok_path As String, ByVal error_path As String, ByVal path As String) As String
        Try
            Dim node As XmlNode
            Dim nodeList As XmlNodeList
            Dim ns As XmlNamespaceManager
            Dim result As String
            ' The status check runs only when both paths are configured: a node at ok_path means
            ' success, and otherwise the text at error_path is reported.
            If ok_path.Trim <> "" AndAlso error_path.Trim <> "" Then
                node = doc.SelectSingleNode(ok_path)
                If node Is Nothing Then
                    node = doc.SelectSingleNode(error_path)
                    If Not node Is Nothing Then
                        Return "API ERROR -" & node.InnerText
                    Else
                        Return "API ERROR"
                    End If
                End If
            End If
            result = ""
            ns = New XmlNamespaceManager(doc.NameTable)
            ' Each prefixed namespace declared on the root element is registered under the same
            ' prefix, so xmlns:a="urn:x" lets the path use a:. An unprefixed default namespace is
            ' not registered.
            For Each attr As XmlAttribute In doc.DocumentElement.Attributes
                If Left(attr.Name, 6).ToUpper = "XMLNS:" Then
                    ns.AddNamespace(Mid(attr.Name, 7), attr.Value)
                End If
            Next
            nodeList = doc.SelectNodes(path, ns)
            If nodeList.Count = 0 Then
                result = "ERROR - Cannot found element"
            Else
                result = ""
                For Each node In nodeList
                    ' Nodes with children, such as an element holding text, contribute InnerXml,
                    ' which keeps markup and escaping; the rest contribute their text.
                    If node.HasChildNodes Then
                        result = result & node.InnerXml & ","
                    Else
                        result = result & node.InnerText & ","
                    End If
                Next
                ' Two matches "1" and "2" build "1,2," and dropping the last character gives
                ' "1,2".
                result = Left(result, Len(result) - 1)
            End If
            Return result
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies path to one element of a top-level JSON array, chosen by the zero-based arrayIndex.
    ''' An empty path returns the raw reply without parsing it.
    ''' </summary>
    Function retrieveDataFromJSONArray(ByRef s As String, ByVal path As String, ByVal arrayIndex As Integer) As String
        Try
            Dim o As JObject
            Dim ar As JArray
            Dim result As String
            result = ""
            If path = "" Then Return s
            ar = JArray.Parse(s)
            If ar.Count = 0 Then
                result = "ERROR - Server returns no data"
            ElseIf arrayIndex >= ar.Count Then
                result = "ERROR - Server returns " + ar.Count.ToString + " data point"
            Else
                ' The chosen element must be a JSON object; any other kind fails the conversion,
                ' and the exception message is returned.
                o = ar.Item(arrayIndex)
                '--- EVALUATE EXPRESSION AND GET VALUES
                Dim t As JToken = o.SelectToken(path)
                If t Is Nothing Then
                    result = "ERROR - Cannot found element"
                Else
                    ' ToString gives a string value without quotes and an object or array as
                    ' indented JSON.
                    result = t.ToString()
                End If
            End If
            Return result
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same lookup for a reply whose top level is one object. A reply that is an array fails
    ''' JObject.Parse, and the parse message is returned.
    ''' </summary>
    Function retrieveDataFromJSONString(ByRef s As String, ByVal path As String) As String
        Try
            Dim o As JObject
            Dim result As String
            result = ""
            If path = "" Then Return s
            o = JObject.Parse(s)
            Dim t As JToken = o.SelectToken(path)
            If t Is Nothing Then
                result = "ERROR - Cannot found element"
            Else
                result = t.ToString()
            End If
            Return result
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Function retrieveDataFromTXTString(ByRef s As String, ByVal path As String, ByVal fieldDelimiter As String, ByVal valueDelimiter As String) As String
        Try
            Dim parts() As String
            Dim t_res() As String
            Dim res As String
            res = ""
            ' "/" is the path "ALL" produces for TXT and returns the whole reply. For example,
            ' "a=1&b=2" split on "&" and "=" gives "2" for path "b". A missing key, or one with no
            ' value, returns "", and the last matching key wins.
            If path = "/" Then Return s
            parts = s.Split(fieldDelimiter)
            For Each t As String In parts
                ' Only the text between the first and second value delimiter is kept, so "a=1=2"
                ' yields "1" for key "a".
                t_res = t.Split(valueDelimiter)
                If path = t_res(0) Then
                    res = If(t_res.Length > 1, t_res(1), "")
                End If
            Next
            Return res

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Adds one parameter to a URL or post body. Empty values change nothing; EscapeUriString
    ''' serves only as that emptiness test.
    ''' </summary>
    Function runFunc_add_get_post(ByVal target As String, ByVal process As String, ByVal paramName As String, ByVal paramValue As String) As String
        If process.ToUpper.Contains("REPLACE") Then
            If Not Uri.EscapeUriString(paramValue) = "" Then target = target.Replace("{" & paramName & "}", paramValue)
        Else
            ' Otherwise an escaped pair is appended, e.g. q with "a b" adds "&q=a%20b".
            If Not Uri.EscapeUriString(paramValue) = "" Then target = target & "&" & paramName & "=" & Uri.EscapeDataString(paramValue)
        End If
        ' When the target started empty, as postData often does, the leading "&" is dropped,
        ' giving "q=a%20b".
        If Left(target, 1) = "&" Then target = Mid(target, 2)
        Return target
    End Function

    ''' <summary>
    ''' Builds and sends the request for one function definition and returns the extracted output or
    ''' an error message.
    ''' </summary>
    Function runFunction(ByRef myIgniteFunc As igniteFunc, ByVal output As String, Optional inputs() As String = Nothing) As String
        Dim tUri As String = ""
        Dim inputIndex As Integer = 0
        Dim inputValue As String
        Dim path As String = ""
        Dim OK_path As String = ""
        Dim ERROR_path As String = ""
        Dim postData As String = ""
        Dim arrayIndex As Integer = 0
        Try
            ' At least one input element is required even when the function uses none; empty
            ' strings are accepted.
            If Trim(myIgniteFunc.name) = "" Or Trim(output) = "" Or inputs Is Nothing OrElse inputs.Length = 0 Then Return "Wrong inputs or output specified"
            ' Status paths are read only after the output name resolves.
            If Not parseOutput(myIgniteFunc, output, path) Then
                Return "Configuration error, path not found for the output -" & output
            ElseIf myIgniteFunc.status IsNot Nothing Then
                OK_path = myIgniteFunc.status.OK_path
                ERROR_path = myIgniteFunc.status.ERROR_path
            End If
        Catch ex As Exception
            Return "Configuration error, path not found for the output"
        End Try
        Try
            If myIgniteFunc.format.ToUpper = "JSON_ARRAY" Then
                ' For JSON_ARRAY the first caller input is the array index and is removed, so
                ' INPUTn counts from the second argument. With inputs {"2","abc"} the index is 2
                ' and INPUT1 is "abc". A non-numeric index is reported by the outer Catch.
                arrayIndex = inputs(0)
                RemoveAt(inputs, 0)
            End If
            tUri = myIgniteFunc.endpoint
            postData = myIgniteFunc.postData
            Dim IGWebClient As New WebClient
            IGWebClient.Proxy = WebRequest.DefaultWebProxy
            If myIgniteFunc.windowsAuth = "UseDefaultCredentials" Then
                IGWebClient.UseDefaultCredentials = True
            End If
            ' Inputs are applied in configuration order, so a later header of the same name
            ' overwrites an earlier one.
            For Each inputConfig In myIgniteFunc.inputs
                If Left(inputConfig.type, 6).ToUpper = "CONFIG" Then
                    Select Case inputConfig.method.ToUpper
                        Case "HTTP_HEADER"
                            IGWebClient.Headers(inputConfig.name) = inputConfig.value
                        Case "GET"
                            tUri = runFunc_add_get_post(tUri, inputConfig.process.ToUpper, inputConfig.name, inputConfig.value)
                        Case "POST"
                            postData = runFunc_add_get_post(postData, inputConfig.process.ToUpper, inputConfig.name, inputConfig.value)
                    End Select
                ElseIf Left(inputConfig.type, 5).ToUpper = "INPUT" Then
                    ' "INPUT3" maps to caller index 2. A missing or empty caller value falls back
                    ' to the configured value as a default.
                    inputIndex = Convert.ToInt16(Mid(inputConfig.type, 6)) - 1
                    If inputs.Length > inputIndex AndAlso Not inputs(inputIndex) = "" Then
                        inputValue = inputs(inputIndex)
                    Else
                        inputValue = inputConfig.value
                    End If
                    ' Methods other than these three are ignored.
                    Select Case inputConfig.method.ToUpper
                        Case "HTTP_HEADER"
                            IGWebClient.Headers(inputConfig.name) = inputValue
                        Case "GET"
                            tUri = runFunc_add_get_post(tUri, inputConfig.process.ToUpper, inputConfig.name, inputValue)
                        Case "POST"
                            postData = runFunc_add_get_post(postData, inputConfig.process.ToUpper, inputConfig.name, inputValue)
                    End Select
                End If
            Next
            ' UTF-8 is used both to encode the post body and to decode the reply.
            IGWebClient.Encoding = Encoding.UTF8
            '************************ XML *************************
            If myIgniteFunc.format.ToUpper = "XML" Then
                Try
                    Dim doc As New XmlDocument
                    ' With no resolver, loading the reply does not fetch external DTDs or entities
                    ' it references.
                    doc.XmlResolver = Nothing
                    Dim retString As String = ""
                    ' Any method other than GET sends postData with UploadString, which defaults
                    ' to POST.
                    If myIgniteFunc.method.ToUpper = "GET" Then
                        retString = IGWebClient.DownloadString(tUri)
                    Else
                        retString = IGWebClient.UploadString(tUri, postData)
                    End If
                    doc.LoadXml(retString)
                    Return retrieveDataFromXML(doc, OK_path, ERROR_path, path)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If
            '************************* JSON from XML WHERE the JSON has a root in order to convert to XML *************************
            If myIgniteFunc.format.ToUpper = "JSON" And Not myIgniteFunc.jsonRootForXML.Trim = "" Then
                Try
                    Dim res2 As String = ""
                    If myIgniteFunc.method.ToUpper = "GET" Then
                        res2 = IGWebClient.DownloadString(tUri)
                    Else
                        res2 = IGWebClient.UploadString(tUri, postData)
                    End If
                    Dim doc As XmlDocument
                    ' The JSON is converted to XML under the configured root element, so XPath
                    ' output and status paths apply. The root name gives the XML its single
                    ' document element.
                    doc = JsonConvert.DeserializeXmlNode(res2, myIgniteFunc.jsonRootForXML.Trim)
                    Return retrieveDataFromXML(doc, OK_path, ERROR_path, path)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If
            '************************* JSON STRING *************************
            If myIgniteFunc.format.ToUpper = "JSON" And myIgniteFunc.jsonRootForXML.Trim = "" Then
                Try
                    Dim res2 As String = ""
                    If myIgniteFunc.method.ToUpper = "GET" Then
                        res2 = IGWebClient.DownloadString(tUri)
                    Else
                        res2 = IGWebClient.UploadString(tUri, postData)
                    End If
                    Return retrieveDataFromJSONString(res2, path)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            '************************* JSON ARRAY  STRING *************************
            If myIgniteFunc.format.ToUpper = "JSON_ARRAY" And myIgniteFunc.jsonRootForXML.Trim = "" Then
                Try
                    Dim res2 As String = ""
                    If myIgniteFunc.method.ToUpper = "GET" Then
                        res2 = IGWebClient.DownloadString(tUri)
                    Else
                        res2 = IGWebClient.UploadString(tUri, postData)
                    End If
                    Return retrieveDataFromJSONArray(res2, path, arrayIndex)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            '************************* TXT *************************
            If myIgniteFunc.format.ToUpper = "TXT" Then
                Try
                    Dim res2 As String = ""
                    If myIgniteFunc.method.ToUpper = "GET" Then
                        res2 = IGWebClient.DownloadString(tUri)
                    Else
                        res2 = IGWebClient.UploadString(tUri, postData)
                    End If
                    ' Field and value delimiters come from the function definition.
                    Return retrieveDataFromTXTString(res2, path, myIgniteFunc.fieldDelimiter, myIgniteFunc.valueDelimiter)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            ' Reached for a JSON_ARRAY definition that sets jsonRootForXML, since no branch above
            ' handles that pairing.
            Return "Invalid function format configuration"
        Catch ex As Exception
            Return "Configuration file Exception: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Linear scan for an exact match; an empty array gives False.
    ''' </summary>
    Function InArray(ByVal item As String, ByVal A() As String) As Boolean
        Dim s As String
        For Each s In A
            If s = item Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Shifts the elements after index left by one and shrinks the array. {"2","x","y"} at 0
    ''' becomes {"x","y","y"}, then {"x","y"}. The array must be non-empty with index inside it.
    ''' </summary>
    Sub RemoveAt(Of T)(ByRef a() As T, ByVal index As Integer)
        Array.Copy(a, index + 1, a, index, UBound(a) - index)
        ReDim Preserve a(UBound(a) - 1)
    End Sub


    ''' <summary>
    ''' Sets path for the named output and returns whether the name is known. "ALL" always resolves.
    ''' A configured output with the same name overrides it, and a later match overrides an earlier
    ''' one.
    ''' </summary>
    Function parseOutput(ByRef myIgniteFunc As igniteFunc, ByVal output As String, ByRef path As String) As Boolean
        parseOutput = False
        ' "ALL" gives an empty path for plain JSON and JSON_ARRAY, in any case, which returns the raw
        ' reply. Every other format gets "/", which returns the whole text or the whole XML document.
        If output = "ALL" Then
            If (myIgniteFunc.format.ToUpper = "JSON" Or myIgniteFunc.format.ToUpper = "JSON_ARRAY") And myIgniteFunc.jsonRootForXML.Trim = "" Then
                path = ""
            Else
                path = "/"
            End If
            parseOutput = True
        End If
        ' A function without an outputs element has only "ALL".
        If myIgniteFunc.outputs Is Nothing Then Return parseOutput
        For Each myIgniteFuncOutput In myIgniteFunc.outputs
            If myIgniteFuncOutput.name = output Then
                ' A matching output with an empty path leaves path as it was: the ALL default or
                ' the caller's initial value.
                If myIgniteFuncOutput.path.Length > 0 Then path = myIgniteFuncOutput.path
                parseOutput = True
            End If
        Next
    End Function

End Module

''' <summary>
''' Root of a source file as deserialized by loadSource. Each func element sits directly under the
''' root and fills the func array in document order; version and source are attributes.
''' </summary>
<Serializable, _
DesignerCategory("code"), _
XmlType(AnonymousType:=True), _
System.Diagnostics.DebuggerStepThroughAttribute(), _
System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929"), _
XmlRoot(Namespace:="", IsNullable:=False)> _
Public Class ignite
    Private funcField() As igniteFunc

    ''' <summary>
    ''' version is parsed as Decimal, so a non-numeric attribute fails deserialization, and
    ''' loadSource reports it as a source file exception.
    ''' </summary>
    Private versionField As Decimal

    Private sourceField As String

    '''<remarks/>
    <XmlElement("func")> _
    Public Property func() As igniteFunc()
        Get
            Return Me.funcField
        End Get
        Set(value As igniteFunc())
            Me.funcField = value
        End Set
    End Property

    '''<remarks/>
    <XmlAttribute()> _
    Public Property version() As Decimal
        Get
            Return Me.versionField
        End Get
        Set(value As Decimal)
            Me.versionField = value
        End Set
    End Property

    '''<remarks/>
    <XmlAttribute()> _
    Public Property source() As String
        Get
            Return Me.sourceField
        End Get
        Set(value As String)
            Me.sourceField = value
        End Set
    End Property
End Class
