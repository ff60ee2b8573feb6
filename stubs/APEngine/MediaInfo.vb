' Part of the APEngine stand-in: a sound file's length and bit rate, as TagLib# reads them from the
' file's headers (WAV, MP3, Ogg and the other kinds it knows).

Friend Class MediaInfo
    Public ReadOnly Seconds As Double
    ''' <summary>kbit/s</summary>
    Public ReadOnly BitRate As Integer

    Private Sub New(ByVal seconds As Double, ByVal bitRate As Integer)
        Me.Seconds = seconds
        Me.BitRate = bitRate
    End Sub

    ''' <summary>
    ''' Nothing when the file can't be read or holds no sound.
    ''' </summary>
    Public Shared Function Read(ByVal fileName As String) As MediaInfo
        Try
            Using f As TagLib.File = TagLib.File.Create(fileName)
                If f.Properties Is Nothing OrElse f.Properties.Duration <= TimeSpan.Zero Then Return Nothing
                Return New MediaInfo(f.Properties.Duration.TotalSeconds, f.Properties.AudioBitrate)
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is TagLib.CorruptFileException OrElse TypeOf ex Is TagLib.UnsupportedFormatException
            Return Nothing
        End Try
    End Function
End Class
