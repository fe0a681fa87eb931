Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports System
Imports System.Security.Cryptography
Imports System.Net
Namespace AmazonProductAdvtApi
''' <summary>
'''   This class deals with Amazon's format for Signing their requests to the AWS servers.
''' </summary>
Friend Class SignedRequestHelper
    ''' <summary>
    ''' The host is stored lowercased and used as-is in both the signed string and the URL, so the
    ''' two always agree.
    ''' </summary>
    Private endPoint As String
    Private akid As String
    Private secret As Byte()
    Private signer As HMAC
    Private Const REQUEST_URI As String = "/onca/xml"
    Private Const REQUEST_METHOD As String = "GET"

    ''' <summary>
    '''   Constructor
    ''' </summary>
    Public Sub New(awsAccessKeyId As String, awsSecretKey As String, destination As String)
        Me.endPoint = destination.ToLower()
        Me.akid = awsAccessKeyId
        Me.secret = Encoding.UTF8.GetBytes(awsSecretKey)
        ' One HMAC-SHA256 instance, keyed with the UTF-8 bytes of the secret, is reused for every
        ' Sign call on this helper.
        Me.signer = New HMACSHA256(Me.secret)
    End Sub

    ''' <summary>
    '''   Sign a request in the form of a Dictionary of name-value pairs.
    ''' </summary>
    Public Function Sign(request As IDictionary(Of String, String)) As String
        ' Use a SortedDictionary to get the parameters into naturized order.
        ' This also has the added benefit of getting them into sorted-by-key order, 
        ' which is a requirement for the signing step.
        Dim comp As New ParamComparer()
        ' Keys are ordered by ordinal value, so uppercase sorts before lowercase, e.g. "Version"
        ' comes before "a".
        Dim sortedMap = New SortedDictionary(Of String, String)(request, comp)
        ' Add the AWSAccessKeyId and Timestamp to the requests.
        sortedMap("AWSAccessKeyId") = Me.akid
        ' Set after copying, so these replace any same-named keys from the caller; the timestamp
        ' is taken per call, so signing one request twice gives different URLs.
        sortedMap("Timestamp") = Me.GetTimestamp()
        ' Get the canonical query string
        Dim canonicalQS = Me.ConstructCanonicalQueryString(sortedMap)
        ' Derive the bytes needs to be signed.
        Dim builder = New StringBuilder()
        ' The signed text is four LF-separated lines: method, host, path, canonical query. Each
        ' must match the URL built below or the signature won't verify.
        builder.Append(REQUEST_METHOD).Append(vbLf).Append(Me.endPoint).Append(vbLf).Append(REQUEST_URI).Append(vbLf).Append(canonicalQS)

        Dim stringToSign = builder.ToString()

        Dim toSign = Encoding.UTF8.GetBytes(stringToSign)
        ' Compute the signature and convert to Base64.
        Dim sigBytes = Me.signer.ComputeHash(toSign)

        Dim signature = Convert.ToBase64String(sigBytes)
        ' construct the URL.
        Dim url = New StringBuilder()
        ' The query here is the exact canonical string that was signed. The Base64 signature is
        ' percent-encoded because it can hold '+', '/' and '='.
        url.Append("http://").Append(Me.endPoint).Append(REQUEST_URI).Append("?").Append(canonicalQS).Append("&Signature=").Append(Me.PercentEncodeRfc3986(signature))

        Return url.ToString()
    End Function

    ''' <summary>
    '''   Sign a request given it's string in the form of a String.
    ''' </summary>
    Public Function Sign(queryString As String) As String
        ' Create the Dictionary from the request.
        Dim request As IDictionary(Of String, String) = Me.CreateDictionary(queryString)
        Return Me.Sign(request)
    End Function

    ''' <summary>
    '''   Returns the current time in the desired format used in the signature.
    ''' </summary>
    Private Function GetTimestamp() As String
        Dim now = DateTime.UtcNow
        ' UTC to whole seconds; 'T' and 'Z' are copied literally by the format pattern. The invariant
        ' culture keeps the Gregorian year and ':' whatever the user's culture.
        Return now.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    '''   Percent-encode a string as per RFC 3986.
    ''' </summary>
    Private Function PercentEncodeRfc3986(str As String) As String
        str = Uri.EscapeDataString(str)
        str = str.Replace("'", "%27").Replace("(", "%28").Replace(")", "%29").Replace("*", "%2A").Replace("!", "%21").Replace("%7e", "~")

        ' Hex letters in escapes are uppercased, e.g. %2f becomes %2F. Only escapes whose first
        ' hex digit is a digit and second a letter are changed.
        Dim sbuilder As New StringBuilder(str)
        For i As Integer = 0 To sbuilder.Length - 1
            If sbuilder(i) = "%"c Then
                If Char.IsDigit(sbuilder(i + 1)) AndAlso Char.IsLetter(sbuilder(i + 2)) Then
                    sbuilder(i + 2) = Char.ToUpper(sbuilder(i + 2))
                End If
            End If
        Next
        Return sbuilder.ToString()
    End Function

    ''' <summary>
    '''   Creates a Dictionary from a query string.
    ''' </summary>
    Private Function CreateDictionary(queryString As String) As IDictionary(Of String, String)
        Dim map As New Dictionary(Of String, String)()
        ' Empty segments, as in "a=1&&b=2", are skipped below.
        Dim responses As String() = queryString.Split(New [Char]() {"&"c})

        '  Loop through the responses and split them by "=" 
        For Each response As String In responses
            'Ignore invalid response.
            If response.Length < 1 Then
                Continue For
            End If
            ' Split at the first '=' only, so "k=a=b" gives key "k" and value "a=b"; both parts
            ' are then URL-decoded.
            Dim parts As String() = response.Split(New [Char]() {"="c}, 2)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = WebUtility.UrlDecode(parts(i))
            Next

            ' Decide the proper action based on the number of parts.
            Select Case parts.Length - 1
                ' No '=' in the segment: it becomes a key with an empty value.
                Case 0
                    If response.Length >= 1 Then
                        Dim firstChar As Char = response.ToCharArray()(0)
                        If firstChar = "="c Then
                            map(String.Empty) = parts(0)
                        Else
                            map(parts(0)) = ""
                        End If
                    End If
                Case 1
                    ' Pairs with an empty key such as "=x" are dropped; a repeated key keeps its
                    ' last value.
                    If Not String.IsNullOrEmpty(parts(0)) Then
                        map(parts(0)) = parts(1)
                    End If
                    Exit Select
            End Select
        Next
        Return map
    End Function

    ''' <summary>
    '''   Construct the canonical query string by sorting the parameters and encoding them.
    ''' </summary>
    ''' <param name = "sortedParamMap">Parameters to be placed in the query string.</param>
    ''' <returns>Canonical Query String</returns>
    Private Function ConstructCanonicalQueryString(sortedParamMap As SortedDictionary(Of String, String)) As String
        Dim canonicalQS = ""

        ' Get a StringBuilder instance.
        Dim builder = New StringBuilder()

        ' Special case to handle when there are no parameters.
        If sortedParamMap.Count = 0 Then
            builder.Append("")
            Return builder.ToString()
        End If

        ' Loop through sorted dictionary and create the CQS.
        For Each kvp As KeyValuePair(Of String, String) In sortedParamMap
            ' Order follows the raw keys, while the text holds keys and values encoded the same
            ' way as the signature.
            builder.Append(Me.PercentEncodeRfc3986(kvp.Key))
            builder.Append("=")
            builder.Append(Me.PercentEncodeRfc3986(kvp.Value))
            builder.Append("&")
        Next
        canonicalQS = builder.ToString()

        ' Remove the trailing ampersand.
        canonicalQS = canonicalQS.Substring(0, canonicalQS.Length - 1)

        Return canonicalQS
    End Function
End Class
End Namespace
