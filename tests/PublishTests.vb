Imports Amazon.S3
Imports Amazon.S3.Model
Imports StatusCode = MyriadNewsPostGardaLin.GardaLinNewsEndpoint.StatusCode

''' <summary>
''' ReadNewsStory, AddAudio and Send to the web endpoint, FTP and S3 stand-ins, as cmdSend_Click
''' publishes story 42.
''' </summary>
Public Class PublishTests

    ' The source is kept out of the temporary folder, where the encoded copy is written under the
    ' same name; its name begins with "wav", so "/wav" in the whole path matches ".wav" too.
    Private ReadOnly _Audio As String = Path.Combine(RunFolder, "wavebulletin.wav")
    Private ReadOnly _StoriesBefore As Integer = KeptStories().Length

    Public Sub New()
        For Each f As String In Directory.GetFiles(FtpFolder, "*", SearchOption.AllDirectories)
            File.Delete(f)
        Next
        WriteTone(_Audio)
    End Sub

    ''' <summary>
    ''' Publishes in the order the endpoint needs: the story is read first, the audio is attached to
    ''' that story, and Send then returns the status that the tests check.
    ''' </summary>
    Private Async Function Publish(ByVal endpoint As GardaLinNewsEndpoint, ByVal withAudio As Boolean) As Task(Of StatusCode)
        Assert.Equal(StatusCode.Ok, endpoint.ReadNewsStory(42))
        If withAudio Then Assert.True(endpoint.AddAudio(_Audio))
        Return Await endpoint.Send()
    End Function

    <Fact>
    Public Async Function ByFtpPostsTheEncodedStoryAndUploadsTheImageAndATaggedMp3() As Task
        Assert.Equal(StatusCode.Ok, Await Publish(NewEndpoint(), True))

        Dim story As String = KeptStories().Last()
        ' Text is HTML-escaped on the way out. For example, the stored title "Storm & floods close
        ' <Main Street>" arrives with &amp;, &lt; and &gt; in it.
        Assert.Contains("""title"":""Storm &amp; floods close &lt;Main Street&gt;""", story)
        Assert.Contains("""body"":""Council crews worked through the night as the river rose &quot;above its banks&quot;.""", story)
        ' Uploads are renamed from the story ID and a sequence number. The local 42-photo.png
        ' becomes 42-1.png, and the encoded audio becomes 42-1.mp3.
        Assert.Contains("""image"":""42-1.png""", story)
        Assert.Contains("""audio"":""42-1.mp3""", story)
        Assert.Contains("""category"":12", story)

        ' DataLocation joins its parts with backslashes, so they are turned into slashes to open
        ' the source image on this host. The bytes must match, which shows the image is uploaded
        ' unchanged.
        Assert.Equal(File.ReadAllBytes(DataLocation().Replace("\", "/") & "StoryFiles/42-photo.png"), File.ReadAllBytes(Path.Combine(FtpFolder, "images", "42-1.png")))
        Dim mp3 As String = Path.Combine(FtpFolder, "audio", "42-1.mp3")
        ' The tone is 44100 samples long, and the range leaves up to 3900 samples for the padding
        ' that MP3 encoding adds.
        Assert.InRange(DecodedSamples(File.ReadAllBytes(mp3)), 44100, 48000)
        ' These tags are the [Audio] Encoder values that NewEndpoint reads from the INI file, with
        ' the author written as the first performer and the description as the comment.
        Using tagged As TagLib.File = TagLib.File.Create(mp3)
            Assert.Equal("Station News", tagged.Tag.Title)
            Assert.Equal("Newsroom", tagged.Tag.FirstPerformer)
            Assert.Equal("(c) Station", tagged.Tag.Copyright)
            Assert.Equal("News bulletin audio", tagged.Tag.Comment)
        End Using
    End Function

    <Fact>
    Public Async Function ToAwsPutsImageAndAudioInTheBucketUnderTheirNames() As Task
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        endpoint.DestinationType = GardaLinNewsEndpoint.DestinationTypeEnum.AWS
        Assert.Equal(StatusCode.Ok, Await Publish(endpoint, True))

        Using s3 As New AmazonS3Client(endpoint.AWSAccessKey, endpoint.AWSSecretKey, Amazon.RegionEndpoint.EUWest1)
            Dim listing As ListObjectsV2Response = Await s3.ListObjectsV2Async(New ListObjectsV2Request With {.BucketName = endpoint.AWSBucketName})
            ' The keys sit at the bucket's root, with the same names that the FTP upload uses.
            Dim keys As List(Of String) = listing.S3Objects.Select(Function(o) o.Key).ToList()
            Assert.Contains("42-1.png", keys)
            Assert.Contains("42-1.mp3", keys)
        End Using
        Assert.Empty(Directory.GetFiles(FtpFolder, "*", SearchOption.AllDirectories))
    End Function

    <Fact>
    Public Async Function WavFormatUploadsATaggedPcmWav() As Task
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        ' As the INI's [Audio] Format=WAV with Bitrate=16, which PCM takes as bits per sample.
        endpoint.AudioFormat = LanmeDex.FormatTypeConstants.WAV
        endpoint.AudioBitRate = 16
        Assert.Equal(StatusCode.Ok, Await Publish(endpoint, True))

        ' The story's audio name takes its extension from the chosen format.
        Assert.Contains("""audio"":""42-1.wav""", KeptStories().Last())
        Using wav As TagLib.File = TagLib.File.Create(Path.Combine(FtpFolder, "audio", "42-1.wav"))
            Assert.Contains("PCM", wav.Properties.Description)
            ' Sample rate, bit depth and channel count all match the source tone, so the WAV is
            ' stored as PCM at the tone's own 44100 Hz mono. Its length matches the tone's one
            ' second to two decimals.
            Assert.Equal(44100, wav.Properties.AudioSampleRate)
            Assert.Equal(16, wav.Properties.BitsPerSample)
            Assert.Equal(1, wav.Properties.AudioChannels)
            Assert.Equal(1.0, wav.Properties.Duration.TotalSeconds, 2)
            Assert.Equal("Station News", wav.Tag.Title)
        End Using
    End Function

    <Fact>
    Public Async Function WrongPasswordIsContentErrorAndNothingIsUploaded() As Task
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        endpoint.HTTPPassword = "wrong"
        ' The web endpoint's rejection comes back as ContentError. Both checks below show that a
        ' rejected story leaves no kept story and no uploaded file.
        Assert.Equal(StatusCode.ContentError, Await Publish(endpoint, True))

        Assert.Equal(_StoriesBefore, KeptStories().Length)
        Assert.Empty(Directory.GetFiles(FtpFolder, "*", SearchOption.AllDirectories))
    End Function

    <Fact>
    Public Async Function NextStoryWithoutAttachmentGetsNoneOfTheEarlierStorysFiles() As Task
        ' The same endpoint is reused, to prove that reading story 44 clears the image and audio
        ' left over from story 42.
        Dim endpoint As GardaLinNewsEndpoint = NewEndpoint()
        Assert.Equal(StatusCode.Ok, Await Publish(endpoint, True))

        Assert.Equal(StatusCode.Ok, endpoint.ReadNewsStory(44))
        Assert.Equal(StatusCode.Ok, Await endpoint.Send())

        Dim story As String = KeptStories().Last()
        Assert.Contains("""title"":""Bypass reopens""", story)
        Assert.Contains("""image"":null", story)
        Assert.Contains("""audio"":null", story)
        ' No file of any kind is uploaded for a story that has no attachment.
        Assert.Empty(Directory.GetFiles(FtpFolder, "44-*", SearchOption.AllDirectories))
    End Function

    <Fact>
    Public Async Function StoryWithoutAudioIsSentWithoutIt() As Task
        ' Without AddAudio, the image is still uploaded, but nothing is encoded and the story's
        ' audio is null.
        Assert.Equal(StatusCode.Ok, Await Publish(NewEndpoint(), False))

        Assert.Contains("""audio"":null", KeptStories().Last())
        Assert.True(File.Exists(Path.Combine(FtpFolder, "images", "42-1.png")))
        Assert.Empty(Directory.GetFiles(Path.Combine(FtpFolder, "audio")))
    End Function

End Class
