Imports Xunit

''' <summary>Amazon's Product Advertising API, through the stand-in server as the proxy.</summary>
Public Class AmazonTests

    <Fact>
    Public Sub ItemSearchFindsTheItemsWithAllTheKeywords()
        Assert.Equal("Harry Potter and the Sorcerer's Stone,Harry Potter and the Chamber of Secrets", Cell("Ignite", "amazon", "ItemSearch", "Title", "harry potter", "Books"))
        ' Under a culture with another calendar the request's timestamp is still Gregorian.
        Dim culture As String = Environment.GetEnvironmentVariable("LC_ALL")
        Environment.SetEnvironmentVariable("LC_ALL", "th_TH.UTF-8")
        Try
            Assert.Equal("Harry Potter and the Sorcerer's Stone,Harry Potter and the Chamber of Secrets", Cell("Ignite", "amazon", "ItemSearch", "Title", "harry potter", "Books"))
        Finally
            Environment.SetEnvironmentVariable("LC_ALL", culture)
        End Try
    End Sub

    <Fact>
    Public Sub ItemLookupFindsTheItemByItsId()
        Assert.Equal("J. K. Rowling", Cell("Ignite", "amazon", "ItemLookup", "Author", "0439064872", "ISBN"))
    End Sub

    <Fact>
    Public Sub AWrongSecretGetsTheErrorReply()
        ' The signature mismatch arrives as a 200 error reply, and its Message becomes the cell's
        ' value.
        Assert.StartsWith("The request signature we calculated does not match", Cell("Ignite", "shop", "ItemSearch", "Error", "harry"))
    End Sub

    <Fact>
    Public Sub OtherFunctionsAreNotRun()
        Assert.Equal("Only ItemSearch and ItemLookup are supported for amazon", Cell("Ignite", "shop", "CartCreate", "Title", "x"))
    End Sub
End Class
