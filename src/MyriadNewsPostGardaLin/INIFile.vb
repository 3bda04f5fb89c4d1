' Reads and writes string, integer and boolean values in one INI file through the Win32 ANSI
' private-profile functions, and passes the path given to the constructor to every call. Each
' write method calls the API and then Flush. Flush issues the same write function with null
' section, key and value, so Windows commits its cached copy of the file. Writes, ReadString and
' ReadBoolean trace their arguments through ___BRDebug. ReadSection copies a section's raw
' null-separated text out of unmanaged memory and splits it into lines.
Imports MyriadNewsPostGardaLin
Namespace MyriadNewsPostGardaLin
Public Class INIFile
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Second binding of WritePrivateProfileStringA with Integer parameters, so 0 can be passed as
    ''' a null pointer for section, key and value; only Flush uses it.
    ''' </summary>
    Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As Integer, ByVal lpKeyName As Integer, ByVal lpString As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "kernel32.dll" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
    Private Declare Function GetLastError Lib "kernel32" Alias "GetLastError" () As Integer
    ''' <summary>
    ''' Path handed to every API call, set only by the constructor; the API resolves a bare name
    ''' with no folder against the Windows directory, not the current one.
    ''' </summary>
    Private mstrFilename As String
    Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
        Dim intReturnCode As Integer
        intReturnCode = 0
        ___BRDebug.Append("Start INIFile.WriteString (" & Section & "," & Key & "," & Value & ")", DebugMode.Normal, DebugIndent.Indent)
        intReturnCode = WritePrivateProfileString(Section, Key, Value, mstrFilename)
        ___BRDebug.Append("Return value : " & intReturnCode.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)

        Flush()
        ' The API's nonzero success code converts to True, and zero, meaning failure, converts to
        ' False.
        Return intReturnCode

    End Function

    Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
        Dim strBuffer As String
        Dim intLength As Integer
        Dim stbString As System.Text.StringBuilder

        ReadString = ""
        ___BRDebug.Append("Start INIFile.ReadString (" & Section & "," & Key & "," & [Default] & ")", DebugMode.Normal, DebugIndent.Indent)
        intLength = 0
        ' The 256-character buffer caps a read value, and the API truncates longer values to fit,
        ' terminator included.
        stbString = New System.Text.StringBuilder(256)
        intLength = GetPrivateProfileString(Section, Key, [Default], stbString, stbString.Capacity, mstrFilename)
        ___BRDebug.Append("Read " & intLength.ToString & " chars, error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)
        ' A zero length leaves the empty result set above. This happens for an empty value, or for
        ' a missing key with an empty default.
        If intLength > 0 Then
            strBuffer = stbString.ToString
            ' Left keeps exactly the intLength characters reported; for example, a stored "abc"
            ' gives length 3 and returns "abc".
            ReadString = Microsoft.VisualBasic.Left(strBuffer, intLength)
        End If
        ___BRDebug.Append("Finish INIFile.ReadString (" & Section & "," & Key & "," & [Default] & ")", DebugMode.Normal, DebugIndent.Outdent)

    End Function

    Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
        Dim intReturnCode As Integer = 0
        ___BRDebug.Append("Start INIFile.WriteInteger (" & Section & "," & Key & "," & Value & ")", DebugMode.Normal, DebugIndent.Indent)
        ' The value is stored as decimal text, which GetPrivateProfileInt in ReadInteger parses
        ' back.
        intReturnCode = WritePrivateProfileString(Section, Key, Value.ToString, mstrFilename)
        ___BRDebug.Append("Return value : " & intReturnCode.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)

        Flush()
        Return intReturnCode

    End Function

    Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer

        ' The API returns Default when the key is missing and parses only the leading digits of
        ' the value, so "12x" reads as 12.
        Return GetPrivateProfileInt(Section, Key, [Default], mstrFilename)

    End Function

    Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean

        Dim intReturnCode As Integer
        intReturnCode = 0
        ___BRDebug.Append("Start INIFile.WriteBoolean (" & Section & "," & Key & "," & Value & ")", DebugMode.Normal, DebugIndent.Indent)
        ' CInt(True) is -1 in Visual Basic, so True is stored as "-1" and False as "0".
        intReturnCode = WritePrivateProfileString(Section, Key, CInt(Value).ToString, mstrFilename)
        ___BRDebug.Append("Return value : " & intReturnCode.ToString & ",error code : " & GetLastError.ToString, DebugMode.Normal, DebugIndent.None)

        Flush()
        Return intReturnCode

    End Function

    Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
        Dim intReturnCode As Integer
        ___BRDebug.Append("Start INIFile.ReadBoolean (" & Section & "," & Key & "," & [Default] & ")", DebugMode.Normal, DebugIndent.Indent)
        intReturnCode = 0
        ' The default goes in as -1 or 0, so for a missing key the comparison below gives back the
        ' same Boolean.
        intReturnCode = GetPrivateProfileInt(Section, Key, CInt([Default]), mstrFilename)

        ' Any non-zero value reads as True, so WriteBoolean's "-1" reads back as True.
        Return (intReturnCode <> 0)

    End Function

    ''' <summary>Read all the members of the specified section into an array.</summary>
    ''' <param name="Section">The name of the INI file section to load. Value is [Section]</param>
    ''' <returns>An array containing all the line items in the section, if the section has no lines in it then a zero length array is returned
    ''' If the file does not exist then Nothing is returned </returns>
    Public Function ReadSection(ByRef Section As String) As String()
        Dim strContent As String = ""
        Dim lpBuff As IntPtr
        Dim chrThrow As Char

        Dim intRet As Integer
        'Check if the file exists
        If My.Computer.FileSystem.FileExists(mstrFilename) Then

            ' Marshal.SizeOf gives 1 for a Char, marshalled as an ANSI character, so this allocates
            ' 10000 bytes, the 10000 one-byte characters the ANSI call is allowed.
            lpBuff = Runtime.InteropServices.Marshal.AllocHGlobal(10000 * Runtime.InteropServices.Marshal.SizeOf(chrThrow))
            ' intRet counts the characters copied, without the final terminator. The buffer holds
            ' each key=value line followed by a null, then one more null.
            intRet = GetPrivateProfileSection(Section, lpBuff, 10000, mstrFilename)
            ' The array has intRet + 1 elements, so the loop also copies the first trailing null.
            ' For lines "a=1" and "b=2", intRet is 8, and nine bytes are copied: "a=1", null,
            ' "b=2", null, null.
            Dim bytContent(intRet) As Byte
            For i As Integer = 0 To intRet
                bytContent(i) = Runtime.InteropServices.Marshal.ReadByte(lpBuff, i)
            Next
            ' The bytes are decoded through the ANSI code page, as ReadString's are.
            strContent = System.Text.Encoding.Default.GetString(bytContent)
            ' The buffer is freed only after every byte has been read out of it.
            Runtime.InteropServices.Marshal.FreeHGlobal(lpBuff)

            ' Removing the double null leaves "a=1", null, "b=2", which Split turns into the two
            ' lines "a=1" and "b=2".
            strContent = strContent.Replace(vbNullChar & vbNullChar, "")
            Return Split(strContent, vbNullChar)
        Else
            ' A missing file gives Nothing rather than an array, so callers can tell it apart from
            ' an existing file's section.
            Return Nothing
        End If

    End Function

    Private Sub Flush()
        FlushPrivateProfileString(0, 0, 0, mstrFilename)

    End Sub


    ''' <summary>
    ''' The constructor does not check that the file exists, and the write functions create it on
    ''' the first write.
    ''' </summary>
    Public Sub New(ByVal Filename As String)
        mstrFilename = Filename

    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return mstrFilename
        End Get
    End Property

End Class
End Namespace
