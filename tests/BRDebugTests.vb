Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' ___BRDebug's choice of mode and log file, its error text and its cleanup; each test starts
''' from an uninitialised ___BRDebug and the registry's DebugPath alone.
''' </summary>
Public Class BRDebugTests
    Implements IDisposable

    ''' <summary>
    ''' Both SetRegistry and Reset work under this key in HKLM. Reset deletes only DebugMode and
    ''' ExpireDebugsAfterDays, so any DebugPath already stored there carries over from one test to
    ''' the next.
    ''' </summary>
    Private Const DEBUG_KEY As String = "SOFTWARE\GaldeLio"

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so Reset runs both
    ''' before and after every test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reset()
    End Sub

    Private Shared Sub Reset()
        ' As when the class is first loaded: every field cleared, then its initializers run again.
        For Each field As FieldInfo In GetType(___BRDebug).GetFields(BindingFlags.NonPublic Or BindingFlags.Static)
            ' A Const field cannot be set and is skipped. Every other non-public static field goes
            ' back to its type's default: zero or False for value types (made by
            ' Activator.CreateInstance) and Nothing for references.
            If Not field.IsLiteral Then field.SetValue(Nothing, If(field.FieldType.IsValueType, Activator.CreateInstance(field.FieldType), Nothing))
        Next
        ' Calling the static constructor directly runs the field initializers again on a type that
        ' is already loaded. The runtime would otherwise run them only once per process.
        GetType(___BRDebug).TypeInitializer.Invoke(Nothing, Nothing)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(DEBUG_KEY)
            ' Passing False makes DeleteValue do nothing when the value is absent, so Reset also
            ' works on a clean registry.
            key.DeleteValue("DebugMode", False)
            key.DeleteValue("ExpireDebugsAfterDays", False)
        End Using
    End Sub

    Private Shared Sub SetRegistry(ByVal name As String, ByVal value As Integer)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(DEBUG_KEY)
            ' An Integer passed to SetValue is stored as a DWORD.
            key.SetValue(name, value)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLineSwitchBeatsTheRegistryAndDebugOffBeatsBoth()
        SetRegistry("DebugMode", 10)
        ' Both "debugmax" and "/DEBUG" are given, along with a registry mode, and the expected
        ' result is Normal.
        ___BRDebug.InitDebug("t", New List(Of String) From {"App.exe", "debugmax", "/DEBUG"})
        Assert.Equal(DebugMode.Normal, ___BRDebug.DebugMode)

        ' InitDebug has already set static state, and the registry value has to be written again
        ' because Reset deletes it.
        Reset()
        SetRegistry("DebugMode", 10)
        ' "DEBUGOFF" wins even though "DEBUGMAX" comes after it, and it also leaves the base path
        ' empty.
        ___BRDebug.InitDebug("t", New List(Of String) From {"App.exe", "DEBUGOFF", "DEBUGMAX"})
        Assert.Equal(DebugMode.Off, ___BRDebug.DebugMode)
        Assert.Equal("", ___BRDebug.DebugFilesBasePath)
    End Sub

    <Fact>
    Public Sub WithoutASwitchTheRegistryModeIsUsedUpToMaximum()
        ' A registry value of 25 is expected to be capped at Maximum.
        SetRegistry("DebugMode", 25)
        ___BRDebug.InitDebug("t", New List(Of String) From {"App.exe"})
        Assert.Equal(DebugMode.Maximum, ___BRDebug.DebugMode)
    End Sub

    <Fact>
    Public Sub LogFileIsUnderDebugPathByProcessApplicationPartAndDate()
        ___BRDebug.InitDebug("Part", New List(Of String) From {"App.exe", "DEBUG"})
        ___BRDebug.EnterMethod()
        ___BRDebug.ExitMethod("done")

        ' The base path is expected to end in "/", so that log names can be joined to it by plain
        ' concatenation, as the next line does.
        Assert.StartsWith(Path.Combine(RunFolder, "debug") & "/", ___BRDebug.DebugFilesBasePath)
        ' The log name is built as "MyriadNewsPostGardaLin.", then the application part, a dot,
        ' the date as yyyyMMdd, and ".log".
        Dim log As String = File.ReadAllText(___BRDebug.DebugFilesBasePath & "MyriadNewsPostGardaLin.Part." & Date.Now.ToString("yyyyMMdd") & ".log")
        Assert.Contains("Startup: Debug initialised App.exe DEBUG", log)
        ' Entry is logged as "=>" and exit as "<=", each followed by the calling Class.Method. The
        ' exit line also carries the text passed to ExitMethod, and each line ends in a bare line
        ' feed.
        Assert.Contains(" => BRDebugTests.LogFileIsUnderDebugPathByProcessApplicationPartAndDate" & vbLf, log)
        Assert.Contains(" <= BRDebugTests.LogFileIsUnderDebugPathByProcessApplicationPartAndDate done" & vbLf, log)
    End Sub

    <Fact>
    Public Sub ModeSetBeforeOrAfterInitDebugStillLogs()
        ' Before any InitDebug, the line goes to a dated log in the working folder.
        Dim early As String = "." & Date.Now.ToString("yyyyMMdd") & ".log"
        ___BRDebug.DebugMode = DebugMode.Normal
        ___BRDebug.Append("set before InitDebug")
        Assert.Contains("set before InitDebug", File.ReadAllText(early))
        ' This file lands in the working folder, which Reset never clears.
        File.Delete(early)

        Reset()
        ___BRDebug.InitDebug("Late", New List(Of String) From {"App.exe"})
        ___BRDebug.DebugMode = DebugMode.Normal
        ___BRDebug.Append("set after InitDebug")
        ' InitDebug ran here with no switch, and the expected name has nothing before ".Late".
        Assert.Contains("set after InitDebug", File.ReadAllText(Path.Combine(RunFolder, "debug", ".Late." & Date.Now.ToString("yyyyMMdd") & ".log")))
    End Sub

    <Fact>
    Public Sub ReportErrorNamesThePromptAndQuotesTheDescription()
        ' Both the prompt and the description are trimmed. The description then follows two line
        ' feeds, in quotes.
        Assert.Equal("There was a problem uploading files and the error's description was reported as : " & vbLf & vbLf & """Disk full""",
                     ___BRDebug.ReportError(" uploading files ", New IOException(" Disk full "), True))
        ' With an empty description, only the first sentence is returned.
        Assert.Equal("There was a problem uploading files", ___BRDebug.ReportError("uploading files", "", True))
    End Sub

    <Fact>
    Public Sub CleanupAtShutdownDeletesOnlyLogFilesOlderThanTheRegistryAge()
        SetRegistry("ExpireDebugsAfterDays", 3)
        ___BRDebug.InitDebug("", New List(Of String) From {"App.exe", "DEBUG"})
        Dim folder As String = Path.Combine(___BRDebug.DebugFilesBasePath, "older")
        ' The files go into a subfolder of the base path, so cleanup is expected to look inside
        ' subfolders too.
        Directory.CreateDirectory(folder)
        Dim oldLog As String = Path.Combine(folder, "old.log")
        Dim newLog As String = Path.Combine(folder, "new.log")
        Dim oldText As String = Path.Combine(folder, "old.txt")
        For Each f As String In {oldLog, newLog, oldText}
            File.WriteAllText(f, "")
            ' The backdating puts two files at 4 days old, beyond the 3-day limit, and one at 2
            ' days old, within it.
            File.SetLastWriteTimeUtc(f, Date.UtcNow.AddDays(If(f = newLog, -2, -4)))
        Next

        ' Wait blocks until the cleanup task ends, so the checks below see its result.
        ___BRDebug.CleanupAsync().Wait()

        Assert.False(File.Exists(oldLog))
        Assert.True(File.Exists(newLog))
        ' Being old is not enough: only files ending in .log are expected to be deleted.
        Assert.True(File.Exists(oldText))
    End Sub

End Class
