Imports Xunit

''' <summary>The Bing translator and its token service, on the stand-in server.</summary>
Public Class BingTests

    <Fact>
    Public Sub TranslateSendsTheTextInTheQuery()
        Assert.Equal("bonjour monde", Cell("Ignite", "bing", "Translate", "Text", "hello world", "en", "fr"))
    End Sub

    <Fact>
    Public Sub TranslateArraySendsTheTextInTheBody()
        ' Here the text goes in the Texts element of an XML body instead of in the query.
        Assert.Equal("hallo welt", Cell("Ignite", "bing", "TranslateArray", "Text", "hello world", "en", "de"))
    End Sub

    <Fact>
    Public Sub DetectNamesTheLanguage()
        ' Detect picks the language that has the most of these words in its word list.
        Assert.Equal("fr", Cell("Ignite", "bing", "Detect", "Language", "le chat est petit"))
    End Sub

    <Fact>
    Public Sub OtherFunctionsAreNotRun()
        Assert.Equal("Only Translate method is supported for Microsoft Bing", Cell("Ignite", "voice", "Speak", "Sound", "hello"))
    End Sub
End Class
