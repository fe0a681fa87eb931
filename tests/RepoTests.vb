Imports System.IO
Imports Xunit

''' <summary>Source configs missing from configs come from the function-sources repo.</summary>
Public Class RepoTests
    ''' <summary>
    ''' The first two tests delete this file, so the call must fetch it again instead of reading a
    ''' local copy.
    ''' </summary>
    Private ReadOnly config As String = Path.Combine(Folder, "configs", "web.xml")

    <Fact>
    Public Sub IgniteDownloadsAMissingSourceAndAnswers()
        ' File.Delete raises no error if the file is already gone, so this works whatever state an
        ' earlier test left.
        File.Delete(config)
        Assert.Equal("Echoes the request as JSON", Cell("Ignite", "web", "Json", "help"))
        ' The fetched source must also be saved at the config path.
        Assert.True(File.Exists(config))
    End Sub

    <Fact>
    Public Sub UpdateFetchesASourceThatIsNotOnDisk()
        File.Delete(config)
        ' The update is expected to return an empty string and leave the file on disk.
        Assert.Equal("", Cell("Ignite_Update", "web"))
        Assert.True(File.Exists(config))
    End Sub

    <Fact>
    Public Sub ASourceTheRepoLacksCannotBeFound()
        ' Neither disk nor repo has "nowhere", so the expected result is the message text, not an
        ' exception.
        Assert.Equal("Source file for nowhere cannot be found local or online.", Cell("Ignite", "nowhere", "Any", "help"))
    End Sub
End Class
