Imports StatusCode = MyriadNewsPostGardaLin.GardaLinNewsEndpoint.StatusCode

''' <summary>
''' ReadNewsStory against the SQL Server stand-in's seeded News catalog.
''' </summary>
Public Class ReadNewsStoryTests

    <Fact>
    Public Sub StoryReadsOkWithItsFieldsAndTheAttachmentOfLowestPosition()
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        Assert.Equal(StatusCode.Ok, endpoint.ReadNewsStory(42))
        Assert.Equal("Storm & floods close <Main Street>", StoryField(endpoint, "Title"))
        Assert.Equal("Heavy rain closed the town centre overnight.", StoryField(endpoint, "Abstract"))
        Assert.Equal("Council crews worked through the night as the river rose ""above its banks"".", StoryField(endpoint, "Body"))
        Assert.Equal("6f1c2b7e-3d4a-4e0b-9a51-2c8d7e6f5a40", StoryField(endpoint, "StoryGUID"))
        ' The local path joins DataLocation, the StoryFiles folder and the attachment's file name
        ' with backslashes.
        Assert.Equal(DataLocation() & "StoryFiles\42-photo.png", StoryField(endpoint, "ImageLocalPath"))
    End Sub

    <Fact>
    Public Sub MissingStoryIsNoStory()
        ' ID 999 has no row in the seeded catalog.
        Assert.Equal(StatusCode.NoStory, NewEndpoint().ReadNewsStory(999))
    End Sub

    <Fact>
    Public Sub EmptyMappedFieldIsNoStoryAndNamed()
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        Dim messages As New List(Of String)
        AddHandler endpoint.UIMessage, Sub(sender, e) messages.Add(CType(e, GardaLinNewsEndpoint.MessageEventArgs)._Message)
        Assert.Equal(StatusCode.NoStory, endpoint.ReadNewsStory(43))
        Assert.Contains("Body field (Body) is empty.", messages)
    End Sub

    <Fact>
    Public Sub MissingCatalogOrServerIsDatabaseConnectionError()
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        ' Changing the catalog on a working server fails in the same way as having no server at
        ' all.
        endpoint.Database = "Archive"
        Assert.Equal(StatusCode.DatabaseConnectionError, endpoint.ReadNewsStory(42))

        Dim noServer As New GardaLinNewsEndpoint
        ' Nothing listens on port 1, and the three-second timeout keeps this failure quick.
        noServer.ConnectionString = "Provider=SQLOLEDB;Data Source=127.0.0.1,1;User ID=news;Password=news;Connect Timeout=3"
        noServer.Database = "News"
        Assert.Equal(StatusCode.DatabaseConnectionError, noServer.ReadNewsStory(42))
    End Sub

End Class
