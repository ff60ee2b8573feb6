' Part of the APEngine stand-in: a sound file's length and bit rate, read from its header.
'   WAV         RIFF/WAVE: the fmt chunk's byte rate and the data chunk's size
'   MP3         an ID3v2 tag skipped, the first frame header (checked against the next one); the
'               frame count of a Xing/Info or VBRI header when there is one, else the audio bytes
'               at the frame's bit rate (an ID3v1 tag at the end left out)
'   Ogg Vorbis  the identification header's sample rate and nominal bit rate, the granule position
'               of the stream's last page
' Anything else, or a broken header, is no sound file.

Friend Class MediaInfo
    Public ReadOnly Seconds As Double
    ''' <summary>kbit/s</summary>
    Public ReadOnly BitRate As Integer

    Private Sub New(ByVal seconds As Double, ByVal bitRate As Double)
        Me.Seconds = seconds
        Me.BitRate = CInt(Math.Round(bitRate))
    End Sub

    ''' <summary>
    ''' Nothing when the file can't be read or is no sound file of these kinds.
    ''' </summary>
    Public Shared Function Read(ByVal fileName As String) As MediaInfo
        Try
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim head As Byte() = ReadAt(fs, 0, 12)
                If head.Length >= 12 AndAlso Ascii(head, 0, 4) = "RIFF" AndAlso Ascii(head, 8, 4) = "WAVE" Then Return ReadWav(fs)
                If head.Length >= 4 AndAlso Ascii(head, 0, 4) = "OggS" Then Return ReadOgg(fs)
                Return ReadMp3(fs)
            End Using
        Catch ex As IOException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

#Region "WAV"
    Private Shared Function ReadWav(ByVal fs As FileStream) As MediaInfo
        Dim byteRate As Long = 0
        Dim pos As Long = 12
        While pos + 8 <= fs.Length
            Dim chunk As Byte() = ReadAt(fs, pos, 8)
            Dim id As String = Ascii(chunk, 0, 4)
            Dim size As Long = BitConverter.ToUInt32(chunk, 4)
            If id = "fmt " Then
                Dim fmt As Byte() = ReadAt(fs, pos + 8, 16)
                If fmt.Length < 16 Then Return Nothing
                byteRate = BitConverter.ToUInt32(fmt, 8)
            ElseIf id = "data" Then
                If byteRate <= 0 Then Return Nothing
                ' A size past the end (a file cut short, or written while recording) counts what is there.
                Dim dataSize As Long = Math.Min(size, fs.Length - (pos + 8))
                Return New MediaInfo(dataSize / byteRate, byteRate * 8 / 1000.0)
            End If
            pos += 8 + size + (size And 1)
        End While
        Return Nothing
    End Function
#End Region

#Region "MP3"
    ' kbit/s by bit rate index 1-14: MPEG-1 layers I, II, III; MPEG-2/2.5 layer I; layers II and III.
    Private Shared ReadOnly RatesV1L1 As Integer() = {0, 32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448}
    Private Shared ReadOnly RatesV1L2 As Integer() = {0, 32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384}
    Private Shared ReadOnly RatesV1L3 As Integer() = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
    Private Shared ReadOnly RatesV2L1 As Integer() = {0, 32, 48, 56, 64, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256}
    Private Shared ReadOnly RatesV2L23 As Integer() = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
    ' Hz by sample rate index, MPEG-1; MPEG-2 halves them and MPEG-2.5 quarters them.
    Private Shared ReadOnly SampleRatesV1 As Integer() = {44100, 48000, 32000}

    Private Structure FrameHeader
        Public Version As Integer ' 1, 2, or 25 for MPEG-2.5
        Public Layer As Integer
        Public BitRate As Integer
        Public SampleRate As Integer
        Public Samples As Integer
        Public Length As Integer
        Public Mono As Boolean
    End Structure

    Private Shared Function ParseFrame(ByVal b As Byte(), ByVal i As Integer, ByRef h As FrameHeader) As Boolean
        If i + 4 > b.Length OrElse b(i) <> &HFF OrElse (b(i + 1) And &HE0) <> &HE0 Then Return False
        Dim versionBits As Integer = (b(i + 1) >> 3) And 3
        Dim layerBits As Integer = (b(i + 1) >> 1) And 3
        Dim rateIndex As Integer = b(i + 2) >> 4
        Dim srIndex As Integer = (b(i + 2) >> 2) And 3
        If versionBits = 1 OrElse layerBits = 0 OrElse rateIndex = 0 OrElse rateIndex = 15 OrElse srIndex = 3 Then Return False
        h.Version = If(versionBits = 3, 1, If(versionBits = 2, 2, 25))
        h.Layer = 4 - layerBits
        Dim rates As Integer()
        If h.Version = 1 Then
            rates = If(h.Layer = 1, RatesV1L1, If(h.Layer = 2, RatesV1L2, RatesV1L3))
        Else
            rates = If(h.Layer = 1, RatesV2L1, RatesV2L23)
        End If
        h.BitRate = rates(rateIndex)
        h.SampleRate = SampleRatesV1(srIndex) \ If(h.Version = 1, 1, If(h.Version = 2, 2, 4))
        h.Samples = If(h.Layer = 1, 384, If(h.Layer = 2 OrElse h.Version = 1, 1152, 576))
        Dim padding As Integer = (b(i + 2) >> 1) And 1
        If h.Layer = 1 Then
            h.Length = (12000 * h.BitRate \ h.SampleRate + padding) * 4
        Else
            h.Length = (h.Samples \ 8) * 1000 * h.BitRate \ h.SampleRate + padding
        End If
        h.Mono = ((b(i + 3) >> 6) And 3) = 3
        Return True
    End Function

    Private Shared Function ReadMp3(ByVal fs As FileStream) As MediaInfo
        Dim start As Long = 0
        Dim id3 As Byte() = ReadAt(fs, 0, 10)
        If id3.Length = 10 AndAlso Ascii(id3, 0, 3) = "ID3" Then
            ' Its size is 4 bytes of 7 bits, without the 10-byte header and the footer a flag adds.
            start = 10 + ((CLng(id3(6)) << 21) Or (CLng(id3(7)) << 14) Or (CLng(id3(8)) << 7) Or id3(9))
            If (id3(5) And &H10) <> 0 Then start += 10
        End If
        Dim audioEnd As Long = fs.Length
        If audioEnd - start >= 128 AndAlso Ascii(ReadAt(fs, audioEnd - 128, 3), 0, 3) = "TAG" Then audioEnd -= 128

        ' The first frame header whose next frame follows where its length says.
        Dim b As Byte() = ReadAt(fs, start, CInt(Math.Min(audioEnd - start, 65536 + 4096)))
        Dim h As FrameHeader
        Dim found As Integer = -1
        For i As Integer = 0 To b.Length - 4
            If ParseFrame(b, i, h) Then
                Dim nextFrame As FrameHeader
                If start + i + h.Length >= audioEnd OrElse
                    (ParseFrame(b, i + h.Length, nextFrame) AndAlso nextFrame.Version = h.Version AndAlso
                     nextFrame.Layer = h.Layer AndAlso nextFrame.SampleRate = h.SampleRate) Then
                    found = i
                    Exit For
                End If
            End If
        Next
        If found < 0 Then Return Nothing
        Dim frameStart As Long = start + found
        Dim audioBytes As Long = audioEnd - frameStart

        ' A VBR file's first frame counts the frames: Xing (or Info) after the side information,
        ' VBRI 32 bytes after the header.
        Dim frames As Long = 0
        Dim sideInfo As Integer = If(h.Version = 1, If(h.Mono, 17, 32), If(h.Mono, 9, 17))
        Dim xing As Byte() = ReadAt(fs, frameStart + 4 + sideInfo, 16)
        Dim vbri As Byte() = ReadAt(fs, frameStart + 4 + 32, 18)
        If xing.Length = 16 AndAlso (Ascii(xing, 0, 4) = "Xing" OrElse Ascii(xing, 0, 4) = "Info") Then
            Dim flags As Long = BigEndian(xing, 4)
            Dim at As Integer = 8
            If (flags And 1) <> 0 Then
                frames = BigEndian(xing, at)
                at += 4
            End If
            If (flags And 2) <> 0 AndAlso BigEndian(xing, at) > 0 Then audioBytes = BigEndian(xing, at)
        ElseIf vbri.Length = 18 AndAlso Ascii(vbri, 0, 4) = "VBRI" Then
            If BigEndian(vbri, 10) > 0 Then audioBytes = BigEndian(vbri, 10)
            frames = BigEndian(vbri, 14)
        End If

        If frames > 0 Then
            Dim seconds As Double = frames * h.Samples / CDbl(h.SampleRate)
            Return New MediaInfo(seconds, audioBytes * 8 / seconds / 1000.0)
        End If
        Return New MediaInfo(audioBytes * 8 / (h.BitRate * 1000.0), h.BitRate)
    End Function
#End Region

#Region "Ogg Vorbis"
    Private Shared Function ReadOgg(ByVal fs As FileStream) As MediaInfo
        ' The first page holds only the identification header: after 27 bytes and the segment table
        ' come 1, "vorbis", version, channels, sample rate, maximum, nominal and minimum bit rate.
        Dim page As Byte() = ReadAt(fs, 0, 27 + 255)
        If page.Length < 28 Then Return Nothing
        Dim serial As UInteger = BitConverter.ToUInt32(page, 14)
        Dim packet As Integer = 27 + page(26)
        Dim ident As Byte() = ReadAt(fs, packet, 28)
        If ident.Length < 28 OrElse ident(0) <> 1 OrElse Ascii(ident, 1, 6) <> "vorbis" Then Return Nothing
        Dim sampleRate As UInteger = BitConverter.ToUInt32(ident, 12)
        Dim nominal As Integer = BitConverter.ToInt32(ident, 20)
        If sampleRate = 0 Then Return Nothing

        ' The last page of this stream, searched from the end, tells the samples so far.
        Dim tailStart As Long = Math.Max(0, fs.Length - 65536)
        Dim tail As Byte() = ReadAt(fs, tailStart, CInt(fs.Length - tailStart))
        Dim granule As Long = -1
        For i As Integer = tail.Length - 27 To 0 Step -1
            If tail(i) = AscW("O"c) AndAlso Ascii(tail, i, 4) = "OggS" AndAlso BitConverter.ToUInt32(tail, i + 14) = serial Then
                granule = BitConverter.ToInt64(tail, i + 6)
                If granule >= 0 Then Exit For
            End If
        Next
        If granule < 0 Then Return Nothing
        Dim seconds As Double = granule / CDbl(sampleRate)
        If nominal > 0 Then Return New MediaInfo(seconds, nominal / 1000.0)
        Return New MediaInfo(seconds, If(seconds > 0, fs.Length * 8 / seconds / 1000.0, 0))
    End Function
#End Region

    Private Shared Function ReadAt(ByVal fs As FileStream, ByVal position As Long, ByVal count As Integer) As Byte()
        If position < 0 OrElse position >= fs.Length OrElse count <= 0 Then Return New Byte() {}
        fs.Position = position
        Dim b(CInt(Math.Min(count, fs.Length - position)) - 1) As Byte
        Dim got As Integer = 0
        While got < b.Length
            Dim n As Integer = fs.Read(b, got, b.Length - got)
            If n <= 0 Then Exit While
            got += n
        End While
        If got < b.Length Then ReDim Preserve b(got - 1)
        Return b
    End Function

    Private Shared Function Ascii(ByVal b As Byte(), ByVal index As Integer, ByVal count As Integer) As String
        If index + count > b.Length Then Return ""
        Return Text.Encoding.ASCII.GetString(b, index, count)
    End Function

    Private Shared Function BigEndian(ByVal b As Byte(), ByVal index As Integer) As Long
        Return (CLng(b(index)) << 24) Or (CLng(b(index + 1)) << 16) Or (CLng(b(index + 2)) << 8) Or b(index + 3)
    End Function
End Class
