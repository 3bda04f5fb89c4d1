Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text

''' <summary>
''' Stand-in for the web CMS's news endpoint. Usage: WebEndpoint.exe PREFIX PASSWORD FOLDER, e.g.
''' http://127.0.0.1:18085/news/. Each POSTed story whose pass is PASSWORD is kept as
''' FOLDER/story-N.json, printed and answered 200; a wrong pass is answered 403.
''' </summary>
Module WebEndpoint

    <DataContract()>
    Private Class Story
        <DataMember()> Public title, abstract, body As String
        <DataMember()> Public category As Integer
        <DataMember()> Public pass As String
        <DataMember()> Public image, audio As String
        <DataMember()> Public startdate, enddate As String
        <DataMember()> Public id As Integer
        <DataMember()> Public itemguid As String
    End Class

    Sub Main(ByVal args As String())
        Dim password As String = args(1)
        Dim folder As String = args(2)
        Directory.CreateDirectory(folder)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Web endpoint stand-in on " & args(0) & ", stories in " & folder)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim json As Byte()
            Using body As New MemoryStream
                context.Request.InputStream.CopyTo(body)
                json = body.ToArray()
            End Using
            Dim posted As Story = Nothing
            Try
                posted = CType(New DataContractJsonSerializer(GetType(Story)).ReadObject(New MemoryStream(json)), Story)
            Catch ex As SerializationException
            End Try
            If posted Is Nothing Then
                context.Response.StatusCode = 400
            ElseIf posted.pass <> password Then
                Console.WriteLine("Refused a story with a wrong password.")
                context.Response.StatusCode = 403
            Else
                Dim file As String = Path.Combine(folder, "story-" & (Directory.GetFiles(folder, "story-*.json").Length + 1) & ".json")
                IO.File.WriteAllBytes(file, json)
                Console.WriteLine("Story kept as " & file & ": " & Encoding.UTF8.GetString(json))
                context.Response.StatusCode = 200
            End If
            context.Response.Close()
        Loop
    End Sub

End Module
