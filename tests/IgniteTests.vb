Imports System.IO
Imports Xunit

''' <summary>The add-in's functions on a plain web API, through the host as Excel calls them.</summary>
Public Class IgniteTests

    ''' <summary>
    ''' WebApi logs each request as its raw URL and body on listener threads, so the lock guards the
    ''' read; a mark found anywhere in them counts.
    ''' </summary>
    Private Shared Function Requested(ByVal mark As String) As Boolean
        SyncLock WebApi.Requests
            Return WebApi.Requests.Any(Function(r) r.Contains(mark))
        End SyncLock
    End Function

    <Fact>
    Public Sub HostListsTheCategoryAndItsFiveFunctions()
        ' With no arguments the host lists instead of evaluating: the category name first, then
        ' each function indented two spaces with its parameter names.
        Dim listing As String = Cell()
        Assert.StartsWith("Excel Ignite", listing)
        Assert.Contains("  Ignite(Source, Function_Name, Output, Input1, Input2, Input3, Input4, Input5): The main function", listing)
        Assert.Contains("  Ignite_Help(source): ", listing)
        Assert.Contains("  Ignite_About(): ", listing)
        Assert.Contains("  Ignite_Browse(source): ", listing)
        Assert.Contains("  Ignite_Update(src): ", listing)
    End Sub

    <Fact>
    Public Sub UnregisteredTheHostListsNoCategoryAndFindsNoFunction()
        ' The listing first: were the add-in still registered, Ignite_About would wait for a click.
        Assert.DoesNotContain("Excel Ignite", Cell("--unregister"))
        ' Unregistered, no module is created, so Evaluate finds no function by this name and
        ' answers #NAME?.
        Assert.Equal("#NAME?", Cell("--unregister", "Ignite_About"))
    End Sub

    <Fact>
    Public Sub JsonGetAppendsInputsAndSendsConfigHeader()
        ' The echo's query shows the input escaped, with the space as %20; with no input, as on
        ' the next line, the city is Rome.
        Assert.Equal("v=1&city=New%20York", Cell("Ignite", "web", "Json", "query", "New York"))
        Assert.Equal("v=1&city=Rome", Cell("Ignite", "web", "Json", "query"))
        ' The key output is the X-Key header that the config sends.
        Assert.Equal("secret", Cell("Ignite", "web", "Json", "key", "x"))
        Assert.StartsWith("{""method"":""GET"",""query"":""v=1&city=x""", Cell("Ignite", "web", "Json", "ALL", "x"))
    End Sub

    <Fact>
    Public Sub JsonWithRootIsReadAsXml()
        Assert.Equal("GET", Cell("Ignite", "web", "Rooted", "method", "x"))
    End Sub

    <Fact>
    Public Sub JsonArrayTakesTheElementIndexFromTheFirstInput()
        ' The first input picks an element of the echoed two-element array: 1 reaches the second
        ' object, and 2 falls past its end.
        Assert.Equal("v=1&a=x", Cell("Ignite", "web", "Array", "query", "0", "x"))
        Assert.Equal("second", Cell("Ignite", "web", "Array", "query", "1", "x"))
        Assert.Equal("ERROR - Server returns 2 data point", Cell("Ignite", "web", "Array", "query", "2", "x"))
        Assert.StartsWith("[{""method"":""GET"",""query"":""v=1&a=x""", Cell("Ignite", "web", "Array", "ALL", "0", "x"))
    End Sub

    <Fact>
    Public Sub XmlChecksTheStatusPaths()
        ' The echo escapes the query into XML, so the ampersand comes back as &amp;.
        Assert.Equal("v=1&amp;q=abc", Cell("Ignite", "web", "Xml", "query", "abc"))
        ' A query holding fail makes the echo answer with an error element, which the cell shows
        ' after API ERROR.
        Assert.Equal("API ERROR -refused", Cell("Ignite", "web", "Xml", "query", "fail"))
    End Sub

    <Fact>
    Public Sub TxtPostSplitsTheReplyOnItsDelimiters()
        Assert.Equal("Paris", Cell("Ignite", "web", "Txt", "city", "Paris"))
        Assert.Equal("unit=C&city=Paris", Cell("Ignite", "web", "Txt", "ALL", "Paris"))
    End Sub

    <Fact>
    Public Sub PostReplacesThePlaceholderAndSendsHeaderAndBody()
        Assert.Equal("text=hello%20you", Cell("Ignite", "web", "Post", "body", "json", "k1", "hello you"))
        Assert.Equal("k1", Cell("Ignite", "web", "Post", "key", "json", "k1", "hello you"))
    End Sub

    <Fact>
    Public Sub HelpReturnsTheDescriptionWithoutARequest()
        ' HeLp in mixed case still returns the config's description, and no request carrying
        ' helpmark reaches the echo.
        Assert.Equal("Echoes the request as JSON", Cell("Ignite", "web", "Json", "HeLp", "helpmark"))
        Assert.False(Requested("helpmark"))
    End Sub

    <Fact>
    Public Sub InTheFunctionWizardNothingIsRequested()
        ' With the wizard flag set, the cell is empty and the echo logs no request.
        Assert.Equal("", Cell("--wizard", "Ignite", "web", "Json", "query", "wizardmark"))
        Assert.False(Requested("wizardmark"))
    End Sub

    <Fact>
    Public Sub ErrorsThatTheCodeChecksForBecomeTheCellValue()
        Assert.Equal("Invalid source: ../web", Cell("Ignite", "../web", "Json", "query"))
        Assert.StartsWith("No matching function found for Nope in ", Cell("Ignite", "web", "Nope", "query"))
        Assert.Equal("Invalid function format type. Only JSON, XML and TXT are accepted", Cell("Ignite", "web", "Csv", "x"))
        Assert.Equal("Invalid function method. Only GET or POST is supported", Cell("Ignite", "web", "Put", "x"))
        Assert.Equal("Configuration error, path not found for the output -nothing", Cell("Ignite", "web", "Json", "nothing"))
        Assert.Equal("Wrong inputs or output specified", Cell("Ignite", "web", "Json", " "))
    End Sub

    <Fact>
    Public Sub BrowseOpensTheConfigsFolderOrOneConfig()
        Assert.Contains("web.xml", Cell("Ignite_Browse"))
        Assert.Contains("<ignite source=""web""", Cell("Ignite_Browse", "web"))
    End Sub
End Class
