''' <summary>
''' Stand-in for the PSqWMAFILE2Lib COM class: SetAudioInformation writes the info properties as
''' the file's title, artist, copyright and comment tags, through TagLibSharp.
''' </summary>
Public Class WMAFileInformation2

    Public Property infoTitle As String = ""
    Public Property infoArtist As String = ""
    Public Property infoCopyright As String = ""
    Public Property infoComments As String = ""

    Public Sub SetAudioInformation(ByVal path As String)
        Using f As TagLib.File = TagLib.File.Create(path)
            f.Tag.Title = infoTitle
            f.Tag.Performers = New String() {infoArtist}
            f.Tag.Copyright = infoCopyright
            f.Tag.Comment = infoComments
            f.Save()
        End Using
    End Sub

End Class
