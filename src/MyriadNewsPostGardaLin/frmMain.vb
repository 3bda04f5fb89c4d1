' Publishes one news story from a desktop form. Command-line switches name the profile, story,
' database and an optional audio file. The profile's registry key supplies a data folder and a SQL
' connection string, and an INI file in that folder supplies categories, defaults and remote
' settings. Load validates the switches, fills the category, date and time controls, and exits the
' application when a required value is missing. The send button checks the category and date
' range, copies the INI settings onto the shared GardaLinNewsEndpoint, reads the story, attaches
' audio and runs Send on a worker thread, while endpoint events report progress back to the form.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Namespace MyriadNewsPostGardaLin
''' <summary>
''' Reads the story, profile and database from the command line, finds the INI file through the
''' Myriad registry profile, and publishes the story through GardaLinNewsEndpoint.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Resolved against the News folder built in Load; GetINISetting reopens this file on every
    ''' call.
    ''' </summary>
    Const INI_FILE As String = "CMSPublish.ini"

    ''' <summary>
    ''' True only while cmdSend_Click is publishing; FormClosing checks it so neither the Cancel
    ''' button nor the window close box can shut the form while Send is still running.
    ''' </summary>
    Dim _IsBusy As Boolean
    ''' <summary>
    ''' These four are filled from the /PROFILE=, /STORYID=, /DATABASE= and /AUDIO= switches; an
    ''' empty string means the switch was absent.
    ''' </summary>
    Dim _PsqProfileName As String = ""
    Dim _StoryId As String = ""
    Dim _Database As String = ""
    Dim _AudioIn As String = ""
    ''' <summary>
    ''' Registry Data folder with "News\" appended; the INI file lives here and the endpoint
    ''' receives it as DataLocation.
    ''' </summary>
    Dim _MyriadDataLocation As String = ""
    Dim _Connect As String = ""
    ''' <summary>
    ''' WithEvents wires the Handles clauses below to this one instance, which is reused on every
    ''' send, so a property not assigned on a later click keeps the value from the earlier one.
    ''' </summary>
    Dim WithEvents _Endpoint As New GardaLinNewsEndpoint

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Cancelling here blocks every close path during a publish, not just the Cancel button.
        If _IsBusy Then e.Cancel = True

    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' A copy of the arguments with the first exact "/DEBUG" entry removed is handed to
        ' InitDebug; other casings stay in the list.
        Dim debugArgs = New List(Of String)(Environment.GetCommandLineArgs)
        debugArgs.Remove("/DEBUG")
        InitDebug("Myriad News Post GardaLin", debugArgs)

        Dim cp As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        Dim DatabaseOK As Boolean = False
        Dim StoryIdOK As Boolean = False
        Dim ProfileOK As Boolean = False

        Dim p As String = ""

        txtInfo.Text &= vbNewLine
        For Each s As String In cp
            ' The prefix match ignores case but the value keeps it, and only the first "=" splits,
            ' so "/Database=a=b" gives "a=b".
            If s.ToUpper.StartsWith("/PROFILE=") Then
                _PsqProfileName = s.Substring(s.IndexOf("=") + 1)
            ElseIf s.ToUpper.StartsWith("/STORYID=") Then
                _StoryId = s.Substring(s.IndexOf("=") + 1)
            ElseIf s.ToUpper.StartsWith("/DATABASE=") Then
                _Database = s.Substring(s.IndexOf("=") + 1)
            ElseIf s.ToUpper.StartsWith("/AUDIO=") Then
                _AudioIn = s.Substring(s.IndexOf("=") + 1)
                _AudioIn = _AudioIn.Replace("""", "")
            End If
            ' Collects every argument, recognised or not, separated by spaces for the EnterMethod
            ' log entry.
            p &= s & " "
        Next

        ' Quotes are removed anywhere in the value, so "/PROFILE=\"Main\"" yields Main.
        _PsqProfileName = _PsqProfileName.Replace("""", "")
        _StoryId = _StoryId.Replace("""", "")
        _Database = _Database.Replace("""", "")
        _AudioIn = _AudioIn.Replace("""", "")

        EnterMethod(p)
        ' The story ID must be numeric and the profile and database must be non-empty; the audio
        ' path is optional.
        StoryIdOK = IsNumeric(_StoryId)
        ProfileOK = _PsqProfileName.Length > 0
        DatabaseOK = _Database.Length > 0
        If Not DatabaseOK Or Not ProfileOK Or Not StoryIdOK Then
            ExitMethod("Closing application, missing Database (" & _Database & "), Profile (" & _PsqProfileName & ") or Story ID(" & _StoryId & ")")
            ' Exit Sub after Application.Exit stops the rest of Load from running against missing
            ' values.
            Application.Exit()
            Exit Sub
        End If

        '' Get the Folder path from the Registry
        Dim MyriadLocationsKey As String = "SOFTWARE\PSquared\Myriad v3\Profiles\" & _PsqProfileName & "\FileLocations"
        ' The profile name forms part of the key path under LocalMachine; a profile with no
        ' FileLocations key ends the application.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(MyriadLocationsKey)
        If key Is Nothing Then
            '' Myriad doesn't seemed to be Installed
            ExitMethod("Closing application - File Locations not found")
            Application.Exit()
            Exit Sub
        End If

        _MyriadDataLocation = key.GetValue("Data")
        ' For example a Data value of "D:\Data" becomes "D:\Data\News\", and "D:\Data\" gets no
        ' second backslash.
        If Not _MyriadDataLocation.EndsWith("\") Then _MyriadDataLocation &= "\"
        _MyriadDataLocation &= "News\"

        _Connect = key.GetValue("SQLServerConnection")

        Append("Reading categories", DebugMode.Normal, DebugIndent.None)

        Dim ini As New INIFile(_MyriadDataLocation & INI_FILE)
        Dim categoryLines() As String = ini.ReadSection("CMSCATEGORIES")
        Dim categoryItems As New Collection(Of ComboItem)

        ' In case of failure reading the category list we ignore any errors (On error resume next)
        On Error Resume Next
        Append("Reading categories", DebugMode.Normal, DebugIndent.None)

        ' The placeholder at index 0 carries value -1, which cmdSend_Click rejects as "no category
        ' chosen".
        categoryItems.Add(New ComboItem("<Select Category>", -1))
        For i As Integer = 0 To categoryLines.GetUpperBound(0)
            If categoryLines(i).Contains("=") Then
                ' A line "Sport=12" gives display text "Sport" and value "12"; lines without "="
                ' are skipped.
                categoryItems.Add(New ComboItem(categoryLines(i).Substring(0, categoryLines(i).IndexOf("=")),
                                                 categoryLines(i).Substring(categoryLines(i).IndexOf("=") + 1)))
            End If
        Next

        ' The ComboBox binds to the collection and shows its Name while SelectedValue returns its
        ' Value.
        cboCategory.DataSource = categoryItems
        cboCategory.DisplayMember = "Name"
        cboCategory.ValueMember = "Value"

        On Error GoTo 0

        cboCategory.SelectedIndex = 0

        ' Val returns 0 for a missing or non-numeric setting, leaving the box unchecked.
        chkStartDate.Checked = Val(GetINISetting("Defaults", "StartDateEnabled")) <> 0
        ' Setting Checked to the value it already has raises no CheckedChanged, so the handler is
        ' called directly to sync the enabled state of the date controls.
        chkStartDate_CheckedChanged(Me, EventArgs.Empty)
        chkEndDate.Checked = Val(GetINISetting("Defaults", "EndDateEnabled")) <> 0
        chkEndDate_CheckedChanged(Me, EventArgs.Empty)

        Dim Offset As Integer
        ' An offset of 3 puts the start date three days from now at the current time of day; zero,
        ' negative or non-numeric offsets use now.
        Offset = Val(GetINISetting("Defaults", "StartDateOffset"))
        If Offset > 0 Then
            dtStartDate.Value = DateAdd(DateInterval.Day, Offset, Now)
        Else
            dtStartDate.Value = Now
        End If

        Offset = Val(GetINISetting("Defaults", "EndDateOffset"))
        If Offset > 0 Then
            dtEndDate.Value = DateAdd(DateInterval.Day, Offset, Now)
        Else
            dtEndDate.Value = Now
        End If

        ' Items are added in order, so SelectedIndex equals the hour or minute; cmdSend_Click
        ' builds the dates from SelectedIndex rather than the item text.
        For Hour As Integer = 0 To 23
            cboStartHour.Items.Add(Hour.ToString("D2"))
            cboEndHour.Items.Add(Hour.ToString("D2"))
        Next
        cboStartHour.SelectedIndex = 0
        cboEndHour.SelectedIndex = 0

        For Min As Integer = 0 To 59
            cboStartMin.Items.Add(Min.ToString("D2"))
            cboEndMin.Items.Add(Min.ToString("D2"))
        Next
        cboStartMin.SelectedIndex = 0
        cboEndMin.SelectedIndex = 0

        ExitMethod()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Reopens the INI on each call and returns "" when the section or key is absent.
    ''' </summary>
    Private Function GetINISetting(ByRef SectionName As String, ByRef SettingName As String) As String
        Dim f As New INIFile(_MyriadDataLocation & INI_FILE)
        Return f.ReadString(SectionName, SettingName, "")
    End Function


    Private Sub SetMessage(ByVal strMessage As String)
        ' Invoke runs the update on the UI thread, because endpoint events during Send arrive from
        ' the worker started by Task.Run; the caller waits until the text is appended and scrolled
        ' to the end.
        Me.Invoke(Sub()
                      Me.txtInfo.Text &= strMessage & "..." & vbNewLine
                      Me.txtInfo.SelectionStart = txtInfo.Text.Length
                      Me.txtInfo.ScrollToCaret()
                      Me.txtInfo.Refresh()
                  End Sub)
    End Sub


#Region "GardaLin Manipulation"

    Private Sub _Endpoint_AudioEncodingCompleted(sender As Object, e As EventArgs) Handles _Endpoint.AudioEncodingCompleted
        Me.Invoke(Sub()
                      Me.lblUploadAudio.Visible = False
                      Me.pbUploadAudio.Visible = False
                      Me.Refresh()
                  End Sub)
    End Sub

    Private Sub _Endpoint_AudioEncodingProgress(sender As Object, e As ProgressChangedEventArgs) Handles _Endpoint.AudioEncodingProgress
        Me.Invoke(Sub()
                      ' ProgressBar.Value throws when set outside Minimum..Maximum, so
                      ' out-of-range percentages are ignored instead.
                      If e.ProgressPercentage >= Me.pbUploadAudio.Minimum AndAlso _
                            e.ProgressPercentage <= Me.pbUploadAudio.Maximum Then
                          Me.pbUploadAudio.Value = e.ProgressPercentage
                          Me.pbUploadAudio.Refresh()
                      End If
                  End Sub)
    End Sub

    Private Sub _Endpoint_AudioEncodingStarted(sender As Object, e As EventArgs) Handles _Endpoint.AudioEncodingStarted
        Me.Invoke(Sub()
                      Me.lblUploadAudio.Text = "Encoding audio..."
                      Me.lblUploadAudio.Visible = True
                      ' Reset before showing so the bar does not start at a previous operation's
                      ' position.
                      Me.pbUploadAudio.Value = 0
                      Me.pbUploadAudio.Visible = True
                      Me.Refresh()
                  End Sub)
    End Sub

    Private Sub _Endpoint_AudioUploadCompleted(sender As Object, e As EventArgs) Handles _Endpoint.AudioUploadCompleted
        Me.Invoke(Sub()
                      Me.lblUploadAudio.Visible = False
                      Me.pbUploadAudio.Visible = False
                      Me.Refresh()
                  End Sub)
    End Sub

    Private Sub _Endpoint_AudioUploadProgress(sender As Object, e As ProgressChangedEventArgs) Handles _Endpoint.AudioUploadProgress
        Me.Invoke(Sub()
                      If e.ProgressPercentage >= Me.pbUploadAudio.Minimum AndAlso _
                                e.ProgressPercentage <= Me.pbUploadAudio.Maximum Then
                          Me.pbUploadAudio.Value = e.ProgressPercentage
                          ' Unlike the encoding handler, this also re-shows the bar on each
                          ' update.
                          Me.pbUploadAudio.Visible = True
                          Me.pbUploadAudio.Refresh()
                      End If
                  End Sub)
    End Sub

    Private Sub _Endpoint_AudioUploadStarted(sender As Object, e As EventArgs) Handles _Endpoint.AudioUploadStarted
        Me.Invoke(Sub()
                      Me.lblUploadAudio.Text = "Uploading audio..."
                      Me.lblUploadAudio.Visible = True
                      Me.pbUploadAudio.Value = 0
                      Me.pbUploadAudio.Visible = True
                      Me.Refresh()
                  End Sub)
    End Sub

    Private Sub _Endpoint_ImageUploadCompleted(sender As Object, e As EventArgs) Handles _Endpoint.ImageUploadCompleted
        Me.Invoke(Sub()
                      Me.lblUploadImage.Visible = False
                      Me.pbUploadImage.Visible = False
                      Me.Refresh()
                  End Sub)
    End Sub

    Private Sub _Endpoint_ImageUploadProgress(sender As Object, e As ProgressChangedEventArgs) Handles _Endpoint.ImageUploadProgress
        Me.Invoke(Sub()
                      If e.ProgressPercentage >= Me.pbUploadImage.Minimum AndAlso _
                          e.ProgressPercentage <= Me.pbUploadImage.Maximum Then
                          Me.pbUploadImage.Value = e.ProgressPercentage
                          Me.pbUploadImage.Refresh()
                      End If
                  End Sub)
    End Sub

    Private Sub _Endpoint_ImageUploadStarted(sender As Object, e As EventArgs) Handles _Endpoint.ImageUploadStarted
        Me.Invoke(Sub()
                      Me.lblUploadImage.Visible = True
                      Me.pbUploadImage.Value = 0
                      Me.pbUploadImage.Visible = True
                      Me.Refresh()
                  End Sub)
    End Sub

    ''' <summary>
    ''' Re-enables the buttons disabled in PublishingStarted; the busy flag and cursor are reset
    ''' separately in cmdSend_Click after the Await returns.
    ''' </summary>
    Private Sub _Endpoint_PublishingCompleted(sender As Object, e As EventArgs) Handles _Endpoint.PublishingCompleted
        Me.Invoke(Sub()
                      ' End of Publishing
                      Me.pbUploadAudio.Visible = False
                      Me.pbUploadImage.Visible = False
                      Me.cmdSend.Enabled = True
                      Me.cmdCancel.Enabled = True
                  End Sub)
    End Sub

    Private Sub _Endpoint_PublishingStarted(sender As Object, e As EventArgs) Handles _Endpoint.PublishingStarted
        Me.Invoke(Sub()
                      Me.cmdSend.Enabled = False
                      Me.cmdCancel.Enabled = False
                  End Sub)
    End Sub

    Private Sub _Endpoint_UIMessage(sender As Object, e As GardaLinNewsEndpoint.MessageEventArgs) Handles _Endpoint.UIMessage
        ' Forwards the endpoint's text into the form's log.
        SetMessage(e._Message)
    End Sub

#End Region
    Private Sub chkStartDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartDate.CheckedChanged
        ' Only toggles the controls; cmdSend_Click still builds StartDate from them but sends it
        ' only when the box is checked.
        dtStartDate.Enabled = chkStartDate.Checked
        lblStartTime.Enabled = chkStartDate.Checked
        cboStartHour.Enabled = chkStartDate.Checked
        cboStartMin.Enabled = chkStartDate.Checked
        lblStartColon.Enabled = chkStartDate.Checked
    End Sub

    Private Sub chkEndDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkEndDate.CheckedChanged
        dtEndDate.Enabled = chkEndDate.Checked
        lblEndTime.Enabled = chkEndDate.Checked
        cboEndHour.Enabled = chkEndDate.Checked
        cboEndMin.Enabled = chkEndDate.Checked
        lblEndColon.Enabled = chkEndDate.Checked
    End Sub

    Private Async Sub cmdSend_Click(sender As Object, e As EventArgs) Handles cmdSend.Click

        Dim StartDate As Date
        Dim EndDate As Date

        EnterMethod()

        ' -1 is the placeholder item added in Load.
        If cboCategory.SelectedValue = -1 Then
            MsgBox("Please select a category.", vbExclamation)
            cboCategory.Focus()
            ExitMethod()
            Exit Sub
        End If

        ' A picked day with hour index 14 and minute index 30 gives 14:30:00 local time on that
        ' day.
        StartDate = New Date(dtStartDate.Value.Year, dtStartDate.Value.Month, dtStartDate.Value.Day,
                             cboStartHour.SelectedIndex, cboStartMin.SelectedIndex, 0, 0, DateTimeKind.Local)

        EndDate = New Date(dtEndDate.Value.Year, dtEndDate.Value.Month, dtEndDate.Value.Day,
                           cboEndHour.SelectedIndex, cboEndMin.SelectedIndex, 0, 0, DateTimeKind.Local)

        ' Check start/end date availability
        If chkStartDate.Checked AndAlso chkEndDate.Checked Then
            ' Range checks run only when both dates are enabled; with either unchecked any
            ' combination is accepted.
            If EndDate.ToFileTime() = StartDate.ToFileTime() Then
                MsgBox("End Date and time is identical to Start Date and time.", vbExclamation)
                ExitMethod()
                Exit Sub
            ElseIf EndDate.ToFileTime() < StartDate.ToFileTime() Then
                MsgBox("End Date and time is before Start Date and time.", vbExclamation)
                ExitMethod()
                Exit Sub
            End If

            Dim Warning As Integer = Val(GetINISetting("Defaults", "LifespanWarning"))
            If Warning > 0 Then
                ' With LifespanWarning 30, start 10:00 and end 10:20, 10:30 is later than 10:20,
                ' so the user is asked whether to continue with a 20-minute story.
                If StartDate.AddMinutes(Warning).ToFileTime() > EndDate.ToFileTime() Then
                    If MsgBox($"Life time of Story is only {DateDiff(DateInterval.Minute, StartDate, EndDate)} minutes.{vbLf}{vbLf}Continue ?",
                              vbQuestion + vbYesNo) = MsgBoxResult.No Then
                        ExitMethod()
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' Clears the log from any previous send before new messages are appended.
        txtInfo.Text = ""
        SetMessage("Starting to publish")

        ' Set before the first Await so FormClosing sees it for the whole publish.
        _IsBusy = True
        Me.Cursor = Cursors.WaitCursor

        ' A second reference to the same instance, so the WithEvents handlers still fire for calls
        ' made through it.
        Dim m_Endpoint As GardaLinNewsEndpoint = _Endpoint

        m_Endpoint.SiteID = Val(GetINISetting("RemoteLocations", "WebID"))
        m_Endpoint.ConnectionString = _Connect
        m_Endpoint.Database = _Database
        m_Endpoint.DataLocation = _MyriadDataLocation
        m_Endpoint.CategoryID = cboCategory.SelectedValue

        m_Endpoint.TitleField = GetINISetting("FieldMappings", "TitleField")
        m_Endpoint.AbstractField = GetINISetting("FieldMappings", "AbstractField")
        m_Endpoint.BodyField = GetINISetting("FieldMappings", "BodyField")

        If m_Endpoint.TitleField.Trim.Length = 0 Then SetMessage("AppSetting TitleField not specified.")
        If m_Endpoint.AbstractField.Trim.Length = 0 Then SetMessage("AppSetting AbstractField not specified.")
        If m_Endpoint.BodyField.Trim.Length = 0 Then SetMessage("AppSetting BodyField not specified.")

        m_Endpoint.FtpImageUrl = GetINISetting("RemoteLocations", "FTPImageURL")
        m_Endpoint.FtpAudioUrl = GetINISetting("RemoteLocations", "FTPAudioURL")
        m_Endpoint.HttpUrl = GetINISetting("RemoteLocations", "WebURL")
        m_Endpoint.FTPUsername = GetINISetting("RemoteLocations", "FTPUsername")
        m_Endpoint.FTPPassword = GetINISetting("RemoteLocations", "FTPPassword")
        m_Endpoint.HTTPPassword = GetINISetting("RemoteLocations", "HTTPPassword")
        m_Endpoint.AWSBucketName = GetINISetting("RemoteLocations", "AWSBucket")
        m_Endpoint.AWSAccessKey = GetINISetting("RemoteLocations", "AWSAccessKey")
        m_Endpoint.AWSSecretKey = GetINISetting("RemoteLocations", "AWSSecretKey")

        ' A value other than FTP or AWS leaves DestinationType as it already was.
        Select Case GetINISetting("RemoteLocations", "DestinationType").ToUpper().Trim()
            Case "FTP" : m_Endpoint.DestinationType = GardaLinNewsEndpoint.DestinationTypeEnum.FTP
            Case "AWS" : m_Endpoint.DestinationType = GardaLinNewsEndpoint.DestinationTypeEnum.AWS
        End Select

        m_Endpoint.EncoderAuthor = GetINISetting("Audio", "EncoderAuthor")
        m_Endpoint.EncoderCopyright = GetINISetting("Audio", "EncoderCopyright")
        m_Endpoint.EncoderDescription = GetINISetting("Audio", "EncoderDescription")
        m_Endpoint.EncoderTitle = GetINISetting("Audio", "EncoderTitle")

        m_Endpoint.AudioBitRate = Val(GetINISetting("Audio", "Bitrate"))
        m_Endpoint.AudioFrequency = Val(GetINISetting("Audio", "Frequency"))

        If chkStartDate.Checked Then
            ' Sent as a UTC string; an empty string tells the endpoint there is no start date.
            m_Endpoint.StartDate = StartDate.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")
        Else
            m_Endpoint.StartDate = ""
        End If

        If chkEndDate.Checked Then
            m_Endpoint.EndDate = EndDate.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")
        Else
            m_Endpoint.EndDate = ""
        End If

        ' An unsupported format is only logged and publishing goes on with AudioFormat unchanged.
        Dim fmt As String = GetINISetting("Audio", "Format").Trim.ToUpper
        Select Case fmt
            Case "WAV" : m_Endpoint.AudioFormat = LanmeDex.FormatTypeConstants.WAV
            Case "MP3" : m_Endpoint.AudioFormat = LanmeDex.FormatTypeConstants.MP3
            Case Else
                SetMessage("Audio format " & fmt & " is not supported.")
        End Select
        Append("Reading news story", DebugMode.Normal, DebugIndent.None)

        ' Val then CInt rounds a numeric ID like "12.7" to 13.
        If m_Endpoint.ReadNewsStory(CInt(Val(_StoryId))) = GardaLinNewsEndpoint.StatusCode.Ok Then

            ' An empty path fails FileExists without a message; only a named but missing file is
            ' reported.
            If My.Computer.FileSystem.FileExists(_AudioIn) Then
                m_Endpoint.AddAudio(_AudioIn)
            Else
                If _AudioIn.Trim.Length > 0 Then SetMessage("Audio file (" & _AudioIn & ") not found.")
            End If

            ' Send runs off the UI thread so the form keeps repainting and handling events; after
            ' the Await the method resumes on the UI thread to reset the cursor and busy flag.
            Await Task.Run(Async Function()
                               Await m_Endpoint.Send()
                           End Function)
        Else
            SetMessage("Failed to read Story from database.")
        End If

        ' Clears only the local reference; _Endpoint keeps the instance for the next send.
        m_Endpoint = Nothing

        Me.Cursor = Cursors.Default
        ' Reached after Send finishes or after a failed story read, allowing the form to close
        ' again.
        _IsBusy = False

        ExitMethod()

    End Sub

End Class
End Namespace
