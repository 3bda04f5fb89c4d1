Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the folders that stubs/host.sh made for the stand-ins, an endpoint set up
''' from the Demo profile and its INI file as frmMain does, and readers of what was published.
''' </summary>
Friend Module StandIns

    ''' <summary>
    ''' Every folder here derives from GARDALIN_RUN. If it is unset, RunFolder is Nothing and
    ''' Path.Combine throws when the module is first used.
    ''' </summary>
    Friend ReadOnly RunFolder As String = Environment.GetEnvironmentVariable("GARDALIN_RUN")
    Friend ReadOnly FtpFolder As String = Path.Combine(RunFolder, "ftp")
    ''' <summary>
    ''' DataLocation and NewEndpoint both read from this key of the Demo profile.
    ''' </summary>
    Friend ReadOnly ProfileKey As String = "SOFTWARE\PSquared\Myriad v3\Profiles\Demo\FileLocations"

    ''' <summary>
    ''' The trailing backslash lets callers append a file name directly, but the path stays in
    ''' Windows form, so code opening the file on this host must swap the separators.
    ''' </summary>
    Friend Function DataLocation() As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ProfileKey)
            Return key.GetValue("Data") & "\News\"
        End Using
    End Function

    ''' <summary>
    ''' An endpoint for the News catalog and category 12, set up as cmdSend_Click sets it up.
    ''' </summary>
    Friend Function NewEndpoint() As GardaLinNewsEndpoint
        Dim ini As New INIFile(DataLocation() & "CMSPublish.ini")
        Dim endpoint As New GardaLinNewsEndpoint
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ProfileKey)
            ' The connection string comes from the registry profile, and every other setting comes
            ' from the INI file.
            endpoint.ConnectionString = key.GetValue("SQLServerConnection")
        End Using
        ' Val turns a missing WebID, read as "", into 0. The same applies to Bitrate and Frequency
        ' below.
        endpoint.SiteID = Val(ini.ReadString("RemoteLocations", "WebID", ""))
        endpoint.Database = "News"
        endpoint.DataLocation = DataLocation()
        endpoint.CategoryID = 12
        endpoint.TitleField = ini.ReadString("FieldMappings", "TitleField", "")
        endpoint.AbstractField = ini.ReadString("FieldMappings", "AbstractField", "")
        endpoint.BodyField = ini.ReadString("FieldMappings", "BodyField", "")
        endpoint.FtpImageUrl = ini.ReadString("RemoteLocations", "FTPImageURL", "")
        endpoint.FtpAudioUrl = ini.ReadString("RemoteLocations", "FTPAudioURL", "")
        endpoint.HttpUrl = ini.ReadString("RemoteLocations", "WebURL", "")
        endpoint.FTPUsername = ini.ReadString("RemoteLocations", "FTPUsername", "")
        endpoint.FTPPassword = ini.ReadString("RemoteLocations", "FTPPassword", "")
        endpoint.HTTPPassword = ini.ReadString("RemoteLocations", "HTTPPassword", "")
        endpoint.AWSBucketName = ini.ReadString("RemoteLocations", "AWSBucket", "")
        endpoint.AWSAccessKey = ini.ReadString("RemoteLocations", "AWSAccessKey", "")
        endpoint.AWSSecretKey = ini.ReadString("RemoteLocations", "AWSSecretKey", "")
        endpoint.EncoderAuthor = ini.ReadString("Audio", "EncoderAuthor", "")
        endpoint.EncoderCopyright = ini.ReadString("Audio", "EncoderCopyright", "")
        endpoint.EncoderDescription = ini.ReadString("Audio", "EncoderDescription", "")
        endpoint.EncoderTitle = ini.ReadString("Audio", "EncoderTitle", "")
        endpoint.AudioBitRate = Val(ini.ReadString("Audio", "Bitrate", ""))
        endpoint.AudioFrequency = Val(ini.ReadString("Audio", "Frequency", ""))
        ' The format is MP3 whatever the INI file says. Tests that want WAV change it afterwards.
        endpoint.AudioFormat = LanmeDex.FormatTypeConstants.MP3
        endpoint.StartDate = "2026-12-16 09:00:00"
        Return endpoint
    End Function

    ''' <summary>
    ''' A field of the story that the endpoint read.
    ''' </summary>
    Friend Function StoryField(ByVal endpoint As GardaLinNewsEndpoint, ByVal name As String) As Object
        ' The story is a private field, and each of its members is read as a public field by name.
        ' A misspelt name makes GetField return Nothing and the call fail.
        Dim story As Object = GetType(GardaLinNewsEndpoint).GetField("_StoryParams", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(endpoint)
        Return story.GetType().GetField(name).GetValue(story)
    End Function

    ''' <summary>
    ''' The stories that the web endpoint stand-in kept, oldest first.
    ''' </summary>
    Friend Function KeptStories() As String()
        ' Names are story-N.json, so Substring(6) leaves N. Sorting on it as a number puts
        ' story-10 after story-9, where string order would put it before story-2.
        Return Directory.GetFiles(Path.Combine(RunFolder, "web"), "story-*.json").
            OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f).Substring(6))).
            Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' One second of a 440 Hz tone, mono, 16-bit, 44100 Hz.
    ''' </summary>
    Friend Sub WriteTone(ByVal file As String)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size counts everything after this field: 36 header bytes plus 88200 data
            ' bytes, which is 44100 samples of 2 bytes each.
            w.Write(36 + 88200)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16)
            ' Format 1 is PCM with 1 channel. The byte rate is 44100 × 1 × 2 = 88200 and the block
            ' align is 2 bytes per sample frame.
            w.Write(CShort(1))
            w.Write(CShort(1))
            w.Write(44100)
            w.Write(88200)
            w.Write(CShort(2))
            w.Write(CShort(16))
            w.Write(Text.Encoding.ASCII.GetBytes("data"))
            w.Write(88200)
            For i As Integer = 0 To 44099
                ' An amplitude of 8000 stays well inside the 16-bit range of ±32767. BinaryWriter
                ' writes each value little-endian, as WAV requires.
                w.Write(CShort(8000 * Math.Sin(i * 2 * Math.PI * 440 / 44100)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' These are libmp3lame's hip decoder entry points, loaded from the shared library by name with
    ''' the C calling convention.
    ''' </summary>
    <DllImport("libmp3lame.so.0", CallingConvention:=CallingConvention.Cdecl)>
    Private Function hip_decode_init() As IntPtr
    End Function
    <DllImport("libmp3lame.so.0", CallingConvention:=CallingConvention.Cdecl)>
    Private Function hip_decode(ByVal hip As IntPtr, ByVal mp3 As Byte(), ByVal length As IntPtr, ByVal left As Short(), ByVal right As Short()) As Integer
    End Function
    <DllImport("libmp3lame.so.0", CallingConvention:=CallingConvention.Cdecl)>
    Private Function hip_decode_exit(ByVal hip As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The samples a channel of the MP3 decodes to, by libmp3lame's decoder, past its ID3v2 tag.
    ''' </summary>
    Friend Function DecodedSamples(ByVal mp3 As Byte()) As Integer
        Dim start As Integer = 0
        If Text.Encoding.ASCII.GetString(mp3, 0, 3) = "ID3" Then
            start = 10 + (mp3(6) << 21 Or mp3(7) << 14 Or mp3(8) << 7 Or mp3(9))
        End If
        Dim frames As Byte() = mp3.Skip(start).ToArray()
        ' Each channel's buffer holds a million samples, far more than the one-second tone needs,
        ' so a single hip_decode call can return the whole stream.
        Dim left(999999) As Short
        Dim right(999999) As Short
        Dim hip As IntPtr = hip_decode_init()
        Try
            ' hip_decode returns the number of samples it wrote to each channel, which is the
            ' value the MP3 test checks.
            Return hip_decode(hip, frames, New IntPtr(frames.Length), left, right)
        Finally
            ' The decoder is released even when decoding throws.
            hip_decode_exit(hip)
        End Try
    End Function

End Module
