''' <summary>
''' The program itself, started as a user starts it, on the display that stubs/host.sh gives the
''' tests.
''' </summary>
Public Class ProgramTests

    Private Shared ReadOnly LogFolder As String = Path.Combine(RunFolder, "debug", "MyriadNewsPostGardaLin")

    ''' <summary>
    ''' Runs the program to its end and gives today's log.
    ''' </summary>
    Private Shared Function Run(ByVal arguments As String) As String
        ' The build's copy, beside its libraries, rather than the test runner's shadow copy.
        Dim exe As String = New Uri(GetType(GardaLinNewsEndpoint).Assembly.CodeBase).LocalPath
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False})
            Assert.True(program.WaitForExit(60000))
        End Using
        Return File.ReadAllText(Path.Combine(LogFolder, "MyriadNewsPostGardaLin.Myriad News Post GardaLin." & Date.Now.ToString("yyyyMMdd") & ".log"))
    End Function

    <Fact>
    Public Sub MissingStoryIdOrUnknownProfileClosesWithTheReasonLogged()
        Assert.Contains("<= frmMain.frmMain_Load Closing application, missing Database (News), Profile (Demo) or Story ID()",
                        Run("/PROFILE=Demo /DATABASE=News DEBUG"))
        Assert.Contains("<= frmMain.frmMain_Load Closing application - File Locations not found",
                        Run("/PROFILE=Nobody /STORYID=42 /DATABASE=News DEBUG"))
    End Sub

    <Fact>
    Public Sub ShutdownDeletesLogFilesOlderThanTenDays()
        Directory.CreateDirectory(LogFolder)
        Dim oldLog As String = Path.Combine(LogFolder, "old.log")
        File.WriteAllText(oldLog, "")
        File.SetLastWriteTimeUtc(oldLog, Date.UtcNow.AddDays(-11))
        Run("/PROFILE=Demo /DATABASE=News DEBUG")
        Assert.False(File.Exists(oldLog))
    End Sub

End Class
