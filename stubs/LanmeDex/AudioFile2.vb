Imports System.IO
Imports System.Runtime.InteropServices

' Stand-in for the LanmeDex COM audio library. AudioFile2 reads a PCM WAV file as arrays of
' 16-bit samples, channels interleaved, and writes such arrays as a PCM WAV file or, through
' Debian's libmp3lame, as an MP3 file.

Public Enum FormatTypeConstants
    [DEFAULT] = 0
    WAV = 1
    MP3 = 2
End Enum

Public Enum FlagOpen
    READ = 1
End Enum

Public Enum ChannelsConstants
    MONO = 1
    STEREO = 2
End Enum

Public Class AudioFile2LameEnc
    Public Property Bitrate As Integer
    Public Property Frequency As Integer
    Public Property Channels As ChannelsConstants = ChannelsConstants.STEREO
End Class

Public Class AudioFile2

    Private Const LAME As String = "libmp3lame.so.0"
    Private Const LAME_JOINT_STEREO As Integer = 1
    Private Const LAME_MONO As Integer = 3

    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_init() As IntPtr
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_set_in_samplerate(ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_set_out_samplerate(ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_set_num_channels(ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_set_brate(ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_set_mode(ByVal gfp As IntPtr, ByVal value As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_init_params(ByVal gfp As IntPtr) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_encode_buffer_interleaved(ByVal gfp As IntPtr, ByVal pcm As Short(), ByVal frames As Integer, ByVal mp3buf As Byte(), ByVal size As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_encode_flush(ByVal gfp As IntPtr, ByVal mp3buf As Byte(), ByVal size As Integer) As Integer
    End Function
    <DllImport(LAME, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function lame_close(ByVal gfp As IntPtr) As Integer
    End Function

    ' The file read: its sample data left to read, and the bytes of one frame.
    Private _In As FileStream
    Private _InBytesLeft As Long
    Private _BlockAlign As Integer

    ' The file written, its format, and the layout of the arrays given to WriteFile.
    Private _Out As FileStream
    Private _OutFormat As FormatTypeConstants
    Private _PcmFrequency, _PcmChannels, _PcmBits As Integer
    Private _Mp3 As AudioFile2LameEnc
    Private _ArrayFrequency As Integer
    Private _ArrayChannels As Integer = 2
    Private _Lame As IntPtr

    Public ReadOnly Property nChannels As ChannelsConstants
    Public ReadOnly Property Frequency As Integer
    Public ReadOnly Property BitsPerSample As Integer

    Public Sub OpenFile(ByVal path As String, ByVal format As FormatTypeConstants, ByVal flags As FlagOpen)
        _In = New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(_In)
        If ReadTag(r) <> "RIFF" Then Throw New InvalidDataException(path & " is not a RIFF file.")
        r.ReadInt32()
        If ReadTag(r) <> "WAVE" Then Throw New InvalidDataException(path & " is not a WAV file.")
        Do
            Dim id As String = ReadTag(r)
            Dim size As Integer = r.ReadInt32()
            If id = "fmt " Then
                Dim formatTag As Integer = r.ReadUInt16()
                _nChannels = r.ReadInt16()
                _Frequency = r.ReadInt32()
                r.ReadInt32()
                _BlockAlign = r.ReadInt16()
                _BitsPerSample = r.ReadInt16()
                ' 1 is PCM and &HFFFE the extensible form, which also holds PCM here.
                If formatTag <> 1 AndAlso formatTag <> &HFFFE Then Throw New InvalidDataException(path & " is not PCM.")
                _In.Seek(size - 16 + (size And 1), SeekOrigin.Current)
            ElseIf id = "data" Then
                If _BlockAlign = 0 Then Throw New InvalidDataException(path & " has no fmt chunk.")
                _InBytesLeft = size
                Exit Do
            Else
                _In.Seek(size + (size And 1), SeekOrigin.Current)
            End If
        Loop
    End Sub

    Private Shared Function ReadTag(ByVal r As BinaryReader) As String
        Return Text.Encoding.ASCII.GetString(r.ReadBytes(4))
    End Function

    ''' <summary>
    ''' The next frames sample frames as 16-bit samples, channels interleaved; empty at the end.
    ''' </summary>
    Public Function ReadFile(ByVal frames As Integer) As Array
        Dim count As Integer = CInt(Math.Min(CLng(frames) * _BlockAlign, _InBytesLeft) \ _BlockAlign) * _BlockAlign
        Dim bytes(count - 1) As Byte
        count = _In.Read(bytes, 0, count)
        _InBytesLeft -= count
        Dim width As Integer = _BitsPerSample \ 8
        Dim samples(count \ width - 1) As Short
        For i As Integer = 0 To samples.Length - 1
            ' 8-bit samples are unsigned; wider ones keep their two most significant bytes.
            If width = 1 Then
                samples(i) = CShort((bytes(i) - 128) << 8)
            Else
                samples(i) = BitConverter.ToInt16(bytes, i * width + width - 2)
            End If
        Next
        Return samples
    End Function

    Public Sub SetFormatPCM(ByVal frequency As Integer, ByVal channels As ChannelsConstants, ByVal bitsPerSample As Integer)
        _PcmFrequency = frequency
        _PcmChannels = channels
        _PcmBits = bitsPerSample
    End Sub

    Public Sub SetFormatMP3Ex(ByVal params As AudioFile2LameEnc)
        _Mp3 = params
    End Sub

    ''' <summary>
    ''' The layout of the arrays that WriteFile is given.
    ''' </summary>
    Public Sub SetFormatArray(ByVal frequency As Integer, ByVal channels As ChannelsConstants)
        _ArrayFrequency = frequency
        _ArrayChannels = channels
    End Sub

    Public Sub CreateFile(ByVal path As String, ByVal format As FormatTypeConstants)
        _OutFormat = format
        If format = FormatTypeConstants.MP3 Then
            _Lame = lame_init()
            ' LAME is always given two channels; mono arrays are doubled in WriteFile.
            lame_set_num_channels(_Lame, 2)
            lame_set_in_samplerate(_Lame, _ArrayFrequency)
            lame_set_out_samplerate(_Lame, _Mp3.Frequency)
            lame_set_brate(_Lame, _Mp3.Bitrate)
            lame_set_mode(_Lame, If(_Mp3.Channels = ChannelsConstants.MONO, LAME_MONO, LAME_JOINT_STEREO))
            If lame_init_params(_Lame) < 0 Then
                lame_close(_Lame)
                _Lame = IntPtr.Zero
                Throw New InvalidOperationException("libmp3lame refused the MP3 format.")
            End If
        End If
        _Out = New FileStream(path, FileMode.Create, FileAccess.Write)
        ' The WAV header is written by CloseFile, when the data's length is known.
        If format <> FormatTypeConstants.MP3 Then _Out.Write(New Byte(43) {}, 0, 44)
    End Sub

    Public Sub WriteFile(ByVal buffer As Array)
        Dim samples As Short() = CType(buffer, Short())
        If _OutFormat = FormatTypeConstants.MP3 Then
            Dim frames As Integer = samples.Length \ _ArrayChannels
            Dim stereo(frames * 2 - 1) As Short
            For i As Integer = 0 To frames - 1
                stereo(2 * i) = samples(i * _ArrayChannels)
                stereo(2 * i + 1) = samples(i * _ArrayChannels + _ArrayChannels - 1)
            Next
            Dim mp3(CInt(1.25 * frames) + 7200 - 1) As Byte
            Dim n As Integer = lame_encode_buffer_interleaved(_Lame, stereo, frames, mp3, mp3.Length)
            If n < 0 Then Throw New IOException("libmp3lame could not encode (" & n & ").")
            _Out.Write(mp3, 0, n)
        Else
            Dim width As Integer = _PcmBits \ 8
            Dim bytes(samples.Length * width - 1) As Byte
            For i As Integer = 0 To samples.Length - 1
                If width = 1 Then
                    bytes(i) = CByte((samples(i) >> 8) + 128)
                Else
                    Dim sample As Byte() = BitConverter.GetBytes(samples(i))
                    bytes(i * width + width - 2) = sample(0)
                    bytes(i * width + width - 1) = sample(1)
                End If
            Next
            _Out.Write(bytes, 0, bytes.Length)
        End If
    End Sub

    ''' <summary>
    ''' Closes both files; a second call, or one with no file open, does nothing.
    ''' </summary>
    Public Sub CloseFile()
        If _In IsNot Nothing Then
            _In.Close()
            _In = Nothing
        End If
        If _Out Is Nothing Then Return
        If _Lame <> IntPtr.Zero Then
            Dim mp3(7199) As Byte
            Dim n As Integer = lame_encode_flush(_Lame, mp3, mp3.Length)
            If n > 0 Then _Out.Write(mp3, 0, n)
            lame_close(_Lame)
            _Lame = IntPtr.Zero
        ElseIf _OutFormat <> FormatTypeConstants.MP3 Then
            WriteWavHeader()
        End If
        _Out.Close()
        _Out = Nothing
    End Sub

    Private Sub WriteWavHeader()
        Dim dataLength As Integer = CInt(_Out.Length - 44)
        Dim blockAlign As Integer = _PcmChannels * (_PcmBits \ 8)
        Dim w As New BinaryWriter(_Out)
        _Out.Seek(0, SeekOrigin.Begin)
        w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
        w.Write(36 + dataLength)
        w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        w.Write(16)
        w.Write(CShort(1))
        w.Write(CShort(_PcmChannels))
        w.Write(_PcmFrequency)
        w.Write(_PcmFrequency * blockAlign)
        w.Write(CShort(blockAlign))
        w.Write(CShort(_PcmBits))
        w.Write(Text.Encoding.ASCII.GetBytes("data"))
        w.Write(dataLength)
        w.Flush()
    End Sub

End Class
