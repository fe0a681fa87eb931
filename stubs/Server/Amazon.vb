' Stand-in for Amazon's Product Advertising API (version 2009-03-31), which is retired: GET /onca/xml,
' reached through http_proxy on any of its hosts. It checks the request's signature as the API
' does, against the secrets in keys.txt, and its timestamp, then runs ItemSearch or ItemLookup
' over catalogue.xml.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

Public Module Amazon
    Private ReadOnly ns As XNamespace = "http://webservices.amazon.com/AWSECommerceService/2009-03-31"

    Public Function Answer(ByVal request As Request) As Reply
        Dim query As Dictionary(Of String, String) = Request.Fields(request.Url.Query)
        Dim operation As String = Field(query, "Operation")
        Dim keys As Dictionary(Of String, String) = File.ReadAllLines(Server.DataFile("keys.txt")).Where(Function(l) Not l.StartsWith("#")).Select(Function(l) l.Split(" "c)).ToDictionary(Function(k) k(0), Function(k) k(1))
        Dim secret As String = Nothing
        If Not keys.TryGetValue(Field(query, "AWSAccessKeyId"), secret) Then
            Return Fault(operation, "InvalidClientTokenId", "The AWS Access Key Id you provided does not exist in our records.")
        End If
        ' Signed: method, host, path and the query without its signature, sorted by name and escaped.
        Dim canonical As String = String.Join("&", query.Where(Function(f) f.Key <> "Signature").OrderBy(Function(f) f.Key, StringComparer.Ordinal).Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
        Dim signed As String = "GET" & vbLf & request.Url.Host & vbLf & request.Url.AbsolutePath & vbLf & canonical
        Dim signature As String = Convert.ToBase64String(New HMACSHA256(Encoding.UTF8.GetBytes(secret)).ComputeHash(Encoding.UTF8.GetBytes(signed)))
        If signature <> Field(query, "Signature") Then
            Return Fault(operation, "SignatureDoesNotMatch", "The request signature we calculated does not match the signature you provided. Check your AWS Secret Access Key and signing method.")
        End If
        ' The timestamp must be an ISO 8601 time in UTC, within 15 minutes of the server's clock.
        Dim stamp As Date
        If Not Date.TryParseExact(Field(query, "Timestamp"), "yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, stamp) OrElse Math.Abs((Date.UtcNow - stamp).TotalMinutes) > 15 Then
            Return Fault(operation, "RequestExpired", "The request's Timestamp " & Field(query, "Timestamp") & " is not a UTC time within 15 minutes of now.")
        End If

        Dim catalogue As IEnumerable(Of XElement) = XElement.Load(Server.DataFile("catalogue.xml")).Elements(ns + "Item")
        Dim index As String = Field(query, "SearchIndex")
        Dim found As IEnumerable(Of XElement)
        Select Case operation
            Case "ItemSearch"
                Dim words As String() = Field(query, "Keywords").ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                found = catalogue.Where(Function(i) (index = "All" OrElse i.@SearchIndex = index) AndAlso words.All(Function(w) String.Join(" ", i.Descendants().Select(Function(e) e.Value)).ToLower().Contains(w)))
                If query.ContainsKey("Sort") Then found = found.OrderBy(Function(i) CInt(i.@SalesRank))
            Case "ItemLookup"
                Dim idType As String = If(Field(query, "IdType") = "", "ASIN", Field(query, "IdType"))
                found = catalogue.Where(Function(i) i.Descendants(ns + idType).Any(Function(e) e.Value = Field(query, "ItemId")))
            Case Else
                Return Fault(operation, "InvalidParameterValue", "The value you specified for Operation is invalid.")
        End Select
        ' Items go out as they stand in the catalogue, without its attributes, ten a page.
        Dim reply As New XElement(ns + (operation & "Response"),
            New XElement(ns + "Items",
                New XElement(ns + "Request", New XElement(ns + "IsValid", "True")),
                New XElement(ns + "TotalResults", found.Count()),
                New XElement(ns + "TotalPages", (found.Count() + 9) \ 10),
                found.Take(10).Select(Function(i) New XElement(i.Name, i.Elements()))))
        Return New Reply("200 OK", "text/xml", reply.ToString())
    End Function

    ''' <summary>
    ''' The API's error reply, sent with 200 so that the add-in reads it.
    ''' </summary>
    Private Function Fault(ByVal operation As String, ByVal code As String, ByVal message As String) As Reply
        Dim reply As New XElement(ns + (operation & "ErrorResponse"),
            New XElement(ns + "Error", New XElement(ns + "Code", code), New XElement(ns + "Message", message)),
            New XElement(ns + "RequestId", Guid.NewGuid()))
        Return New Reply("200 OK", "text/xml", reply.ToString())
    End Function

    Private Function Field(ByVal fields As Dictionary(Of String, String), ByVal name As String) As String
        Dim value As String = ""
        fields.TryGetValue(name, value)
        Return If(value, "")
    End Function
End Module
