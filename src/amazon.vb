' Answers Amazon Product Advertising requests for a configured function. runManagedAmazon resolves
' the output path, takes credentials and query values from the function's inputs, and then calls
' itemSearch or itemLookup according to the function's name. Each of those builds a parameter
' dictionary, gets a signed URL for the country's endpoint from SignedRequestHelper, and loads the
' XML response from that URL. It then removes namespace declarations and passes the document and
' output path to retrieveDataFromXML. Failures come back as returned strings rather than thrown
' exceptions.
Imports System.Collections.Generic



Imports System.Text.RegularExpressions

Imports System.Xml

Imports System





Module amazon

    ''' <summary>
    ''' These are the signing defaults, used unless the function's CONFIG inputs supply non-blank
    ''' replacements.
    ''' </summary>
    Private Const AWSAccessKey As String = "YOUR_AWS_ACCESS_KEY_ID"
    Private Const AWSSecret As String = "YOUR_AWS_SECRET_KEY"
    Private Const AWSAssociateTag = "YOUR_ASSOCIATE_TAG"

    Public Function runManagedAmazon(ByRef myIgniteFunc As igniteFunc, output As String, inputs As String()) As String
        Try

            Dim outAddress As String = ""
            Dim amzKey As String = AWSAccessKey
            Dim amzSecret As String = AWSSecret
            Dim amzAssoTag As String = AWSAssociateTag

            Try
                ' If parseOutput returns False or throws, the call ends with a configuration
                ' message; otherwise outAddress holds the path later passed to
                ' retrieveDataFromXML.
                If parseOutput(myIgniteFunc, output, outAddress) = False Then
                    Return "Configuration error, path not found for the output -" + output
                End If
            Catch ex As Exception
                Return "Configuration error, path not found for the output"
            End Try

            'dummy initialization
            Dim keyword As String = ""
            ' These values stand when no matching input is configured. "All" also keeps Sort out
            ' of the request, and "US" falls to the default endpoint case.
            Dim index As String = "All"
            Dim country As String = "US"
            Dim itemid As String = ""
            Dim idtype As String = ""

            For Each functionInput As igniteFuncInput In myIgniteFunc.inputs

                ' Type and name match case-insensitively, and a CONFIG value replaces a credential
                ' only when it is not blank.
                If functionInput.type.ToUpper = "CONFIG" Then
                    If functionInput.name.ToUpper = "AWSACCESSKEY" And Not (functionInput.value.Trim = "") Then
                        amzKey = functionInput.value
                    ElseIf functionInput.name.ToUpper = "AWSSECRET" And Not (functionInput.value.Trim = "") Then
                        amzSecret = functionInput.value
                    ElseIf functionInput.name.ToUpper = "AWSASSOCIATETAG" And Not (functionInput.value.Trim = "") Then
                        amzAssoTag = functionInput.value
                    End If
                ElseIf Left(functionInput.type, 5).ToUpper = "INPUT" Then
                    If functionInput.name.ToUpper = "KEYWORD" Then
                        Dim inputPosition As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        ' A non-empty runtime argument at that slot takes priority, and the
                        ' configured value is the fallback. AndAlso skips the array read when
                        ' inputs is too short.
                        If inputs.Length > inputPosition AndAlso Not inputs(inputPosition) = "" Then
                            keyword = inputs(inputPosition)
                        Else
                            keyword = functionInput.value
                        End If
                    ElseIf functionInput.name.ToUpper = "INDEX" Then
                        Dim inputPosition As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > inputPosition AndAlso Not inputs(inputPosition) = "" Then
                            index = inputs(inputPosition)
                        Else
                            index = functionInput.value
                        End If
                    ElseIf functionInput.name.ToUpper = "COUNTRY" Then
                        Dim inputPosition As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > inputPosition AndAlso Not inputs(inputPosition) = "" Then
                            country = inputs(inputPosition)
                        Else
                            country = functionInput.value
                        End If
                    ElseIf functionInput.name.ToUpper = "ITEMID" Then
                        Dim inputPosition As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > inputPosition AndAlso Not inputs(inputPosition) = "" Then
                            itemid = inputs(inputPosition)
                        Else
                            itemid = functionInput.value
                        End If
                    ElseIf functionInput.name.ToUpper = "IDTYPE" Then
                        Dim inputPosition As Integer = Convert.ToInt16(Mid(functionInput.type, 6)) - 1
                        If inputs.Length > inputPosition AndAlso Not inputs(inputPosition) = "" Then
                            idtype = inputs(inputPosition)
                        Else
                            idtype = functionInput.value
                        End If
                    End If
                End If

            Next

            ' This name comparison is exact and case-sensitive, unlike the input matching above;
            ' any other name gets the message below.
            If myIgniteFunc.name = "ItemSearch" Then
                Return itemSearch(keyword, index, outAddress, country, amzKey, amzSecret, amzAssoTag)
            ElseIf myIgniteFunc.name = "ItemLookup" Then
                Return itemLookup(itemid, idtype, index, outAddress, country, amzKey, amzSecret, amzAssoTag)
            End If

            Return "Only ItemSearch and ItemLookup are supported for amazon"

        Catch ex As Exception
            ' Any failure outside the output check returns only the exception's message.
            Return ex.Message
        End Try
    End Function


    Private Function stripDocumentNamespace(ByVal oldDom As XmlDocument) As XmlDocument
        Dim newDom As New XmlDocument

        ' The pattern removes every attribute starting with xmlns, both default and prefixed, for
        ' example xmlns="..." and xmlns:a="...". The text is then reparsed into a fresh document
        ' without those declarations.
        newDom.LoadXml(Regex.Replace(oldDom.OuterXml, "(xmlns:?[^=]*=[""][^""]*[""])", "", RegexOptions.IgnoreCase Or RegexOptions.Multiline))

        Return newDom
    End Function

    ''' <summary>
    ''' Maps a country code, case-insensitively, to the host used both in the string to sign and in
    ''' the request URL. Unknown codes, including "US", get the .com host.
    ''' </summary>
    Private Function getAWSEndPoint(country As String)

        Select Case country.ToUpper
            Case "CA"
                Return "ecs.amazonaws.ca"
            Case "JP"
                Return "ecs.amazonaws.jp"
            Case "FR"
                Return "ecs.amazonaws.fr"
            Case "UK"
                Return "ecs.amazonaws.co.uk"
            Case "IT"
                Return "webservices.amazon.it"
            Case "CN"
                Return "webservices.amazon.cn"
            Case "DE"
                Return "ecs.amazonaws.de"
            Case Else
                Return "ecs.amazonaws.com"
        End Select

    End Function

    Public Function itemSearch(keyword As String, index As String, path As String, country As String, amzkey As String, amzsecret As String, amzassotag As String) As String
        Try
            Dim XmlDoc As XmlDocument
            ' The helper lowercases this host, adds AWSAccessKeyId and Timestamp, and sorts the
            ' parameters ordinally before signing.
            Dim helper As AmazonProductAdvtApi.SignedRequestHelper = New AmazonProductAdvtApi.SignedRequestHelper(amzkey, amzsecret, getAWSEndPoint(country))
            Dim request As IDictionary(Of String, String) = New Dictionary(Of String, String)()
            request("Service") = "AWSECommerceService"
            request("Version") = "2009-03-31"
            request("Operation") = "ItemSearch"
            request("Keywords") = keyword
            request("SearchIndex") = index
            request("ResponseGroup") = "ItemAttributes"
            request("AssociateTag") = amzassotag
            ' Assigning the integer 1 stores the string "1" through VB's implicit conversion.
            request("ItemPage") = 1
            ' Sorting by salesrank is requested only when a specific index is named; "all" in any
            ' letter case leaves Sort out.
            If Not index.ToUpper = "ALL" Then request("Sort") = "salesrank"
            Dim signedUrl As String = helper.Sign(request)
            XmlDoc = New XmlDocument()
            ' Given a URL, XmlTextReader fetches the response over HTTP. Because DTD processing is
            ' prohibited, a response containing a DTD fails to load and ends in the catch below.
            Using reader As XmlTextReader = New XmlTextReader(signedUrl)
                reader.WhitespaceHandling = WhitespaceHandling.None
                reader.DtdProcessing = DtdProcessing.Prohibit
                XmlDoc.Load(reader)
            End Using
            ' The document passed on has no namespace declarations.
            XmlDoc = stripDocumentNamespace(XmlDoc)

            Return retrieveDataFromXML(XmlDoc, "", "", path)

        Catch ex As Exception
            ' Failures return "Error: " followed by the full exception text, including the stack
            ' trace, instead of throwing.
            Return "Error: " & ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as itemSearch but identifies items by ItemId and IdType instead of
    ''' Keywords, while still sending SearchIndex and the conditional Sort.
    ''' </summary>
    Public Function itemLookup(ItemId As String, IdType As String, index As String, path As String, country As String, amzkey As String, amzsecret As String, amzassotag As String) As String

        Try
            Dim helper As AmazonProductAdvtApi.SignedRequestHelper = New AmazonProductAdvtApi.SignedRequestHelper(amzkey, amzsecret, getAWSEndPoint(country))
            Dim request As IDictionary(Of String, String) = New Dictionary(Of String, String)()
            request("Service") = "AWSECommerceService"
            request("Version") = "2009-03-31"
            request("Operation") = "ItemLookup"
            request("SearchIndex") = index
            request("ItemId") = ItemId
            request("IdType") = IdType
            request("ResponseGroup") = "ItemAttributes"
            request("AssociateTag") = amzassotag
            request("ItemPage") = 1
            If Not index.ToUpper = "ALL" Then request("Sort") = "salesrank"
            Dim signedUrl As String = helper.Sign(request)
            Dim XmlDoc As XmlDocument = New XmlDocument()
            Using reader As XmlTextReader = New XmlTextReader(signedUrl)
                reader.WhitespaceHandling = WhitespaceHandling.None
                reader.DtdProcessing = DtdProcessing.Prohibit
                XmlDoc.Load(reader)
            End Using
            ' Namespace declarations are removed here for the same reason as in itemSearch, so
            ' both operations hand retrieveDataFromXML documents of the same shape.
            XmlDoc = stripDocumentNamespace(XmlDoc)
            Return retrieveDataFromXML(XmlDoc, "", "", path)

        Catch ex As Exception
            Return "Error: " & ex.ToString()
        End Try
    End Function


End Module
