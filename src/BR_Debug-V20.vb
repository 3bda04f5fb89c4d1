' Writes timestamped, indented diagnostic lines to one log file per day, gated by a shared debug
' level. InitDebug runs its body once: it settles the level from a forced value, command-line
' switches or a machine registry value, builds the log path from a base folder, the process name
' and the assembly name, and writes a startup header. Append is the single writer that every other
' logging call funnels into. EnterMethod and ExitMethod raise and lower a shared indent level,
' while AppendException and ReportError format their text first. Cleanup deletes old .log files
' under the base folder, which is only set when debugging was on during initialisation.
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Text

''' <summary>
''' Tells Append how to move the shared indent level: Outdent lowers it before the line is written
''' and Indent raises it after, so an entry line and its matching exit line sit at the same depth.
''' </summary>
Enum DebugIndent
    None
    Indent
    Outdent
    ResetIndent
End Enum

''' <summary>
''' The levels are ordered so that a message is written when its level is at most the current mode.
''' Off at 0 suppresses everything, and a Maximum message appears only when the mode is Maximum.
''' </summary>
Public Enum DebugMode
    Off = 0
    Normal = 5
    Maximum = 10
End Enum

''' <summary>
''' All state is shared, so one configuration and one indent counter serve every thread in the
''' process.
''' </summary>
Friend Class ___BRDebug

    ''' <summary>
    ''' These prefixes mark method entry and exit lines so the two can be paired when reading a log.
    ''' </summary>
    Friend Const ENTER_PREFIX As String = "=> "
    Friend Const EXIT_PREFIX As String = "<= "

    Private Const INDENT_SIZE As Integer = 4
    Private Const MAX_INDENT_LEVEL As Integer = 25 'max of 100 chars indentation
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3

    ''' <summary>
    ''' Declared as Long so Interlocked can update it; concurrent callers all move this one counter.
    ''' </summary>
    Private Shared _IndentLevel As Long = 0L

    Private Shared _DebugEnabled As Boolean = False
    Private Shared _DebugMode As DebugMode = DebugMode.Off
    ''' <summary>
    ''' Grows during InitDebug from the base folder to the process folder to the assembly name.
    ''' Append then adds the suffix and the date to a copy of it for each file name.
    ''' </summary>
    Private Shared _FilePath As New System.Text.StringBuilder("")
    ''' <summary>
    ''' Stays empty unless debugging was on during InitDebug, which leaves Cleanup with nothing to
    ''' scan.
    ''' </summary>
    Private Shared _BasePath As String = ""
    ''' <summary>
    ''' Together these two flags make InitDebug run its body once; a call made while it is in
    ''' progress, or after it has finished, does nothing.
    ''' </summary>
    Private Shared _Initialising As Boolean = False
    Private Shared _Initialised As Boolean = False
    Private Shared _CommandLineArgs As New List(Of String)
    Private Shared _CustomFilePart As String = ""
    ''' <summary>
    ''' Serialises file appends between threads.
    ''' </summary>
    Private Shared _DebugLockObject As New Object

    Public Shared Property DebugMode() As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(ByVal value As DebugMode)
            _DebugMode = value
            ' Keeps the enabled flag in step with the mode so that the hot paths can test a single
            ' Boolean.
            _DebugEnabled = _DebugMode <> DebugMode.Off
        End Set
    End Property

    Public Shared ReadOnly Property DebugEnabled() As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    'DO NOT USE THIS, IS WRONG, ONLY FOR SUPPORT OF OLD CODE
    <Obsolete("Use DebugFilesBasePath instead")>
    Public Shared ReadOnly Property DebugPath() As String
        Get
            Return Path.Combine(_FilePath.ToString(), Path.DirectorySeparatorChar)
        End Get
    End Property

    Public Shared ReadOnly Property DebugFilesBasePath() As String
        Get
            Return _BasePath
        End Get
    End Property

    Public Shared Sub WaitForDebugger()
    End Sub

    ''' <summary>
    ''' Shorthand overloads with no forced level, so command-line switches and then the registry
    ''' decide the mode.
    ''' </summary>
    Public Shared Sub InitDebug(ByRef commandLineArgs As List(Of String))
        InitDebug("", commandLineArgs, DebugMode.Off)
    End Sub

    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String))
        InitDebug(customFilePart, commandLineArgs, DebugMode.Off)
    End Sub

    ''' <summary>
    ''' Pass a value for forceDebugMode to OVERRIDE the saved debug in the launcher of whatever application runs in
    ''' </summary>
    ''' <param name="commandLineArgs"></param>
    ''' <param name="forceDebugMode"></param>
    ''' <remarks>Team will need to agree a policy for who will ever call this with a value override, as may cause debugs to be turned on/off unexpectedly</remarks>
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), ByVal forceDebugMode As DebugMode)

        Dim debugOff As Boolean
        Dim debugLevelInRegistry As DebugMode
        Dim debugFilePath As String
        If Not _Initialised AndAlso Not _Initialising Then

            _Initialising = True

            _CommandLineArgs = commandLineArgs
            _CustomFilePart = customFilePart

            ' A forced level skips both the switch scan and the registry. Otherwise DEBUGOFF wins
            ' over DEBUG and DEBUGMAX, and the registry is read only when no switch was given.
            ' With none of these, the mode is left as it was.
            debugOff = False

            If forceDebugMode = DebugMode.Off And _CommandLineArgs IsNot Nothing Then
                For Each argx As String In _CommandLineArgs
                    ' Switches match case-insensitively, with or without a leading slash; if both
                    ' DEBUG and DEBUGMAX appear, the later one wins.
                    Select Case argx.ToUpper()
                        Case "DEBUG", "/DEBUG"
                            forceDebugMode = DebugMode.Normal
                        Case "DEBUGMAX", "/DEBUGMAX"
                            forceDebugMode = DebugMode.Maximum
                        Case "DEBUGOFF", "/DEBUGOFF"
                            debugOff = True
                    End Select
                Next
            End If

            If debugOff Then
                DebugMode = DebugMode.Off
            ElseIf forceDebugMode <> DebugMode.Off Then
                DebugMode = forceDebugMode
            End If

            debugFilePath = String.Empty
            Try
                ' Any exception while reading the key is swallowed, which leaves the mode as set
                ' above and may leave the folder path empty.
                Using debugKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio")
                    If debugKey IsNot Nothing Then
                        If Not debugOff And forceDebugMode = DebugMode.Off Then 'only check registry if no dedicated command line opts
                            ' A stored 20 is clamped to Maximum, while a value such as 7 is kept
                            ' and behaves as above Normal but below Maximum.
                            debugLevelInRegistry = CType(debugKey.GetValue("DebugMode", DebugMode.Off), DebugMode)
                            If debugLevelInRegistry > DebugMode.Off Then
                                If debugLevelInRegistry > DebugMode.Maximum Then debugLevelInRegistry = DebugMode.Maximum
                                DebugMode = debugLevelInRegistry
                            End If
                        End If
                        ' The folder setting is read even when the level came from the command
                        ' line.
                        debugFilePath = debugKey.GetValue("DebugPath", "").ToString().Trim()
                    End If
                End Using
            Catch ex As Exception

            End Try

            ' Falls back to a DebugFiles folder on the Windows drive, so a WINDIR of C:\Windows
            ' gives C:\DebugFiles.
            If String.IsNullOrWhiteSpace(debugFilePath) Then debugFilePath = Environment.GetEnvironmentVariable("WINDIR").Substring(0, 2) & Path.DirectorySeparatorChar & "DebugFiles"
            ' The trailing separator is needed because the process name is appended directly to
            ' this path.
            If Not debugFilePath.EndsWith(Path.DirectorySeparatorChar) Then debugFilePath &= Path.DirectorySeparatorChar
            _FilePath.Append(debugFilePath)

            ' Everything below needs debugging on; when it is off, the base path stays empty and
            ' no header is written.
            If _DebugMode > DebugMode.Off Then
                Dim processName As String = ""
                Try
                    Using pro As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
                        Dim pname As String = pro.ProcessName
                        'we always wish to log debugs to a nonV host file
                        If pname > "" Then
                            Dim vshost As String = ".vshost"
                            ' A process named MyApp.vshost therefore logs into the MyApp folder,
                            ' the same one as MyApp itself.
                            If pname.EndsWith(vshost, StringComparison.InvariantCultureIgnoreCase) Then pname = pname.Remove(pname.Length - vshost.Length)
                            pname = SanitiseFilename(pname, "")
                        End If
                        processName = pname
                    End Using
                Catch ex As Exception
                End Try
                If Not String.IsNullOrWhiteSpace(processName) Then _FilePath.Append(processName & Path.DirectorySeparatorChar)
                ' The base path is the process folder, and Cleanup scans it and everything below
                ' it.
                _BasePath = _FilePath.ToString()
                If Not Directory.Exists(_BasePath) Then
                    ' Create the directory if it doesn't exist
                    Try
                        Directory.CreateDirectory(_BasePath)
                    Catch ex As Exception
                        ' If the folder cannot be created, debugging is switched off, so the
                        ' header write below and every later Append call are skipped.
                        DebugMode = DebugMode.Off
                        'no point logging this issue in a debug file!
                    End Try
                End If

                Dim appName As String = String.Empty
                If String.IsNullOrWhiteSpace(appName) Then
                    Try
                        ' GetExecutingAssembly returns the assembly containing this class, and its
                        ' name becomes the file name stem.
                        appName = Assembly.GetExecutingAssembly().GetName().Name
                    Catch ex As Exception
                    End Try
                End If
                If String.IsNullOrWhiteSpace(appName) Then appName = "UnknownApplication"
                _FilePath.Append(appName)

                _DebugLockObject = New Object()

                'at this point we can start writing to debug files
                Dim sb As New StringBuilder("Startup: Debug initialised ")
                ' The header line lists the command-line arguments, each followed by a space, with
                ' the machine name and OS version on the following lines.
                If _CommandLineArgs IsNot Nothing Then
                    For Each cla As String In _CommandLineArgs
                        sb.Append(String.Format("{0} ", cla))
                    Next
                End If
                sb.AppendLine()
                sb.AppendLine(String.Format("Computer:{0}", Environment.MachineName))
                sb.AppendLine(String.Format("OS Version:{0}", Environment.OSVersion.ToString()))

                ' Written at Normal with no indent change; Append adds the timestamp and the
                ' date-stamped file name.
                Append(sb.ToString(), , DebugIndent.None)
            End If

            _Initialised = True
            _Initialising = False

        End If

    End Sub

    ''' <summary>
    ''' Calls Cleanup using ExpireDebugsAfterDays from registry, otherwise 10 days
    ''' </summary>
    Public Shared Sub Cleanup()
        ' If the key is absent, the call on it throws and is caught, so 10 days is used. A stored
        ' value is converted to Integer implicitly.
        Dim days As Integer = 10
        Try
            Using debugKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio", False)
                days = debugKey.GetValue("ExpireDebugsAfterDays", days)
            End Using
        Catch ex As Exception

        End Try
        Cleanup(TimeSpan.FromDays(days))
    End Sub

    Public Shared Sub Cleanup(ByVal maxDebugFileAge As TimeSpan)
        ' Does nothing until InitDebug has run with debugging on, because only then is the base
        ' path set.
        If Not String.IsNullOrWhiteSpace(DebugFilesBasePath) Then
            Try
                ' Searches subfolders too, so files with any custom suffix anywhere under the
                ' process folder are aged.
                Dim fileList As String() = Directory.GetFiles(DebugFilesBasePath, "*.log", SearchOption.AllDirectories)
                For Each f As String In fileList
                    Try
                        Dim fi As New FileInfo(f)
                        ' Age is judged by the last write time in UTC. With 10 days, a file last
                        ' written 12 days ago is deleted and one written 3 days ago is kept; a
                        ' failed delete only skips that file.
                        If fi.LastWriteTimeUtc + maxDebugFileAge < Now.ToUniversalTime Then
                            File.Delete(f)
                            Threading.Thread.Sleep(10)
                        End If
                    Catch fileEx As Exception
                        'file perhaps in use
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Appends an exception to debug file
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <param name="ex"></param>
    ''' <remarks></remarks>
    Public Shared Sub AppendException(ByVal mode As DebugMode, ByRef ex As Exception)
        Dim innerLevel As Integer = 1
        ' The entry is written only when its level is at or below the current mode, so a Maximum
        ' entry is dropped while the mode is Normal.
        If _DebugEnabled And _DebugMode <> DebugMode.Off AndAlso mode <= _DebugMode AndAlso ex IsNot Nothing Then
            ' The message and the stack trace are each followed by a newline, and every inner
            ' exception is added in the same shape.
            Dim sb As New System.Text.StringBuilder(String.Format("EXCEPTION: {0}{1}{2}{1}", ex.Message, System.Environment.NewLine, ex.StackTrace))
            Dim inEx As Exception = ex.InnerException
            Do While inEx IsNot Nothing
                sb.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}", innerLevel, inEx.Message, System.Environment.NewLine, inEx.StackTrace))
                inEx = inEx.InnerException
                innerLevel += 1
                ' innerLevel starts at 1 and becomes 4 after the third inner exception, so at most
                ' three levels, numbered 1 to 3, are written.
                If innerLevel > EXCEPTION_DIG_LEVEL Then Exit Do
            Loop
            Append(sb.ToString(), mode, DebugIndent.None)
        End If
    End Sub

    ''' <summary>
    ''' Formats the message with the arguments and adds it to the debug file
    ''' </summary>
    Public Shared Sub AppendFormat(ByVal mode As DebugMode, ByRef message As String, ByVal ParamArray args() As Object)
        ' The arguments go through String.Format, so a message containing literal braces must
        ' double them or Format throws.
        Append(String.Format(message, args), mode, DebugIndent.None)
    End Sub

    ''' <summary>
    ''' Primary procedure for adding content to a debug file
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="indent">Defaults to none, the state uses if there is an invocation error when that default is not suitable</param>
    ''' <remarks></remarks>
    Public Shared Sub Append(ByRef message As String, Optional ByVal mode As DebugMode = DebugMode.Normal, Optional ByVal indent As DebugIndent = DebugIndent.None)
        ' Indent changes below happen only for lines that pass this filter, so a filtered entry
        ' line does not move the depth.
        If _DebugEnabled And _DebugMode <> DebugMode.Off AndAlso mode <= _DebugMode Then
            Select Case indent
                Case DebugIndent.Outdent
                    ' Decrementing first and undoing a drop below zero keeps two threads that
                    ' outdent at level 1 from both passing a check and leaving the level negative.
                    If Interlocked.Decrement(_IndentLevel) < 0 Then Interlocked.Increment(_IndentLevel)
                ' ResetIndent zeroes the level before writing, so this line starts at the left
                ' margin.
                Case DebugIndent.ResetIndent
                    Interlocked.Exchange(_IndentLevel, 0)
                ' Indent is applied only after the line is written, further down.
                Case DebugIndent.None, DebugIndent.Indent
            End Select
            ' The level is read once, so the whole line uses a single depth even if another thread
            ' changes it meanwhile.
            Dim nIndent As Integer = _IndentLevel
            If nIndent < 0 Then nIndent = 0
            Dim tNow As DateTime = DateTime.Now
            ' Each line starts with the local time to the millisecond, then the optional memory
            ' columns, the thread id, the indentation and the message.
            Dim sb As New System.Text.StringBuilder(tNow.ToString("HH:mm:ss.fff"))
            Using pro As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
                With sb
                    ' At Maximum, the working set and paged memory are right-aligned to 10
                    ' characters, and the thread count is zero-padded to 3 digits.
                    If _DebugMode >= DebugMode.Maximum Then
                        .Append(" ") : .Append(pro.WorkingSet64.ToString().PadLeft(10))
                        .Append(" ") : .Append(pro.PagedMemorySize64.ToString().PadLeft(10))
                        .Append(" ") : .Append(pro.Threads.Count.ToString().PadLeft(3, "0"))
                    End If
                    ' The thread id is zero-padded to four digits (7 becomes 0007) so that lines
                    ' from different threads can be told apart.
                    .Append(" ") : .Append(Threading.Thread.CurrentThread.ManagedThreadId.ToString().PadLeft(4, "0"))
                    ' Four spaces per level, so level 3 gives 12 spaces.
                    .Append(" ") : .Append(Space(nIndent * INDENT_SIZE))
                    .Append(message) : .Append(Environment.NewLine)
                End With
            End Using

            ' Gives names such as C:\DebugFiles\Proc\Asm.Part.yyyyMMdd.log, with the .Part segment
            ' present only when a custom file part was given.
            Dim fileName As New System.Text.StringBuilder(_FilePath.ToString())
            With fileName
                If _CustomFilePart.Trim().Length > 0 Then
                    .Append(".") : .Append(_CustomFilePart)
                End If
                ' The date part uses local time, so a new file starts each calendar day.
                .Append(".") : .Append(DateTime.Now.ToString("yyyyMMdd")).Append(".log")
            End With

            Try
                SyncLock _DebugLockObject
                    'otherwise adding three accounts to be debugged makes the debug unusable
                    IO.File.AppendAllText(fileName.ToString(), sb.ToString())
                End SyncLock
            Catch dirEx As DirectoryNotFoundException
                'log path not found so try creating it
                'occurrences of this, are as a result of code being ported to new servers and new path setup correctly
                Try
                    ' Writes once more after creating the missing folder; if the folder already
                    ' exists or cannot be created, the line is dropped.
                    Dim dirPath As String = IO.Path.GetDirectoryName(fileName.ToString())
                    If Not IO.Directory.Exists(dirPath) Then
                        ' Create the directory
                        Try
                            IO.Directory.CreateDirectory(dirPath)
                            SyncLock _DebugLockObject
                                'otherwise adding three accounts to be debugged makes the debug unusable
                                IO.File.AppendAllText(fileName.ToString(), sb.ToString())
                            End SyncLock
                        Catch ex As Exception
                            'can't do anything about this
                        End Try
                    End If
                Catch ex As Exception
                    'do nothing here
                End Try
            Catch ex As Exception
            End Try

            ' Raising the level after the write leaves the entry line at the caller's depth and
            ' pushes the lines that follow one step in.
            If indent = DebugIndent.Indent Then Interlocked.Increment(_IndentLevel)

            ' After the 26th nested indent the level drops back to zero instead of growing
            ' further.
            If _IndentLevel > MAX_INDENT_LEVEL Then
                'error or something, have bust the max indentation, so reset it
                Interlocked.Exchange(_IndentLevel, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs entry to the calling method
    ''' </summary>
    Public Shared Sub EnterMethod()
        If _DebugEnabled Then
            ' Frame 1 is the method that called EnterMethod; its reflected type and name form the
            ' line, for example => Order.Save.
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = ENTER_PREFIX & mi.ReflectedType.Name & "." & mi.Name
            ' Uses the default Normal level and leaves the level filtering to Append.
            Append(msg, , DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub EnterMethod(ByVal mode As DebugMode)
        ' Checks the level here as well, so the stack walk is skipped when the line would be
        ' filtered out anyway.
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = ENTER_PREFIX & mi.ReflectedType.Name & "." & mi.Name
            Append(msg, mode, DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        If _DebugEnabled Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            ' appendMessage follows the method name after one space.
            Dim msg As String = ENTER_PREFIX & mi.ReflectedType.Name & "." & mi.Name & " " & appendMessage
            Append(msg, , DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub EnterMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = ENTER_PREFIX & mi.ReflectedType.Name & "." & mi.Name & " " & appendMessage
            Append(msg, mode, DebugIndent.Indent)
        End If
    End Sub

    Public Shared Sub ExitMethod()
        If _DebugEnabled Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = EXIT_PREFIX & mi.ReflectedType.Name & "." & mi.Name
            ' Outdents before writing, so the exit line lands at the same depth as its matching
            ' entry line.
            Append(msg, , DebugIndent.Outdent)
        End If
    End Sub

    Public Shared Sub ExitMethod(ByVal mode As DebugMode)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = EXIT_PREFIX & mi.ReflectedType.Name & "." & mi.Name
            Append(msg, mode, DebugIndent.Outdent)
        End If
    End Sub

    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        If _DebugEnabled Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = EXIT_PREFIX & mi.ReflectedType.Name & "." & mi.Name & " " & appendMessage
            Append(msg, , DebugIndent.Outdent)
        End If
    End Sub

    Public Shared Sub ExitMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso _DebugMode >= mode Then
            Dim mi As MethodBase = New StackTrace().GetFrame(1).GetMethod()
            Dim msg As String = EXIT_PREFIX & mi.ReflectedType.Name & "." & mi.Name & " " & appendMessage
            Append(msg, mode, DebugIndent.Outdent)
        End If
    End Sub

    ''' <summary>
    ''' Returns the user display message and logs the debug information
    ''' </summary>
    ''' <param name="prompt">A user error display message that reflects the actions the user is taking in the current module</param>
    ''' <param name="ex">The optional exception generated within the code where reported</param>
    ''' <returns>A user display string to show to the the end user, corresponding to the current action taken</returns>
    ''' <remarks>Paramater order reversed so we can have no window owner in common case of no parent window</remarks>
    Public Shared Function ReportError(ByVal prompt As String, Optional ByVal ex As Exception = Nothing, Optional ByVal silentMode As Boolean = False) As String
        ' Delegates with no owner window.
        Return ReportError(Nothing, prompt, ex, silentMode)
    End Function

    Public Shared Function ReportError(ByVal ownerWindow As Object, ByVal prompt As String, ByVal ex As Exception, Optional ByVal silentMode As Boolean = False) As String
        Dim description As String
        ' Only the exception's message is used here; unlike AppendException, no stack trace is
        ' logged.
        If ex IsNot Nothing Then
            description = ex.Message
            Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
        Else
            Return ReportErrorInternal(ownerWindow, prompt, "", silentMode)
        End If
    End Function

    Public Shared Function ReportError(ByVal ownerWindow As Object, ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String
        Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
    End Function

    Public Shared Function ReportError(ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    <Obsolete("ReportError2 is deprecated, use overload of ReportError instead")>
    Public Shared Function ReportError2(ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    Private Shared Function ReportErrorInternal(ByVal ownerWindow As Object, ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String
        Dim errorMessage As String
        ' Both texts are trimmed, and a blank description selects the short form.
        prompt = prompt.Trim()
        description = description.Trim()

        If description > "" Then
            ' For example, a prompt of saving file with the description Access denied gives the
            ' prompt text followed by two line feeds and "Access denied" in quotes.
            errorMessage = String.Format("There was a problem {0} and the error's description was reported as : {1}{1}""{2}""", prompt, vbLf, description)
        Else
            errorMessage = "There was a problem " & prompt
        End If
        ' Logged at Normal; the message is returned whether or not debugging is on.
        Append(errorMessage)

        Return errorMessage
    End Function

    ''' <summary>
    ''' Make filename safe for writing to file
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="replacementChar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SanitiseFilename(ByVal filename As String, Optional ByVal replacementChar As String = "") As String
        Try
            ' Removes every character that is not whitespace, a word character, a dot, @ or a
            ' hyphen, so my:app|x becomes myappx with the default empty replacement.
            Return System.Text.RegularExpressions.Regex.Replace(filename, "[^\s\w\.@-]", replacementChar)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Call at application termination
    ''' </summary>
    ''' <returns></returns>
    Public Shared Async Function CleanupAsync() As Task
        ' Runs the registry-driven Cleanup on a thread pool thread so callers can await it without
        ' blocking.
        Await Task.Run(AddressOf Cleanup)
    End Function

    Public Shared Async Function CleanupAsync(ByVal maxDebugFileAge As TimeSpan) As Task
        Await Task.Run(Sub() Cleanup(maxDebugFileAge))
    End Function

End Class
