''' <summary>
''' INIFile through the kernel32 stand-in, with Windows paths.
''' </summary>
Public Class INIFileTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder named by a fresh GUID, and Dispose deletes that
    ''' folder with everything in it.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "inifile-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub WritesCreateFileSectionAndKeyAndEachKindReadsBack()
        ' The path here uses a backslash, while the final assertion reads the same file through
        ' "/", so the backslash is expected to act as a separator.
        Dim ini As New INIFile(_Folder & "\new.ini")
        Assert.True(ini.WriteString("Main", "Name", "first"))
        ' Section and key names match without regard to case, so this write replaces "Name". The
        ' file keeps the spelling "[Main]" and "Name=" from the first write.
        Assert.True(ini.WriteString("MAIN", "name", "second"))
        ini.WriteInteger("Main", "Count", 42)
        ini.WriteBoolean("Other", "Flag", False)
        ini.WriteBoolean("Other", "Set", True)
        ini.WriteInteger("Other", "On", 1)
        ini.WriteString("Other", "Long", New String("x"c, 300))

        Assert.Equal("second", ini.ReadString("main", "NAME", "x"))
        Assert.Equal(42, ini.ReadInteger("Main", "Count", 0))
        ' The stored False wins over the default of True. Only a missing key gives the default.
        Assert.False(ini.ReadBoolean("Other", "Flag", True))
        Assert.True(ini.ReadBoolean("Other", "Set", False))
        Assert.True(ini.ReadBoolean("Other", "Missing", True))
        ' A key written as the integer 1 is expected to read as True.
        Assert.True(ini.ReadBoolean("Other", "On", False))
        ' A 300-character value is expected to come back cut to 255 characters.
        Assert.Equal(255, ini.ReadString("Other", "Long", "").Length)
        ' Sections appear in the order they were first written, with CRLF line ends and no spaces
        ' around "=".
        Assert.StartsWith("[Main]" & vbCrLf & "Name=second" & vbCrLf & "Count=42" & vbCrLf & "[Other]", File.ReadAllText(_Folder & "/new.ini"))
    End Sub

    <Fact>
    Public Sub MissingKeyOrFileGivesTheDefault()
        Dim ini As New INIFile(_Folder & "\some.ini")
        ini.WriteString("Main", "Name", "value")
        Assert.Equal("fallback", ini.ReadString("Main", "Missing", "fallback"))
        Assert.Equal(7, ini.ReadInteger("Nowhere", "Count", 7))

        Dim missing As New INIFile(_Folder & "\missing.ini")
        Assert.Equal("fallback", missing.ReadString("Main", "Name", "fallback"))
        ' An empty default comes back as "" rather than Nothing.
        Assert.Equal("", missing.ReadString("Main", "Name", ""))
        ' When the file does not exist, ReadSection gives Nothing, not an empty array.
        Assert.Null(missing.ReadSection("Main"))
    End Sub

    <Fact>
    Public Sub ReadSectionListsTheKeyValueLinesOfThatSectionOnly()
        File.WriteAllText(_Folder & "/list.ini", "[A]" & vbCrLf & "x=1" & vbCrLf & "[CMSCategories]" & vbCrLf & "; note" & vbCrLf &
                          "News = 12" & vbCrLf & "Sport=14=b" & vbCrLf & vbCrLf & "[B]" & vbCrLf & "y=2" & vbCrLf)
        Dim ini As New INIFile(_Folder & "\list.ini")
        ' The comment line and the blank line are skipped, and spaces around the first "=" are
        ' trimmed. Any later "=" stays in the value, and the listing stops at the next section.
        Assert.Equal(New String() {"News=12", "Sport=14=b"}, ini.ReadSection("CMSCATEGORIES"))
    End Sub

End Class
