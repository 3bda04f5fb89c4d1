' Publishes one news story from a SQL Server database to a web endpoint, and uploads its image and
' audio by FTP or to an S3 bucket. ReadNewsStory loads the title, abstract, body, GUID and first
' image attachment into the shared _StoryParams. AddAudio and AddImage may then set attachment
' paths, and Send posts the story as JSON, uploads the image, encodes the audio to a temporary
' file and uploads that. Calls must follow this order: ReadNewsStory rebuilds _StoryParams keeping
' only the category, and Send creates the _TempFiles list that the encoding and S3 steps append
' to. Progress and messages go out through events, and the text of the latest failure is kept in
' _LastError.
Imports System.IO
Imports System.Net
Imports Amazon
Imports Amazon.S3
Imports Amazon.S3.Model
Imports Amazon.S3.Transfer

Namespace MyriadNewsPostGardaLin
Public Class GardaLinNewsEndpoint
  ''' <summary>
  ''' Caps the TOP clause of the attachment query in ReadNewsStory, so only the lowest-positioned
  ''' image is picked.
  ''' </summary>
  Private Const MAX_IMAGES As Integer = 1
  Private Const HTTP_CONTENT_TYPE As String = "application/json"

  ''' <summary>
  ''' Story being published. It is filled by ReadNewsStory, CategoryID, AddAudio and AddImage, then
  ''' read by Send and its helpers. Being a structure held in a field, its members can be set in
  ''' place.
  ''' </summary>
  Private _StoryParams As NewsEndPointParams
  ''' <summary>
  ''' Root folder of the story files; GetAttachmentFullPath looks for attachments in its StoryFiles
  ''' subfolder.
  ''' </summary>
  Private _DataLocation As String = ""

  ''' <summary>
  ''' Catalog name put in front of _ConnStr when ReadNewsStory opens its connection.
  ''' </summary>
  Private _Database As String = ""
  Private _ConnStr As String = ""
  ''' <summary>
  ''' Text of the most recent failure. Send shows it when PublishStory fails, and a successful FTP
  ''' upload or post clears it.
  ''' </summary>
  Private _LastError As String = ""
  ''' <summary>
  ''' Sent as the id member of the JSON body, not the story reference.
  ''' </summary>
  Public Property SiteID As Integer = 0
  Public Property FTPServer As String = ""
  Public Property FTPDirectory As String = ""
  Public Property FTPUsername As String = ""
  Public Property FTPPassword As String = ""
  Public Property HTTPPassword As String = ""
  ''' <summary>
  ''' Endpoint the story JSON is POSTed to.
  ''' </summary>
  Public Property HttpUrl As String = ""
  ''' <summary>
  ''' FTP folder URLs. The destination file name is appended directly, so each URL needs a trailing
  ''' slash.
  ''' </summary>
  Public Property FtpImageUrl As String = ""
  Public Property FtpAudioUrl As String = ""
  ''' <summary>
  ''' Column names read from Stories. Each is bracket-quoted through SqlName and also used to index
  ''' the reader, so each must name a real column.
  ''' </summary>
  Public Property TitleField As String = ""
  Public Property AbstractField As String = ""
  Public Property BodyField As String = ""
  ''' <summary>
  ''' Tags written into the encoded audio file after conversion.
  ''' </summary>
  Public Property EncoderAuthor As String = ""
  Public Property EncoderCopyright As String = ""
  Public Property EncoderDescription As String = ""
  Public Property EncoderTitle As String = ""

  ''' <summary>
  ''' Copied unchanged into the JSON startdate and enddate members, so the caller must supply the
  ''' format the endpoint expects.
  ''' </summary>
  Public Property StartDate As String = ""
  Public Property EndDate As String = ""

  ''' <summary>
  ''' Raised with a MessageEventArgs although declared with EventArgs, so a handler must cast e to
  ''' read the text.
  ''' </summary>
  Public Event UIMessage(ByVal sender As Object, ByVal e As EventArgs)
  Public Class MessageEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Message text, visible to code in the same assembly.
    ''' </summary>
    Protected Friend _Message As String

    Public Sub New(ByRef Message As String)
      _Message = Message
    End Sub
  End Class

  Public Event PublishingStarted(ByVal sender As Object, ByVal e As EventArgs)
  Public Event PublishingCompleted(ByVal sender As Object, ByVal e As EventArgs)

  Public Event ImageUploadStarted(ByVal sender As Object, ByVal e As EventArgs)
  Public Event ImageUploadProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
  Public Event ImageUploadCompleted(ByVal sender As Object, ByVal e As EventArgs)

  Public Event AudioUploadStarted(ByVal sender As Object, ByVal e As EventArgs)
  Public Event AudioUploadProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
  Public Event AudioUploadCompleted(ByVal sender As Object, ByVal e As EventArgs)

  Public Event AudioEncodingStarted(ByVal sender As Object, ByVal e As EventArgs)
  Public Event AudioEncodingProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
  Public Event AudioEncodingCompleted(ByVal sender As Object, ByVal e As EventArgs)

  ''' <summary>
  ''' Bucket and credentials passed to TransferUtility in UploadToS3 when DestinationType is AWS.
  ''' </summary>
  Public Property AWSBucketName As String = ""
  Public Property AWSAccessKey As String = ""
  Public Property AWSSecretKey As String = ""
  Private _AWSRegionName As String = "eu-west-1"
  ''' <summary>
  ''' Endpoint object derived from the region name. The setter below recomputes it, so the region
  ''' must be changed through AWSRegionName and not through the field.
  ''' </summary>
  Private _AWSRegionEndpoint As RegionEndpoint = RegionEndpoint.GetBySystemName(_AWSRegionName)
  Public Property AWSRegionName As String
    Get
      Return _AWSRegionName
    End Get
    Set(value As String)
      _AWSRegionName = value
      _AWSRegionEndpoint = RegionEndpoint.GetBySystemName(_AWSRegionName)
    End Set
  End Property

  ''' <summary>
  ''' Chooses between UploadToFtp and UploadToS3 for both the image and the audio.
  ''' </summary>
  Public Property DestinationType As DestinationTypeEnum = DestinationTypeEnum.FTP

  Enum DestinationTypeEnum
    FTP = 1
    AWS = 2
  End Enum

  ''' <summary>
  ''' Set by Send to the regional S3 host.
  ''' </summary>
  Private _AWSBaseUrl As String

  ''' <summary>
  ''' Bad marks a story that must not be published; ReadNewsStory starts each read at Bad and sets
  ''' Good only after a row is found.
  ''' </summary>
  Private Enum StoryState
    Bad = 0
    Good = 2
  End Enum

  ''' <summary>
  ''' Paths of temporary files made during one Send. Send creates the list and EncodeAudioFile and
  ''' UploadToS3 add to it, so those two fail if called before Send.
  ''' </summary>
  Private _TempFiles As List(Of String)

  ''' <summary>
  ''' Defaults are 16, 44100 Hz and MP3. For MP3 the first value is the encoder bitrate; for WAV it
  ''' is passed as the PCM bit depth.
  ''' </summary>
  Private _AudioBitRate As UShort = 16
  Private _AudioFrequency As UShort = 44100
  Private _AudioFormat As LanmeDex.FormatTypeConstants = LanmeDex.FormatTypeConstants.MP3

  ''' <summary>
  ''' Results returned by ReadNewsStory, PublishStory, EncodeAudioFile and Send.
  ''' </summary>
  Public Enum StatusCode
    Ok = 0
    ProfileNotFound = 10
    NoStory = 11
    DatabaseConnectionError = 12
    RegistryError = 13
    EncoderError = 14
    ConversionError = 15
    WebRequestError = 16
    ContentError = 17
  End Enum

  ''' <summary>
  ''' Body of the POST. DataContractJsonSerializer names each JSON key after its member, so renaming
  ''' a member changes the wire format.
  ''' </summary>
  <System.Runtime.Serialization.DataContract()>
  Private Class NewsEndPointSendParams
    <System.Runtime.Serialization.DataMember()>
    Protected Friend title, abstract, body As String
    <System.Runtime.Serialization.DataMember()>
    Protected Friend category As Integer
    <System.Runtime.Serialization.DataMember()>
    Protected Friend pass As String
    <System.Runtime.Serialization.DataMember()>
    Protected Friend image As String
    <System.Runtime.Serialization.DataMember()>
    Protected Friend audio As String
    <System.Runtime.Serialization.DataMember()>
    Protected Friend startdate As String ' YYYY-MM-DD HH:MM:SS
    <System.Runtime.Serialization.DataMember()>
    Protected Friend enddate As String ' YYYY-MM-DD HH:MM:SS
    <System.Runtime.Serialization.DataMember()>
    Protected Friend id As Integer
    <System.Runtime.Serialization.DataMember()>
    Protected Friend itemguid As String ' From db guid, MAX(36) characters
  End Class


  ''' <summary>
  ''' In-memory state of the story being published, including the local attachment paths and the
  ''' file names they will have at the destination.
  ''' </summary>
  Private Structure NewsEndPointParams
    Public Title As String
    Public Abstract As String
    Public Body As String
    Public StoryGUID As String
    Public Category As Integer
    Public ImageLocalPath As String                                    ' Image File Paths
    Public ImageDestinationFilename As String
    Public AudioLocalPath As String                                    ' Audio File Paths
    Public AudioDestinationFilename As String
    Public State As StoryState
    Public ID As Integer
  End Structure

  ''' <summary>
  ''' Doubles closing brackets so a name can sit inside [...] in SQL; for example a]b becomes a]]b.
  ''' </summary>
  Private Shared Function SqlName(ByVal name As String) As String
    Return Replace(name, "]", "]]")
  End Function

  ''' <summary>
  ''' Loads story StoryID and its first image into _StoryParams. Returns Ok only when a row exists
  ''' and the title, abstract and body are all non-blank. Otherwise it returns NoStory or
  ''' DatabaseConnectionError, with the reason in _LastError.
  ''' </summary>
  Public Function ReadNewsStory(StoryID As Integer) As StatusCode
    Dim sSql, sConnString As String
    Dim conn As SqlClient.SqlConnection
    Dim datReader As SqlClient.SqlDataReader
    Dim cmd As SqlClient.SqlCommand

    EnterMethod()

    RaiseEvent UIMessage(Me, New MessageEventArgs("Reading News Story"))

    ' Database must be set first; ConnectionString supplies the remaining keywords.
    sConnString = "Initial Catalog=" & _Database & ";" & _ConnStr
    Try
      conn = New SqlClient.SqlConnection(sConnString)
      conn.Open()
    Catch ex As Exception
      _LastError = ex.Message
      ExitMethod("Error opening database connection (" & _ConnStr & ") : " & ex.Message)
      Return StatusCode.DatabaseConnectionError
    End Try

    ' Reading News Story(s)
    Append("Reading Story ID " & StoryID.ToString, DebugMode.Normal, DebugIndent.None)
    ' WebBodyShort is added to the select list only when none of the three fields already names
    ' it, so the column is never selected twice. Fields are read by name below, so the extra
    ' column does not shift anything.
    If StrComp(TitleField, "WebBodyShort", CompareMethod.Text) = 0 Or
       StrComp(AbstractField, "WebBodyShort", CompareMethod.Text) = 0 Or
       StrComp(BodyField, "WebBodyShort", CompareMethod.Text) = 0 Then
      sSql = "SELECT [" & SqlName(TitleField) & "],[" & SqlName(AbstractField) & "],[" & SqlName(BodyField) & "],[Created], [GUID] FROM [Stories] WHERE [Reference] = " & StoryID.ToString
    Else
      sSql = "SELECT [WebBodyShort],[" & SqlName(TitleField) & "],[" & SqlName(AbstractField) & "],[" & SqlName(BodyField) & "],[Created],[GUID] FROM [Stories] WHERE [Reference] = " & StoryID.ToString
    End If

    cmd = New SqlClient.SqlCommand(sSql, conn)
    Try
      datReader = cmd.ExecuteReader
    Catch ex As Exception
      RaiseEvent UIMessage(Me, New MessageEventArgs("Critical Error querying News database : " & ex.Message))
      _LastError = ex.Message
      conn.Close()
      ExitMethod("Critical Error querying News database : " & ex.Message)
      Return StatusCode.DatabaseConnectionError
    End Try

    ' Each read starts from fresh params, keeping only the category set before it, so no image or
    ' audio of an earlier story is sent with this one. It starts Bad so that any path without a
    ' readable row leaves the story unpublishable.
    _StoryParams = New NewsEndPointParams With {.Category = _StoryParams.Category}
    _StoryParams.State = StoryState.Bad

    If datReader.Read Then
      ' Appending an empty string turns a DBNull column into an empty string, so the blank checks
      ' below can call Trim.
      _StoryParams.Title = datReader(TitleField) & ""
      _StoryParams.Abstract = datReader(AbstractField) & ""
      _StoryParams.Body = datReader(BodyField) & ""
      _StoryParams.StoryGUID = datReader("GUID") & ""
      _StoryParams.State = StoryState.Good
    Else
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error reading News Story: Story with ID " & StoryID & " could not be read."))
      Append("Error reading News Story: Story with ID " & StoryID & " could not be read.", DebugMode.Normal, DebugIndent.None)
      _LastError = "Story could not be found."
      conn.Close()
      Return StatusCode.NoStory
    End If

    ' The reader must be closed before cmd runs the attachment query on the same connection.
    datReader.Close()

    ' All three checks run, so every blank field raises its own message while _LastError keeps
    ' only the last. For example, a blank title and body leave it naming the body field.
    If String.IsNullOrEmpty(_StoryParams.Title.Trim) Then
      _StoryParams.State = StoryState.Bad
      _LastError = "Title field (" & TitleField & ") is empty."
      RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
    End If

    If String.IsNullOrEmpty(_StoryParams.Abstract.Trim) Then
      _StoryParams.State = StoryState.Bad
      _LastError = "Abstract field (" & AbstractField & ") is empty."
      RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
    End If

    If String.IsNullOrEmpty(_StoryParams.Body.Trim) Then
      _StoryParams.State = StoryState.Bad
      _LastError = "Body field (" & BodyField & ") is empty."
      RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
    End If

    ' Attachments and the ID are read only for a publishable story, so a bad story keeps ID 0 and
    ' no image path.
    If _StoryParams.State = StoryState.Good Then
      ' Read the first image attachment and give back its file path
      cmd.CommandText = "SELECT TOP " & MAX_IMAGES & " [ImageFilename] FROM [StoryAttachments] WHERE [StoryReference] = " & StoryID.ToString & " ORDER BY [position]"
      datReader = cmd.ExecuteReader
      If datReader.Read Then
        ' Columns are matched by name without regard to case, so imagefilename reads
        ' ImageFilename.
        _StoryParams.ImageLocalPath = GetAttachmentFullPath(datReader("imagefilename") & "", StoryID.ToString)
      End If
      datReader.Close()

      ' CreateAttachmentFilenames uses this ID to name the uploaded files.
      _StoryParams.ID = StoryID

    End If
    conn.Close()
    ExitMethod()
    ' Each failed check above set State to Bad, so any blank field yields NoStory here.
    Return IIf(_StoryParams.State = StoryState.Good, StatusCode.Ok, StatusCode.NoStory)

  End Function

  ''' <summary>
  ''' Builds &lt;DataLocation&gt;\StoryFiles\&lt;storyID&gt;-&lt;filename&gt;; for example D:\Data,
  ''' 42 and pic.jpg give D:\Data\StoryFiles\42-pic.jpg. Returns an empty string for a blank name or
  ''' a missing DataLocation folder. The file itself is not checked.
  ''' </summary>
  Private Function GetAttachmentFullPath(ByVal filename As String, ByVal storyID As String) As String
    Dim sFilename As String
    Dim sBase As String

    EnterMethod()

    If filename.Trim.Length = 0 Then
      ExitMethod("Empty Filename")
      Return ""
    End If

    If Not My.Computer.FileSystem.DirectoryExists(_DataLocation) Then
      ExitMethod("Myriad File Locations not found (" & _DataLocation & ")")
      Return ""
    End If

    sFilename = storyID & "-" & filename
    sBase = _DataLocation
    If Not sBase.EndsWith("\") Then
      sBase &= "\"
    End If
    sBase &= "StoryFiles\" & sFilename

    ExitMethod()
    Return sBase

  End Function

  ''' <summary>
  ''' Streams LocalFilePath to DestDir &amp; DestFileName over passive, binary, non-SSL FTP, raising
  ''' image or audio progress events per block according to bIsImage. A missing file or a failed
  ''' request returns without an exception, so callers learn of failure only through messages and
  ''' _LastError.
  ''' </summary>
  Private Sub UploadToFtp(ByRef DestDir As String, ByRef LocalFilePath As String, ByRef DestFileName As String, ByRef bIsImage As Boolean)
    Dim ut As FileStream
    Dim request As FtpWebRequest
    Dim reqStream As Stream
    Dim bufferLen As Integer
    Dim fLen, totalLen As Long

    EnterMethod()

    If Not My.Computer.FileSystem.FileExists(LocalFilePath) Then
      ExitMethod("File not found : " & LocalFilePath)
      Return
    End If

    Append("Creating FTP request", DebugMode.Normal, DebugIndent.None)
    RaiseEvent UIMessage(Me, New MessageEventArgs(String.Format("Uploading {0}...", DestFileName)))

    fLen = My.Computer.FileSystem.GetFileInfo(LocalFilePath).Length

    Try
      request = WebRequest.Create(DestDir & DestFileName)
    Catch ex As Exception
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error Uploading " & Path.GetFileName(LocalFilePath) & ":" & ex.Message))
      Return
    End Try

    request.Credentials = New System.Net.NetworkCredential(FTPUsername, FTPPassword)
    request.KeepAlive = False
    request.UseBinary = True
    request.EnableSsl = False
    request.UsePassive = True
    request.Method = System.Net.WebRequestMethods.Ftp.UploadFile

    Append("Reading file " & LocalFilePath, DebugMode.Normal, DebugIndent.None)
    ' Opened before the request stream, so the error path below must close it.
    ut = New FileStream(LocalFilePath, FileMode.Open)
    Try
      reqStream = request.GetRequestStream
    Catch ex As Exception
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error opening FTP output stream : " & ex.Message))
      _LastError = ex.Message
      ut.Close()
      ExitMethod("Error opening FTP output stream : " & ex.Message)
      Return
    End Try
    Dim buffer(8192) As Byte  ' 8k Buffer
    totalLen = 0
    Append("Writing file", DebugMode.Normal, DebugIndent.None)
    ' Post-tested loop: the last pass reads 0 bytes, writes nothing and raises progress again at
    ' 100 percent. Progress is bytes sent over file length; for example, 4096 of 16384 bytes gives
    ' 25.
    Do
      bufferLen = ut.Read(buffer, 0, buffer.Length)
      reqStream.Write(buffer, 0, bufferLen)
      totalLen += bufferLen
      If bIsImage Then
        RaiseEvent ImageUploadProgress(Me, New System.ComponentModel.ProgressChangedEventArgs((totalLen / fLen) * 100, Nothing))
      Else
        RaiseEvent AudioUploadProgress(Me, New System.ComponentModel.ProgressChangedEventArgs((totalLen / fLen) * 100, Nothing))
      End If
    Loop While bufferLen <> 0

    ut.Close()

    Append("Closing file", DebugMode.Normal, DebugIndent.None)

    ' Closing the request stream completes the upload.
    reqStream.Flush()
    reqStream.Close()
    _LastError = ""
    ExitMethod()

  End Sub

  ''' <summary>
  ''' POSTs the story as JSON to HttpUrl and returns Ok or WebRequestError. Any response is closed
  ''' without its body being read.
  ''' </summary>
  Private Function PublishStory() As StatusCode
    Dim req As HttpWebRequest
    Dim params As NewsEndPointSendParams

    EnterMethod()

    Try
      req = HttpWebRequest.Create(HttpUrl)
    Catch ex As Exception
      _LastError = ex.Message
      ExitMethod()
      Return StatusCode.WebRequestError
    End Try                                                                  ' Create on HTTP Transfer
    req.Method = "POST"
    req.ContentType = HTTP_CONTENT_TYPE

    ' Create and populate the data structure
    params = New NewsEndPointSendParams
    ' Text members are HTML-encoded, so a < in the body, for example, arrives as &lt;.
    params.abstract = System.Net.WebUtility.HtmlEncode(_StoryParams.Abstract)
    params.body = System.Net.WebUtility.HtmlEncode(_StoryParams.Body)   ' Content
    params.category = _StoryParams.Category
    params.pass = HTTPPassword
    params.title = System.Net.WebUtility.HtmlEncode(_StoryParams.Title)
    ' These are destination names only, not URLs. CreateAttachmentFilenames must set them first,
    ' and they match the names the uploads use.
    params.audio = _StoryParams.AudioDestinationFilename
    params.image = _StoryParams.ImageDestinationFilename
    params.startdate = StartDate
    params.enddate = EndDate
    params.id = SiteID
    ' Cut to 36 characters, the length of a hyphenated GUID string.
    params.itemguid = Left(_StoryParams.StoryGUID, 36)

    Dim res As System.Net.HttpWebResponse = Nothing
    Try
      Dim json As New System.Runtime.Serialization.Json.DataContractJsonSerializer(params.GetType())  ' Get JSON writer for our data
      Using reqStream As Stream = req.GetRequestStream
        json.WriteObject(reqStream, params)                                                           ' Send JSON data to server
      End Using
      ' GetResponse throws for an error status, which sends control to the handler below.
      res = req.GetResponse
    Catch ex As Exception
      ' An error status comes as a WebException that carries the server's response.
      If TypeOf ex Is WebException Then res = CType(ex, WebException).Response
      If res IsNot Nothing Then
        ' Prefers the server's status code and description over the exception text when a response
        ' is present.
        _LastError = res.StatusCode & " " & res.StatusDescription
        res.Close()
      Else
        _LastError = ex.Message
      End If
      ExitMethod()
      Return StatusCode.WebRequestError
    End Try                                   ' Capture response from server
    Try
      res.Close()
    Catch ex As Exception

    End Try

    ExitMethod()
    _LastError = ""
    Return StatusCode.Ok
  End Function

  ''' <summary>
  ''' Fills in destination names for attachments whose local files exist, and always returns True.
  ''' </summary>
  Private Function CreateAttachmentFilenames() As Boolean
    If My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
      ' Audio gets the extension of the encoded format, so story 42 with a .wav source and MP3
      ' format gives 42-1.mp3. The image keeps its own extension, for example 42-1.jpg.
      _StoryParams.AudioDestinationFilename = GetDestinationAudioFilename(_StoryParams.AudioLocalPath, _StoryParams.ID, 1)
    End If
    If My.Computer.FileSystem.FileExists(_StoryParams.ImageLocalPath) Then
      _StoryParams.ImageDestinationFilename = GetDestinationFilename(_StoryParams.ImageLocalPath, _StoryParams.ID, 1)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Returns &lt;StoryID&gt;-&lt;Index&gt;&lt;extension of the source&gt;, or an empty string when
  ''' the file does not exist. SendImages calls it again, so it must stay deterministic to match the
  ''' name already posted.
  ''' </summary>
  Private Function GetDestinationFilename(ByRef sFilePath As String, ByRef StoryID As Integer, ByRef Index As Integer) As String
    Dim sNewFilename As String = ""

    If File.Exists(sFilePath) Then
      sNewFilename = StoryID.ToString
      sNewFilename &= "-" & Index
      sNewFilename &= Path.GetExtension(sFilePath)
    End If

    Return sNewFilename

  End Function

  ''' <summary>
  ''' Same pattern as GetDestinationFilename but with the extension of _AudioFormat, since the
  ''' uploaded file is the re-encoded one.
  ''' </summary>
  Private Function GetDestinationAudioFilename(ByRef sFilePath As String, ByRef StoryID As Integer, ByRef Index As Integer) As String
    Dim sNewFilename As String = ""

    If File.Exists(sFilePath) Then
      sNewFilename = StoryID.ToString
      sNewFilename &= "-" & Index
      sNewFilename &= GetAudioFileExtension(_AudioFormat)
    End If

    Return sNewFilename

  End Function

  ''' <summary>
  ''' Converts filepath into a temp file in _AudioFormat, copying one buffer at a time from af to
  ''' encoder, then tags the result with the Encoder properties. Returns Ok, EncoderError for an
  ''' unsupported format or a failed create, or ConversionError for any other exception. Send
  ''' uploads audio only on Ok.
  ''' </summary>
  Private Function EncodeAudioFile(filepath As String) As StatusCode
    Dim s As StatusCode = StatusCode.Ok
    Dim af, encoder As LanmeDex.AudioFile2
    Dim audioBuf As System.Array
    Dim newfilepath As String
    Dim channels As LanmeDex.ChannelsConstants

    RaiseEvent AudioEncodingStarted(Me, EventArgs.Empty)
    EnterMethod("Encoding audio file (" & filepath & ")")

    af = Nothing
    encoder = Nothing

    Try
      ' Create the AudioFile class
      af = New LanmeDex.AudioFile2
      ' The output goes to the temp folder under the source name, with .wav replaced
      ' case-insensitively by the format's extension, so Clip.WAV becomes Clip.mp3. SendAudio
      ' rebuilds the same path, so both expressions must change together.
      encoder = New LanmeDex.AudioFile2

      ' Compute the destination file name
      newfilepath = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & System.Text.RegularExpressions.Regex.Replace(Path.GetFileName(filepath), ".wav", GetAudioFileExtension(_AudioFormat), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

      ' Open the file to get the channels
      af.OpenFile(filepath, LanmeDex.FormatTypeConstants.DEFAULT, LanmeDex.FlagOpen.READ)
      ' The output keeps the source's channel count; only the rate and bitrate come from the
      ' settings.
      channels = af.nChannels

      ' Set the destination format
      Select Case _AudioFormat
        ' Any format other than WAV or MP3 has no setup here and returns EncoderError.
        Case LanmeDex.FormatTypeConstants.WAV
          encoder.SetFormatPCM(_AudioFrequency, channels, _AudioBitRate)
        Case LanmeDex.FormatTypeConstants.MP3
          Dim mp3Params As LanmeDex.AudioFile2LameEnc = New LanmeDex.AudioFile2LameEnc
          mp3Params.Bitrate = _AudioBitRate
          mp3Params.Channels = channels
          mp3Params.Frequency = _AudioFrequency
          encoder.SetFormatMP3Ex(mp3Params)
        Case Else
          RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)
          Return StatusCode.EncoderError
      End Select

      ' Set the Array Format
      encoder.SetFormatArray(_AudioFrequency, channels)

      ' Create the file
      Try
        encoder.CreateFile(newfilepath, _AudioFormat)
      Catch ex As Exception
        RaiseEvent UIMessage(Me, New MessageEventArgs("Error creating temporary audio file (" & filepath & ") : " & ex.Message))
        ExitMethod("Error creating temporary audio file (" & filepath & ")" & ex.Message)
        RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)
        Return StatusCode.EncoderError
      End Try

      ' Set the Format for the new file
      encoder.SetFormatArray(_AudioFrequency, channels)

      ' Read the file and COPY !
      Dim totalLen, encodedLen As Long
      ' Each buffer element counts as BitsPerSample/8 bytes, so 44100 elements at 16 bits count as
      ' 88200. That count is compared with the whole source file size, so the percentage is
      ' approximate.
      totalLen = My.Computer.FileSystem.GetFileInfo(filepath).Length
      encodedLen = 0

      Append("Converting file", DebugMode.Normal, DebugIndent.None)
      audioBuf = af.ReadFile(af.Frequency) 'Read 1 sec
      While audioBuf.Length > 0
        encoder.WriteFile(audioBuf)
        encodedLen += audioBuf.Length * (af.BitsPerSample / 8)
        RaiseEvent AudioEncodingProgress(Me, New System.ComponentModel.ProgressChangedEventArgs((encodedLen / totalLen) * 100, Nothing))
        audioBuf = af.ReadFile(af.Frequency)
      End While

      ' Close the files !
      af.CloseFile()
      ' Both files are closed before the tags are written to the new file.
      encoder.CloseFile()

      ' Add to the temp file list
      _TempFiles.Add(newfilepath)

      ' Setting the file information
      Append("Writing file metadata", DebugMode.Normal, DebugIndent.None)
      Dim fileInfo As PSqWMAFILE2Lib.WMAFileInformation2
      fileInfo = New PSqWMAFILE2Lib.WMAFileInformation2
      fileInfo.infoArtist = EncoderAuthor
      fileInfo.infoCopyright = EncoderCopyright
      fileInfo.infoComments = EncoderDescription
      fileInfo.infoTitle = EncoderTitle

      ' Tags go into the encoded temp file, not the source.
      fileInfo.SetAudioInformation(newfilepath)
    Catch ex As Exception
      s = StatusCode.ConversionError
      RaiseEvent UIMessage(Me, New MessageEventArgs("Encoding error on (" & filepath & ") : " & ex.Message))
      Append("Error encoding audio file : " & ex.Message, DebugMode.Normal, DebugIndent.None)
    Finally
      ' Closes again in case an exception skipped the closes above. Errors here, including those
      ' from files already closed, are ignored.
      Try
        af.CloseFile()
        encoder.CloseFile()
      Catch ex As Exception

      End Try
    End Try

    ExitMethod()
    RaiseEvent AudioEncodingCompleted(Me, EventArgs.Empty)
    Return s
  End Function

  ''' <summary>
  ''' Extension with a leading dot for the output format, or an empty string for any other format.
  ''' </summary>
  Private Function GetAudioFileExtension(ByRef fmt As LanmeDex.FormatTypeConstants) As String
    Select Case fmt
      Case LanmeDex.FormatTypeConstants.WAV
        Return ".wav"
      Case LanmeDex.FormatTypeConstants.MP3
        Return ".mp3"
      Case Else
        Return ""
    End Select
  End Function

  ''' <summary>
  ''' Sets the audio source only when the file exists. Call it after ReadNewsStory, which would
  ''' otherwise discard it.
  ''' </summary>
  Public Function AddAudio(filepath As String) As Boolean
    EnterMethod()
    AddAudio = False

    If My.Computer.FileSystem.FileExists(filepath) Then
      _StoryParams.AudioLocalPath = filepath
      AddAudio = True
    End If

    ExitMethod()
  End Function

  ''' <summary>
  ''' Same as AddAudio but for the image, replacing any attachment ReadNewsStory found. With no As
  ''' clause it returns Object.
  ''' </summary>
  Public Function AddImage(filepath As String)
    EnterMethod()
    AddImage = False

    If My.Computer.FileSystem.FileExists(filepath) Then
      _StoryParams.ImageLocalPath = filepath
      AddImage = True
    End If

    ExitMethod()

  End Function

  ''' <summary>
  ''' Publishes the story read earlier: posts the JSON, uploads the image, then encodes and uploads
  ''' the audio. A failed post returns ContentError before any upload. Upload and encoding failures
  ''' are only reported by UIMessage, and Send still returns Ok. PublishingCompleted is raised on
  ''' every return path.
  ''' </summary>
  Public Async Function Send() As Task(Of StatusCode)
    Dim s As StatusCode

    EnterMethod()
    RaiseEvent PublishingStarted(Me, EventArgs.Empty)

    If DestinationType = DestinationTypeEnum.AWS Then
      _AWSBaseUrl = "https://s3-" & AWSRegionName & ".amazonaws.com/"
    End If

    ' A fresh list for each send; the encoder and S3 uploads add to it.
    _TempFiles = New List(Of String)

    RaiseEvent UIMessage(Me, New MessageEventArgs("Connecting"))

    Try
      RaiseEvent UIMessage(Me, New MessageEventArgs("Sending content"))

      ' Names must exist before PublishStory, which posts them.
      If Not CreateAttachmentFilenames() Then
        RaiseEvent UIMessage(Me, New MessageEventArgs("Error creating output HTML"))
        RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
        Return StatusCode.ContentError
      End If

      s = PublishStory()
      If s <> StatusCode.Ok Then
        RaiseEvent UIMessage(Me, New MessageEventArgs(_LastError))
        RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
        Return StatusCode.ContentError
      End If

      ' The post comes first, so the endpoint receives attachment names before the files arrive.
      Await SendImages()

      If My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
        RaiseEvent UIMessage(Me, New MessageEventArgs("Encoding audio"))
        ' Encodes only when the audio file still exists; the encoded temp file, not the original,
        ' is uploaded.
        s = EncodeAudioFile(_StoryParams.AudioLocalPath)
        If s = StatusCode.Ok Then
          Await SendAudio()
        End If
      End If

    Catch ex As Exception
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error sending content: " & ex.Message))
      RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
      Append("Error sending content: " & ex.Message, DebugMode.Normal, DebugIndent.Outdent)
      Return StatusCode.ContentError
    End Try

    RaiseEvent UIMessage(Me, New MessageEventArgs("Story published OK."))
    ExitMethod()
    RaiseEvent PublishingCompleted(Me, EventArgs.Empty)
    Return StatusCode.Ok

  End Function

#Region "Transmit Story"

  ''' <summary>
  ''' Uploads the encoded temp file under the name posted in the JSON, to FtpAudioUrl or to S3.
  ''' Errors are reported but not rethrown, and AudioUploadCompleted is raised whether or not the
  ''' upload worked.
  ''' </summary>
  Private Async Function SendAudio() As Task

    EnterMethod()
    If Not My.Computer.FileSystem.FileExists(_StoryParams.AudioLocalPath) Then
      ExitMethod("No files to send")
      Exit Function
    End If

    Try
      RaiseEvent UIMessage(Me, New MessageEventArgs("Uploading audio"))
      RaiseEvent AudioUploadStarted(Me, EventArgs.Empty)

      Select Case DestinationType
        Case DestinationTypeEnum.FTP
          ' This temp path must match the one EncodeAudioFile wrote.
          UploadToFtp(FtpAudioUrl, My.Computer.FileSystem.SpecialDirectories.Temp & "\" & System.Text.RegularExpressions.Regex.Replace(Path.GetFileName(_StoryParams.AudioLocalPath), ".wav", GetAudioFileExtension(_AudioFormat), System.Text.RegularExpressions.RegexOptions.IgnoreCase), GetDestinationAudioFilename(_StoryParams.AudioLocalPath, _StoryParams.ID, 1), False)
        Case DestinationTypeEnum.AWS
          Await UploadToS3(My.Computer.FileSystem.SpecialDirectories.Temp & "\" & System.Text.RegularExpressions.Regex.Replace(Path.GetFileName(_StoryParams.AudioLocalPath), ".wav", GetAudioFileExtension(_AudioFormat), System.Text.RegularExpressions.RegexOptions.IgnoreCase), GetDestinationAudioFilename(_StoryParams.AudioLocalPath, _StoryParams.ID, 1), False)
      End Select
    Catch ex As Exception
      ExitMethod("Error uploading audio : " & ex.Message)
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error uploading audio: " & ex.Message))
    End Try

    RaiseEvent AudioUploadCompleted(Me, EventArgs.Empty)
    ExitMethod()

  End Function


  ''' <summary>
  ''' Uploads the image from its original path, under the name posted in the JSON, to FtpImageUrl or
  ''' S3. Failures are reported by message only.
  ''' </summary>
  Private Async Function SendImages() As Task

    EnterMethod()
    If Not My.Computer.FileSystem.FileExists(_StoryParams.ImageLocalPath) Then
      ExitMethod("No files to send")
      Exit Function
    End If

    Try
      RaiseEvent UIMessage(Me, New MessageEventArgs("Uploading image"))
      Dim destfilename As String = GetDestinationFilename(_StoryParams.ImageLocalPath, _StoryParams.ID, 1)
      RaiseEvent ImageUploadStarted(Me, EventArgs.Empty)
      Select Case DestinationType
        Case DestinationTypeEnum.FTP
          UploadToFtp(FtpImageUrl, _StoryParams.ImageLocalPath, destfilename, True)
        Case DestinationTypeEnum.AWS
          Await UploadToS3(_StoryParams.ImageLocalPath, destfilename, True)
      End Select
    Catch ex As Exception
      Append("Error uploading image: " & ex.Message, DebugMode.Normal, DebugIndent.None)
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error uploading image: " & ex.Message))
    End Try

    RaiseEvent ImageUploadCompleted(Me, EventArgs.Empty)
    ExitMethod()

  End Function


#End Region

#Region "AWS S3"

  ''' <summary>
  ''' Copies the file into the temp folder under DestFileName and uploads it to AWSBucketName with a
  ''' public-read ACL, using that file name as the key, so the object sits at the bucket root.
  ''' isImage chooses which progress events are raised, and any exception is reported and swallowed.
  ''' </summary>
  Private Async Function UploadToS3(localFilePath As String, DestFileName As String, isImage As Boolean) As Task
    Dim request As TransferUtilityUploadRequest
    Dim handler As EventHandler(Of UploadProgressArgs)

    EnterMethod()

    ' Progress is TransferredBytes over TotalBytes; for example, 512 of 2048 gives 25.
    handler = New EventHandler(Of UploadProgressArgs)(
      Sub(sender, e)
        If isImage Then
          RaiseEvent ImageUploadProgress(Me, New System.ComponentModel.ProgressChangedEventArgs((e.TransferredBytes / e.TotalBytes) * 100, Nothing))
        Else
          RaiseEvent AudioUploadProgress(Me, New System.ComponentModel.ProgressChangedEventArgs((e.TransferredBytes / e.TotalBytes) * 100, Nothing))
        End If
      End Sub)

    RaiseEvent UIMessage(Me, New MessageEventArgs(String.Format("Uploading {0}...", DestFileName)))

    Append("Creating new Transfer Utility", DebugMode.Normal, DebugIndent.None)
    request = New TransferUtilityUploadRequest With {
      .BucketName = AWSBucketName,
      .FilePath = localFilePath,
      .CannedACL = S3CannedACL.PublicRead
    }

    AddHandler request.UploadProgressEvent, handler

    Try

      ' Copying under the destination name lets the key come from the file name. The copy
      ' overwrites any earlier file of that name and is recorded in _TempFiles.
      Dim destfname As String = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, DestFileName)
      My.Computer.FileSystem.CopyFile(localFilePath, destfname, True)
      localFilePath = destfname
      _TempFiles.Add(destfname)

      Using utility = New TransferUtility(AWSAccessKey, AWSSecretKey, _AWSRegionEndpoint)

        Dim fileinfo As FileInfo = New FileInfo(localFilePath)
        request.Key = fileinfo.Name
        Await utility.UploadAsync(request)

      End Using
    Catch ex As Exception
      AppendException(___BRDebug.DebugMode, ex)
      ReportError("uploading files", ex, False)
      RaiseEvent UIMessage(Me, New MessageEventArgs("Error Uploading " & Path.GetFileName(localFilePath) & ":" & ex.Message))
    Finally
      ' The handler captures isImage and Me, so it is detached once the upload ends or fails.
      RemoveHandler request.UploadProgressEvent, handler
    End Try
    ExitMethod()

  End Function

#End Region

  Public Sub New()
    ' Nothing to do
  End Sub

  ''' <summary>
  ''' Keeps every ;-separated part except those beginning with datatypecompatibility= or provider=
  ''' (in any case), appending each to _ConnStr followed by a semicolon. For example,
  ''' Provider=SQLOLEDB;Data Source=srv;Integrated Security=SSPI adds Data Source=srv;Integrated
  ''' Security=SSPI;.
  ''' </summary>
  Public Property ConnectionString As String
    Get
      Return _ConnStr
    End Get
    Set(value As String)
      Dim s() As String
      s = Split(value, ";")
      For i As Integer = 0 To s.GetUpperBound(0)
        If Not s(i).ToLower.StartsWith("datatypecompatibility=") AndAlso Not s(i).ToLower.StartsWith("provider=") Then
          _ConnStr &= s(i) & ";"
        End If
      Next
    End Set
  End Property

  Public Property Database As String
    Get
      Return _Database
    End Get
    Set(value As String)
      _Database = value
    End Set
  End Property

  ''' <summary>
  ''' Stored inside _StoryParams. ReadNewsStory carries it over when it resets the story, so it may
  ''' be set before or after reading.
  ''' </summary>
  Public Property CategoryID As Integer
    Get
      Return _StoryParams.Category
    End Get
    Set(value As Integer)
      _StoryParams.Category = value
    End Set
  End Property

  Public Property DataLocation As String
    Get
      Return _DataLocation
    End Get
    Set(value As String)
      _DataLocation = value
    End Set
  End Property

  ''' <summary>
  ''' Stored as UShort; CUShort throws OverflowException for a value below 0 or above 65535.
  ''' </summary>
  Public Property AudioBitRate() As Integer
    Get
      Return _AudioBitRate
    End Get
    Set(ByVal value As Integer)
      _AudioBitRate = CUShort(value)
    End Set
  End Property

  ''' <summary>
  ''' Stored as UShort, so the same 0 to 65535 range applies as for AudioBitRate.
  ''' </summary>
  Public Property AudioFrequency() As Integer
    Get
      Return _AudioFrequency
    End Get
    Set(ByVal value As Integer)
      _AudioFrequency = CUShort(value)
    End Set
  End Property

  ''' <summary>
  ''' Also picks the extension used for the temp and destination audio names.
  ''' </summary>
  Public Property AudioFormat() As LanmeDex.FormatTypeConstants
    Get
      Return _AudioFormat
    End Get
    Set(ByVal value As LanmeDex.FormatTypeConstants)
      _AudioFormat = value
    End Set
  End Property

End Class
End Namespace
