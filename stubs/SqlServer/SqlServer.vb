Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Stand-in for SQL Server. Usage: SqlServer.exe PORT FOLDER. It listens on 127.0.0.1:PORT and
''' speaks as much TDS 7.4 as Mono's SqlClient needs: PRELOGIN (no encryption), LOGIN7 for the
''' catalog FOLDER/CATALOG.db, a SQLite file (no file fails the login), and SQL batches, run on
''' that file and answered with their rows as nullable nvarchar(max) columns. A SQLite error goes
''' back as a TDS error. "SELECT TOP n ..." is turned into SQLite's "SELECT ... LIMIT n".
''' </summary>
Module SqlServer

    Private Const PACKET_SIZE As Integer = 4096
    Private Const HEADER_SIZE As Integer = 8

    ' Packet types
    Private Const SQL_BATCH As Byte = &H1
    Private Const TABULAR_RESULT As Byte = &H4
    Private Const LOGIN7 As Byte = &H10
    Private Const PRELOGIN As Byte = &H12

    ' Tokens
    Private Const COLMETADATA As Byte = &H81
    Private Const ENVCHANGE As Byte = &HE3
    Private Const ERROR_TOKEN As Byte = &HAA
    Private Const LOGINACK As Byte = &HAD
    Private Const ROW As Byte = &HD1
    Private Const DONE As Byte = &HFD

    Private Const DONE_ERROR As Short = &H2
    Private Const DONE_COUNT As Short = &H10
    Private Const NVARCHAR As Byte = &HE7
    Private Const ENV_SQLCOLLATION As Byte = 7
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private _Folder As String

    Sub Main(ByVal args As String())
        _Folder = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", catalogs in " & _Folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case PRELOGIN
                            Send(stream, PreloginAnswer())
                        Case LOGIN7
                            Dim catalog As String = LoginCatalog(message)
                            Dim file As String = Path.Combine(_Folder, catalog & ".db")
                            If catalog = "" OrElse Not IO.File.Exists(file) Then
                                Console.WriteLine("Login refused: no catalog " & catalog)
                                Send(stream, ErrorAnswer(4060, "Cannot open database """ & catalog & """ requested by the login. The login failed."))
                                Exit Do
                            End If
                            db = New SqliteConnection("Data Source=" & file)
                            db.Open()
                            Send(stream, LoginAnswer())
                        Case SQL_BATCH
                            Send(stream, RunBatch(db, message))
                        Case Else
                            Send(stream, DoneToken(0, 0))
                    End Select
                Loop
            Catch ex As IOException
                ' the client went away
            Finally
                If db IsNot Nothing Then db.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The payload of the next message, whose packets end with the end-of-message status; Nothing
    ''' when the client has closed.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(HEADER_SIZE - 1) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - HEADER_SIZE - 1) As Byte
            If Not ReadExactly(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result in packets of at most PACKET_SIZE bytes, the last marked as such.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim at As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PACKET_SIZE - HEADER_SIZE, payload.Length - at)
            Dim last As Boolean = at + size = payload.Length
            Dim length As Integer = size + HEADER_SIZE
            Dim header As Byte() = {TABULAR_RESULT, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, header.Length)
            stream.Write(payload, at, size)
            at += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    Private Function PreloginAnswer() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then their data.
        Dim data As Byte() = {&HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0}
        Dim options As New MemoryStream
        Dim offset As Integer = 4 * 5 + 1
        For Each o As Byte() In {New Byte() {0, 6}, New Byte() {1, 1}, New Byte() {2, 1}, New Byte() {4, 1}}
            options.Write({o(0), CByte(offset >> 8), CByte(offset And &HFF), 0, o(1)}, 0, 5)
            offset += o(1)
        Next
        options.WriteByte(&HFF)
        options.Write(data, 0, data.Length)
        Return options.ToArray()
    End Function

    ''' <summary>
    ''' The Database field of a LOGIN7 message: its offset and length in characters stand at 68.
    ''' </summary>
    Private Function LoginCatalog(ByVal login As Byte()) As String
        Dim offset As Integer = BitConverter.ToUInt16(login, 68)
        Dim length As Integer = BitConverter.ToUInt16(login, 70)
        Return Encoding.Unicode.GetString(login, offset, length * 2)
    End Function

    Private Function LoginAnswer() As Byte()
        Dim token As New MemoryStream
        Dim w As New BinaryWriter(token)
        w.Write(CByte(1))                          ' interface: SQL
        w.Write(New Byte() {&H74, 0, 0, &H4})      ' TDS 7.4
        WriteBVarchar(w, "SQL Server stand-in")
        w.Write(New Byte() {&HF, 0, &H7, &HD0})    ' version 15.0.2000
        ' The default collation, whose locale SqlClient needs to look up column names.
        Dim change As New MemoryStream
        change.WriteByte(ENV_SQLCOLLATION)
        change.WriteByte(CByte(COLLATION.Length))
        change.Write(COLLATION, 0, COLLATION.Length)
        change.WriteByte(0)
        Return Tokens(TokenOf(LOGINACK, token), TokenOf(ENVCHANGE, change), DoneToken(0, 0))
    End Function

    ''' <summary>
    ''' An ERROR token of severity 16 followed by a DONE that flags the error.
    ''' </summary>
    Private Function ErrorAnswer(ByVal number As Integer, ByVal message As String) As Byte()
        Dim token As New MemoryStream
        Dim w As New BinaryWriter(token)
        w.Write(number)
        w.Write(CByte(1))                          ' state
        w.Write(CByte(16))                         ' class
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarchar(w, "stand-in")
        WriteBVarchar(w, "")
        w.Write(1)                                 ' line number
        Return Tokens(TokenOf(ERROR_TOKEN, token), DoneToken(DONE_ERROR, 0))
    End Function

    ''' <summary>
    ''' A token of variable length: its type, the length of its body, and the body.
    ''' </summary>
    Private Function TokenOf(ByVal type As Byte, ByVal body As MemoryStream) As Byte()
        Dim length As Integer = CInt(body.Length)
        Return New Byte() {type, CByte(length And &HFF), CByte(length >> 8)}.Concat(body.ToArray()).ToArray()
    End Function

    Private Function Tokens(ByVal ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function

    Private Function DoneToken(ByVal status As Short, ByVal rows As Long) As Byte()
        Dim token As New MemoryStream
        Dim w As New BinaryWriter(token)
        w.Write(DONE)
        w.Write(status)
        w.Write(CShort(&HC1))                      ' current command: SELECT
        w.Write(rows)
        Return token.ToArray()
    End Function

    Private Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' Runs the batch's SQL, which follows its ALL_HEADERS block, and answers with its rows.
    ''' </summary>
    Private Function RunBatch(ByVal db As SqliteConnection, ByVal batch As Byte()) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(batch, 0)
        Dim sql As String = Encoding.Unicode.GetString(batch, headers, batch.Length - headers)
        sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Console.WriteLine("Query: " & sql)
        Dim answer As New MemoryStream
        Dim w As New BinaryWriter(answer)
        Try
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = sql
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    If reader.FieldCount = 0 Then
                        w.Write(DoneToken(DONE_COUNT, Math.Max(reader.RecordsAffected, 0)))
                        Return answer.ToArray()
                    End If
                    w.Write(COLMETADATA)
                    w.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        w.Write(0)                 ' user type
                        w.Write(CShort(1))         ' flags: nullable
                        w.Write(NVARCHAR)
                        w.Write(CUShort(&HFFFF))   ' max
                        w.Write(COLLATION)
                        WriteBVarchar(w, reader.GetName(i))
                    Next
                    Dim rows As Long = 0
                    While reader.Read()
                        w.Write(ROW)
                        For i As Integer = 0 To reader.FieldCount - 1
                            WritePlpText(w, reader.GetValue(i))
                        Next
                        rows += 1
                    End While
                    w.Write(DoneToken(DONE_COUNT, rows))
                End Using
            End Using
        Catch ex As SqliteException
            Console.WriteLine("Error: " & ex.Message)
            Return ErrorAnswer(50000, ex.Message)
        End Try
        Return answer.ToArray()
    End Function

    ''' <summary>
    ''' A value as partially length-prefixed UTF-16 text: its length, one chunk, and a zero chunk.
    ''' </summary>
    Private Sub WritePlpText(ByVal w As BinaryWriter, ByVal value As Object)
        If value Is DBNull.Value Then
            w.Write(ULong.MaxValue)
            Return
        End If
        Dim text As String = If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        w.Write(CLng(bytes.Length))
        If bytes.Length > 0 Then
            w.Write(bytes.Length)
            w.Write(bytes)
        End If
        w.Write(0)
    End Sub

End Module
