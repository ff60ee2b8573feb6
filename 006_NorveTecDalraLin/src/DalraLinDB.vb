' Wraps a SQL Server Compact database file that holds audio file rows, playlist rows, an ID3v1
' genre lookup table and podcast subscription rows, and maps those rows to and from the nested
' table classes. The constructor opens one connection and one command object. Nearly every query
' or update then reuses that single command by clearing its parameters and replacing its text, so
' calls must run one at a time and a reader from one call must be closed before the next call
' starts. Reads go through FillAudioFileFields or FillPlaylistFileFields, which match columns by
' name, so any subset of columns can be selected. WhereClause turns a list of conditions into
' numbered SQL fragments and typed parameters for the filtered list queries, and album art moves
' between Bitmap and JPEG bytes through the shared conversion helpers.
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports NorveTec.DalraLin.Playlists


Public Class DalraLinDB
    Implements IDisposable

    ''' <summary>
    ''' The single open connection for the lifetime of the object; Dispose closes it, and
    ''' CreateAdHocCommand hands out further commands bound to it.
    ''' </summary>
    Private _connection As SqlCeConnection = Nothing
    ''' <summary>
    ''' Shared command reused by almost every member: each one clears Parameters and overwrites
    ''' CommandText before executing, so whatever a previous call left behind is discarded.
    ''' UpdateAllFileNotFoundStatus reads through its own command because its inner updates reuse
    ''' this one while that reader is still open.
    ''' </summary>
    Private _command As SqlCeCommand = Nothing
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' Type Datetime is Minimum 1753-01-01 12:00:00 AM and Maximum is 9999-12-31 11:59:59 PM
    ' Using Minimum 1900-01-01 12:00:00 AM and Maximum 9999-01-01 12:00:00 AM for storage in Database
    Public Shared ReadOnly Property MinimumDateTime() As DateTime
        Get
            ' Returned as a new value on each read. It is the lower clamp for every date setter in
            ' the nested table classes and the reset value for FileModifyDate, so any earlier date
            ' assigned to a table object reads back as this value.
            Return New DateTime(1900, 1, 1, 0, 0, 0)
        End Get
    End Property
    Public Shared ReadOnly Property MaximumDateTime() As DateTime
        Get
            ' Upper clamp used by the same setters; a later value such as DateTime.MaxValue is
            ' stored in a table object as this value instead.
            Return New DateTime(9999, 1, 1, 0, 0, 0)
        End Get
    End Property

    ''' <summary>
    ''' Opens the database named by Settings.DatabasePath and refuses any file whose Metadata
    ''' DatabaseVersion is not 1. Errors are wrapped twice: a version problem raised in the inner
    ''' Try becomes a DBVersionMismatch exception, and the outer generic Catch wraps that again with
    ''' the UnableToOpenSQLCEDB text. The final message is therefore that text, a space, and then
    ''' the inner message. A MissingMethodException is handled separately, as described in its
    ''' Catch.
    ''' </summary>
    Public Sub New()
        Try
            ' Get path from settings
            Dim path As String = Settings.DatabasePath
            If File.Exists(path) Then
                ' Remove database readonly attribute, if any
                Dim fi As FileInfo = New FileInfo(path)
                If fi.Attributes And FileAttributes.ReadOnly = FileAttributes.ReadOnly Then
                    ' And Not removes only the ReadOnly bit and leaves every other attribute bit
                    ' as it was.
                    fi.Attributes = fi.Attributes And Not FileAttributes.ReadOnly
                End If
                ' Open the database and get the DB version (throw exception if this version of the software can't read this DBVersion)
                _connection = New SqlCeConnection("Data Source=" + path)
                _connection.Open()
                ' The command created here becomes _command, which all later members share; a
                ' Nothing result is turned into a localized exception.
                _command = _connection.CreateCommand()
                If _command Is Nothing Then
                    Throw New Exception(Language.GetLanguageString("DBCommandFailure"))
                End If
                Try
                    ' Metadata stores the version as text in [Value], so it is parsed with
                    ' Integer.Parse; a non-numeric value throws FormatException, which the Catch
                    ' below also reports as a version mismatch.
                    _command.CommandText = "SELECT [Value] FROM [Metadata] WHERE [Key] = 'DatabaseVersion'"
                    Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                        If dbResult.Read() Then
                            Dim dbVer As Integer = Integer.Parse(dbResult.GetString(0))
                            ' Only version 1 is accepted. For example, a stored "2" throws here,
                            ' and after both rewrappings the caller sees the UnableToOpenSQLCEDB
                            ' message followed by the mismatch text.
                            If dbVer <> 1 Then Throw New Exception("DatabaseVersion: " & dbVer)
                        Else
                            ' A Metadata table that lacks the DatabaseVersion row is treated the
                            ' same as a wrong version.
                            Throw New Exception("Row not found (DatabaseVersion): ")
                        End If
                    End Using
                Catch ex As Exception
                    ' Catches every failure of the version query, including a missing Metadata
                    ' table, and keeps the original exception as InnerException.
                    Throw New Exception(Language.GetLanguageString("DBVersionMismatch"), ex)
                End Try
            Else
                ' A missing file is reported with its path appended. This exception also passes
                ' through the outer generic Catch and gains the UnableToOpenSQLCEDB prefix.
                Throw New Exception(Language.GetLanguageString("DBFileNotFound") + " " + path)
            End If
        Catch tae As Threading.ThreadAbortException
            ' Thread abort during exception or go to root form and exit.
        Catch mme As MissingMethodException
            ' SQL CE is not installed
            ' Check for the presence of SQLCE.CAB, offer to install it if present
            If File.Exists(Settings.SQLCECab) Then
                ' If the cab file is present, the user may start it. Whichever button is chosen,
                ' TerminateWithoutReportException then ends construction, and because it is raised
                ' inside a Catch block the generic Catch below does not intercept it.
                Dim result As DialogResult = _
                    MessageBox.Show(Language.GetLanguageString("SQLCENotInstalled_InstallCE"), _
                                    "DalraLin", _
                                    MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question, _
                                    MessageBoxDefaultButton.Button1)
                If result = Windows.Forms.DialogResult.Yes Then
                    Dim pi As New System.Diagnostics.Process()
                    pi.StartInfo.FileName = Settings.SQLCECab
                    ' The started process is not waited for; construction ends right after with
                    ' the terminate exception.
                    pi.Start()
                End If
                Throw New Main.TerminateWithoutReportException()
            Else
                ' Without the cab, the MissingMethodException is wrapped in a localized
                ' SQLCENotInstalled exception, which also bypasses the generic Catch.
                Throw New Exception(Language.GetLanguageString("SQLCENotInstalled"), mme)
            End If
        Catch ex As Exception
            ' Every other failure ends here, including the exceptions thrown deliberately above.
            ' The message is the localized prefix plus the inner message, and the original
            ' exception is kept as InnerException.
            Throw New Exception(Language.GetLanguageString("UnableToOpenSQLCEDB") + " " + ex.Message, ex)
        End Try

        ' Delete SQLCE.CAB file in wceload\cache folder as it is no longer necessary
        If File.Exists(Settings.SQLCECab) Then
            ' Reached only when the Try above did not throw, or when a ThreadAbortException was
            ' swallowed. A failed delete is logged and does not stop the constructor.
            Try
                File.Delete(Settings.SQLCECab)
            Catch ex As Exception
                ErrorLog.WriteToErrorLog("Unable to delete SQL CE Cab: " + ex.ToString())
            End Try
        End If
    End Sub

    Default Public ReadOnly Property GetAudioFileDBData(ByVal where As WhereClause, _
                                      ByVal orderby As String, _
                                      Optional ByVal includeAlbumArt As Boolean = False, _
                                      Optional ByVal includeMD5 As Boolean = False, _
                                      Optional ByVal top As Integer = 0) As List(Of AudioFileTable)
        Get
            Dim result As New List(Of AudioFileTable)
            Dim count As Integer = 0
            _command.Parameters.Clear()
            ' The base column list leaves out the three blob columns. AlbumArt, AlbumArtThumbnail
            ' and MD5Hash are appended only when requested, so callers that leave the flags False
            ' get those fields as Nothing.
            _command.CommandText = "SELECT [FilePath], [Artist], [Title], [Album], [Genre], [Format], [AlbumArtist], [Copyright], [Bitrate], [FileSize], [LengthSeconds], [FileModifyDate], [LastPlayPosition], [Rating], [SkipForMetaPlaylist], [IsPodcast], [LastFoundDate], [Comments], [Year], [TrackNumber], [HasAlbumArt], [AddedDate], [LastPlayedDate], [IsFavorite]"
            If includeAlbumArt = True Then
                _command.CommandText += ", [AlbumArt], [AlbumArtThumbnail]"
            End If
            If includeMD5 = True Then
                _command.CommandText += ", [MD5Hash]"
            End If
            _command.CommandText += " FROM [FileLibrary] WHERE ([NotFound] = 0) "
            If Not where Is Nothing Then
                Dim i As Integer
                For i = 0 To where.Count - 1
                    ' The same index i goes to both SQLCEWhereClause and SQLCEParameter, so the
                    ' placeholder @Pi in the text matches the parameter's name.
                    _command.CommandText += " AND " & where.SQLCEWhereClause(i)
                    _command.Parameters.Add(where.SQLCEParameter(i))
                Next i
            End If
            ' orderby is appended verbatim; for example, "[Artist], [Title]" becomes " ORDER BY
            ' [Artist], [Title]", and an empty string leaves the row order unspecified.
            If orderby.Length > 0 Then
                _command.CommandText += " ORDER BY " + orderby
            End If
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                ' Read runs before the limit test. With top = 2 and five matching rows, the body
                ' runs for rows one and two; a third Read then advances the reader, count < top is
                ' False, and that row is discarded. A top of zero or less skips the limit check.
                Do While dbResult.Read() AndAlso (top <= 0 OrElse count < top)
                    Dim ft As New AudioFileTable()
                    ' The blob fields are set to Nothing explicitly because FillAudioFileFields
                    ' assigns only columns that are present and non-NULL, so unselected or NULL
                    ' blobs keep this value.
                    ft.AlbumArt = Nothing
                    ft.AlbumArtThumbnail = Nothing
                    ft.MD5Hash = Nothing
                    FillAudioFileFields(ft, dbResult)
                    result.Add(ft)
                    count = count + 1
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Single-row overload of the default property. It looks up a FileLibrary row by exact FilePath
    ''' among rows with NotFound = 0 and returns Nothing when none matches. The album-art and MD5
    ''' flags work as in the list overload. FillPlayListEntryFromDB calls it with both flags False,
    ''' so no images are loaded there.
    ''' </summary>
    Default Public ReadOnly Property GetAudioFileDBData(ByVal filepath As String, Optional ByVal includeAlbumArt As Boolean = False, Optional ByVal includeMD5 As Boolean = False) As AudioFileTable
        Get
            Dim result As AudioFileTable = Nothing
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [Artist], [Title], [Album], [Genre], [Format], [AlbumArtist], [Copyright], [Bitrate], [FileSize], [LengthSeconds], [FileModifyDate], [LastPlayPosition], [Rating], [SkipForMetaPlaylist], [IsPodcast], [LastFoundDate], [Comments], [Year], [TrackNumber], [HasAlbumArt], [AddedDate], [LastPlayedDate], [IsFavorite]"
            If includeAlbumArt = True Then
                _command.CommandText += ", [AlbumArt], [AlbumArtThumbnail]"
            End If
            If includeMD5 = True Then
                _command.CommandText += ", [MD5Hash]"
            End If
            _command.CommandText += " FROM [FileLibrary] WHERE (FilePath = @FilePath) AND (NotFound = 0)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                ' Only the first matching row is read; any further rows with the same FilePath are
                ' ignored.
                If dbResult.Read() AndAlso dbResult.FieldCount > 0 Then
                    Dim ft As New AudioFileTable()
                    ft.AlbumArt = Nothing
                    ft.AlbumArtThumbnail = Nothing
                    ft.MD5Hash = Nothing
                    FillAudioFileFields(ft, dbResult)
                    result = ft
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Playlist counterpart of the filtered audio query: it returns PlaylistLibrary rows with
    ''' NotFound = 0 and includes MD5Hash only on request. It uses the same WhereClause numbering
    ''' and the same top rule: zero or less means unlimited, and one extra row is read and discarded
    ''' when the limit ends the loop.
    ''' </summary>
    Public ReadOnly Property GetPlaylistFileDBData(ByVal where As WhereClause, _
                                                   ByVal orderby As String, _
                                                   Optional ByVal includeMD5 As Boolean = False, _
                                                   Optional ByVal top As Integer = 0) As List(Of PlaylistFileTable)
        Get
            Dim result As New List(Of PlaylistFileTable)
            Dim count As Integer = 0
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [Title], [Format], [FileModifyDate], [LastFoundDate], [IsFavorite], [ContainsStreams], [ContainsFiles]"
            If includeMD5 = True Then
                _command.CommandText += ", [MD5Hash]"
            End If
            _command.CommandText += " FROM [PlaylistLibrary] WHERE ([NotFound] = 0) "
            If Not where Is Nothing Then
                Dim i As Integer
                For i = 0 To where.Count - 1
                    _command.CommandText += " AND " & where.SQLCEWhereClause(i)
                    _command.Parameters.Add(where.SQLCEParameter(i))
                Next i
            End If
            If orderby.Length > 0 Then
                _command.CommandText += " ORDER BY " + orderby
            End If
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                Do While dbResult.Read() AndAlso (top <= 0 OrElse count < top)
                    Dim ft As New PlaylistFileTable()
                    ft.MD5Hash = Nothing
                    FillPlaylistFileFields(ft, dbResult)
                    result.Add(ft)
                    count = count + 1
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Reads or writes IsFavorite for one audio row by FilePath, ignoring rows marked NotFound. The
    ''' getter returns False both when the row is absent and when the flag is off, so those two
    ''' cases look the same. The setter runs an UPDATE, which changes nothing when no visible row
    ''' matches; it never inserts a row.
    ''' </summary>
    Public Property IsAudioFileFavorite(ByVal filepath As String) As Boolean
        Get
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [IsFavorite] FROM [FileLibrary] WHERE [FilePath] = @FilePath AND [NotFound] = 0"
            _command.Parameters.Add("FilePath", filepath)
            Using dbResult = _command.ExecuteReader()
                If dbResult.Read() Then
                    Return dbResult.GetBoolean(0)
                End If
            End Using
            Return False
        End Get
        Set(ByVal value As Boolean)
            _command.Parameters.Clear()
            _command.CommandText = "Update [FileLibrary] Set [IsFavorite] = @IsFavorite WHERE [FilePath] = @FilePath AND [NotFound] = 0"
            _command.Parameters.Add("FilePath", filepath)
            _command.Parameters.Add("IsFavorite", value)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for PlaylistLibrary: the getter returns False for a missing or hidden row, and
    ''' the setter only updates an existing row whose NotFound is 0.
    ''' </summary>
    Public Property IsPlaylistFavorite(ByVal filepath As String) As Boolean
        Get
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [IsFavorite] FROM [PlaylistLibrary] WHERE [FilePath] = @FilePath AND [NotFound] = 0"
            _command.Parameters.Add("FilePath", filepath)
            Using dbResult = _command.ExecuteReader()
                If dbResult.Read() Then
                    Return dbResult.GetBoolean(0)
                End If
            End Using
            Return False
        End Get
        Set(ByVal value As Boolean)
            _command.Parameters.Clear()
            _command.CommandText = "Update [PlaylistLibrary] Set [IsFavorite] = @IsFavorite WHERE [FilePath] = @FilePath AND [NotFound] = 0"
            _command.Parameters.Add("FilePath", filepath)
            _command.Parameters.Add("IsFavorite", value)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Single-row playlist lookup by exact FilePath among rows with NotFound = 0; returns Nothing
    ''' when none matches, and loads MD5Hash only when includeMD5 is True.
    ''' </summary>
    Public ReadOnly Property GetPlaylistFileDBData(ByVal filepath As String, Optional ByVal includeMD5 As Boolean = False) As PlaylistFileTable
        Get
            Dim result As PlaylistFileTable = Nothing
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [Title], [Format], [FileModifyDate], [LastFoundDate], [IsFavorite], [ContainsStreams], [ContainsFiles]"
            If includeMD5 = True Then
                _command.CommandText += ", [MD5Hash]"
            End If
            _command.CommandText += " FROM [PlaylistLibrary] WHERE (FilePath = @FilePath) AND (NotFound = 0)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read() AndAlso dbResult.FieldCount > 0 Then
                    Dim ft As New PlaylistFileTable()
                    ft.MD5Hash = Nothing
                    FillPlaylistFileFields(ft, dbResult)
                    result = ft
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Copies each non-NULL column of the reader's current row into ft, matching on the column name
    ''' after trimming and upper-casing. Column order and the selected subset therefore do not
    ''' matter, and unknown names are skipped. A NULL column leaves the class default, such as ""
    ''' for strings or MinimumDateTime for dates. Values pass through the property setters, so
    ''' strings are truncated (Artist to 100 characters, for example) and dates are clamped into the
    ''' MinimumDateTime to MaximumDateTime range.
    ''' </summary>
    Private Sub FillAudioFileFields(ByRef ft As AudioFileTable, ByVal result As SqlCeDataReader)
        Dim i As Integer
        For i = 0 To result.FieldCount - 1
            If result.IsDBNull(i) = False Then
                Dim fieldname As String = result.GetName(i).Trim().ToUpper()
                Select Case fieldname
                    Case "FILEPATH"
                        ft.FilePath = result.GetString(i)
                    Case "ARTIST"
                        ft.Artist = result.GetString(i)
                    Case "TITLE"
                        ft.Title = result.GetString(i)
                    Case "ALBUM"
                        ft.Album = result.GetString(i)
                    Case "GENRE"
                        ft.Genre = result.GetString(i)
                    Case "FORMAT"
                        ft.Format = result.GetString(i)
                    Case "ALBUMARTIST"
                        ft.AlbumArtist = result.GetString(i)
                    Case "COPYRIGHT"
                        ft.Copyright = result.GetString(i)
                    Case "BITRATE"
                        ft.Bitrate = result.GetInt32(i)
                    Case "FILESIZE"
                        ft.FileSize = result.GetInt32(i)
                    Case "LENGTHSECONDS"
                        ft.LengthSeconds = result.GetInt32(i)
                    Case "ALBUMART"
                        Dim bytes As Byte()
                        ' GetBytes with a Nothing buffer returns the field's length without
                        ' copying anything. The array is sized to that length, a second call
                        ' copies the data, and the bytes are then decoded into a new Bitmap.
                        Dim rsize As Long = result.GetBytes(i, 0, Nothing, 0, 0)
                        bytes = New Byte(CInt(rsize) - 1) {}
                        result.GetBytes(i, 0, bytes, 0, rsize)
                        ft.AlbumArt = ConvertByteArrayToBitmap(bytes)
                    Case "ALBUMARTTHUMBNAIL"
                        Dim bytes As Byte()
                        ' Same two-step read, length first and then copy, for the thumbnail.
                        Dim rsize As Long = result.GetBytes(i, 0, Nothing, 0, 0)
                        bytes = New Byte(CInt(rsize) - 1) {}
                        result.GetBytes(i, 0, bytes, 0, rsize)
                        ft.AlbumArtThumbnail = ConvertByteArrayToBitmap(bytes)
                    Case "HASALBUMART"
                        ft.HasAlbumArt = result.GetBoolean(i)
                    Case "FILEMODIFYDATE"
                        ft.FileModifyDate = result.GetDateTime(i)
                    Case "LASTPLAYPOSITION"
                        ft.LastPlayPosition = result.GetInt32(i)
                    Case "RATING"
                        ' Read with GetByte, so the property's range is 0 to 255.
                        ft.Rating = result.GetByte(i)
                    Case "SKIPFORMETAPLAYLIST"
                        ft.SkipForMetaPlaylist = result.GetBoolean(i)
                    Case "ISPODCAST"
                        ft.IsPodcast = result.GetBoolean(i)
                    Case "MD5HASH"
                        Dim bytes As Byte()
                        ' The hash is kept as raw bytes; for an MD5 digest rsize is 16, and New
                        ' Byte(15) gives a 16-element array.
                        Dim rsize As Long = result.GetBytes(i, 0, Nothing, 0, 0)
                        bytes = New Byte(CInt(rsize) - 1) {}
                        result.GetBytes(i, 0, bytes, 0, rsize)
                        ft.MD5Hash = bytes
                    Case "LASTFOUNDDATE"
                        ft.LastFoundDate = result.GetDateTime(i)
                    Case "ADDEDDATE"
                        ' AddedDate has no public setter, so the Friend SetAddedDate is used; it
                        ' clamps the date like the other date setters.
                        ft.SetAddedDate(result.GetDateTime(i))
                    Case "LASTPLAYEDDATE"
                        ft.LastPlayedDate = result.GetDateTime(i)
                    Case "COMMENTS"
                        ft.Comments = result.GetString(i)
                    Case "YEAR"
                        ft.Year = result.GetInt32(i)
                    Case "TRACKNUMBER"
                        ft.TrackNumber = result.GetInt32(i)
                    Case "ISFAVORITE"
                        ' IsFavorite is typed Object on AudioFileTable; the Boolean read here is
                        ' stored through CBool.
                        ft.IsFavorite = result.GetBoolean(i)
                End Select
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Playlist counterpart of FillAudioFileFields: it matches trimmed, upper-cased column names,
    ''' skips NULLs and ignores unknown names. Title is stored without truncation, while FilePath
    ''' and Format pass through truncating setters.
    ''' </summary>
    Private Sub FillPlaylistFileFields(ByRef ft As PlaylistFileTable, ByVal result As SqlCeDataReader)
        Dim i As Integer
        For i = 0 To result.FieldCount - 1
            If result.IsDBNull(i) = False Then
                Dim fieldname As String = result.GetName(i).Trim().ToUpper()
                Select Case fieldname
                    Case "TITLE"
                        ft.Title = result.GetString(i)
                    Case "FILEPATH"
                        ft.FilePath = result.GetString(i)
                    Case "FORMAT"
                        ft.Format = result.GetString(i)
                    Case "FILEMODIFYDATE"
                        ft.FileModifyDate = result.GetDateTime(i)
                    Case "MD5HASH"
                        Dim bytes As Byte()
                        Dim rsize As Long = result.GetBytes(i, 0, Nothing, 0, 0)
                        ' Same length-then-copy read as the audio filler; a 16-byte digest gives a
                        ' 16-element array.
                        bytes = New Byte(CInt(rsize) - 1) {}
                        result.GetBytes(i, 0, bytes, 0, rsize)
                        ft.MD5Hash = bytes
                    Case "LASTFOUNDDATE"
                        ft.LastFoundDate = result.GetDateTime(i)
                    Case "CONTAINSFILES"
                        ft.ContainsFiles = result.GetBoolean(i)
                    Case "CONTAINSSTREAMS"
                        ft.ContainsStreams = result.GetBoolean(i)
                    Case "ISFAVORITE"
                        ft.IsFavorite = result.GetBoolean(i)
                End Select
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Loads only FilePath, Album and TrackNumber for a visible row. Because the filler works by
    ''' column name, every other field keeps its class default (Artist is "" and HasAlbumArt is
    ''' False, for example), so writing this result back with UpdateAudioFileDBData would overwrite
    ''' those columns with the defaults.
    ''' </summary>
    Public ReadOnly Property GetAudioFileAlbumAndTrackNumber(ByVal filepath As String) As AudioFileTable
        Get
            Dim result As AudioFileTable = Nothing
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [Album], [TrackNumber] FROM [FileLibrary] WHERE (FilePath = @FilePath) AND (NotFound = 0)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read AndAlso dbResult.FieldCount > 0 Then
                    Dim ft As New AudioFileTable()
                    ft.AlbumArt = Nothing
                    ft.AlbumArtThumbnail = Nothing
                    ft.MD5Hash = Nothing
                    FillAudioFileFields(ft, dbResult)
                    result = ft
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Moves an audio row from oldName to newName. Any row already stored under newName, whether
    ''' marked NotFound or not, is deleted first, so after the UPDATE only one row carries that
    ''' path. Returns "" on success or the exception text when SQL CE raises SqlCeException; other
    ''' exception types propagate. If no row has oldName, the UPDATE changes nothing, but an earlier
    ''' row under newName has already been removed.
    ''' </summary>
    Public Function RenameFileDatabaseEntry(ByVal oldName As String, ByVal newName As String) As String
        Dim result As String = ""
        Try
            ' Verify that the newName entry does not exist already.  If it does exist, delete the existing entry
            Dim exists As Boolean = False
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath] FROM [FileLibrary] WHERE ([FilePath] = @NewPath)"
            _command.Parameters.Add("@NewPath", newName)
            ' The reader is disposed at End Using before _command gets new text for the DELETE;
            ' every reuse of the shared command depends on this order.
            Using dbResult As SqlCeDataReader = _command.ExecuteReader
                If dbResult.Read Then exists = True
            End Using
            If exists Then
                _command.Parameters.Clear()
                _command.CommandText = "DELETE FROM [FileLibrary] WHERE ([FilePath] = @NewPath)"
                _command.Parameters.Add("@NewPath", newName)
                _command.ExecuteNonQuery()
            End If
            ' Rename entry from OldName to Newname
            _command.Parameters.Clear()
            ' Both parameters are named, so the order in which they are added need not follow
            ' their order in the SQL.
            _command.CommandText = "UPDATE [FileLibrary] SET [FilePath] = @NewPath WHERE ([FilePath] = @OldPath)"
            _command.Parameters.Add("@OldPath", oldName)
            _command.Parameters.Add("@NewPath", newName)
            _command.ExecuteNonQuery()

        Catch ex As SqlCeException
            result = ex.ToString
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Playlist twin of RenameFileDatabaseEntry, with the same delete-then-update order and the
    ''' same result: "" on success or the exception text.
    ''' </summary>
    Public Function RenamePlaylistDatabaseEntry(ByVal oldName As String, ByVal newName As String) As String
        Dim result As String = ""

        Try
            ' Verify that the newName entry does not exist already.  If it does exist, delete the existing entry
            Dim exists As Boolean = False

            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath] FROM [PlaylistLibrary] WHERE ([FilePath] = @NewPath)"
            _command.Parameters.Add("@NewPath", newName)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader
                If dbResult.Read Then exists = True
            End Using

            If exists Then
                _command.Parameters.Clear()
                _command.CommandText = "DELETE FROM [PlaylistLibrary] WHERE ([FilePath] = @NewPath)"
                _command.Parameters.Add("@NewPath", newName)
                _command.ExecuteNonQuery()
            End If

            ' Rename entry from OldName to Newname
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [PlaylistLibrary] SET [FilePath] = @NewPath WHERE ([FilePath] = @OldPath)"
            _command.Parameters.Add("@OldPath", oldName)
            _command.Parameters.Add("@NewPath", newName)
            _command.ExecuteNonQuery()

        Catch ex As SqlCeException
            result = ex.ToString
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Lists the path and stored hash of every audio row marked NotFound = 1, in no stated order.
    ''' Each hash is copied into its own array with the length-then-copy GetBytes pattern.
    ''' </summary>
    Public ReadOnly Property GetNotFoundMD5AudioFileHashes() As List(Of MD5FileTable)
        Get
            Dim result As New List(Of MD5FileTable)
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [MD5Hash]"
            _command.CommandText += " FROM [FileLibrary] WHERE (NotFound = 1)"
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                Do While dbResult.Read AndAlso dbResult.FieldCount > 0
                    Dim ft As New MD5FileTable
                    ft.FilePath = dbResult.GetString(0)
                    Dim bytes As Byte()
                    Dim rsize As Long = dbResult.GetBytes(1, 0, Nothing, 0, 0)
                    bytes = New Byte(CInt(rsize) - 1) {}
                    dbResult.GetBytes(1, 0, bytes, 0, rsize)
                    ft.MD5Hash = bytes
                    result.Add(ft)
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Same listing for PlaylistLibrary rows marked NotFound = 1.
    ''' </summary>
    Public ReadOnly Property GetNotFoundMD5PlaylistFileHashes() As List(Of MD5FileTable)
        Get
            Dim result As New List(Of MD5FileTable)
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath], [MD5Hash]"
            _command.CommandText += " FROM [PlaylistLibrary] WHERE (NotFound = 1)"
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                Do While dbResult.Read AndAlso dbResult.FieldCount > 0
                    Dim ft As New MD5FileTable
                    ft.FilePath = dbResult.GetString(0)
                    Dim bytes As Byte()
                    Dim rsize As Long = dbResult.GetBytes(1, 0, Nothing, 0, 0)
                    bytes = New Byte(CInt(rsize) - 1) {}
                    dbResult.GetBytes(1, 0, bytes, 0, rsize)
                    ft.MD5Hash = bytes
                    result.Add(ft)
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Loads only the full-size AlbumArt blob for a path and skips the NotFound filter that the
    ''' record queries use, so it also returns art for rows marked not found. Returns Nothing when
    ''' no row matches or the column is NULL; otherwise the stored bytes are decoded into a new
    ''' Bitmap.
    ''' </summary>
    Public ReadOnly Property GetAlbumArtLargeByFilePath(ByVal filepath As String) As Bitmap
        Get
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [AlbumArt] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read() AndAlso dbResult.FieldCount = 1 AndAlso dbResult.IsDBNull(0) = False Then
                    Dim bytes As Byte()
                    Dim rsize As Long = dbResult.GetBytes(0, 0, Nothing, 0, 0)
                    bytes = New Byte(CInt(rsize) - 1) {}
                    dbResult.GetBytes(0, 0, bytes, 0, rsize)
                    Return ConvertByteArrayToBitmap(bytes)
                End If
            End Using
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Thumbnail counterpart, with the same rules: no NotFound filter, and Nothing for a missing
    ''' row or a NULL column.
    ''' </summary>
    Public ReadOnly Property GetAlbumArtThumbnailByFilePath(ByVal filepath As String) As Bitmap
        Get
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [AlbumArtThumbnail] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read() AndAlso dbResult.FieldCount = 1 AndAlso dbResult.IsDBNull(0) = False Then
                    Dim bytes As Byte()
                    Dim rsize As Long = dbResult.GetBytes(0, 0, Nothing, 0, 0)
                    bytes = New Byte(CInt(rsize) - 1) {}
                    dbResult.GetBytes(0, 0, bytes, 0, rsize)
                    Return ConvertByteArrayToBitmap(bytes)
                End If
            End Using
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns every FilePath in FileLibrary, including rows marked NotFound, in no specified
    ''' order.
    ''' </summary>
    Public ReadOnly Property GetAllFilePaths() As List(Of String)
        Get
            Dim result As New List(Of String)
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FilePath] FROM FileLibrary"
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                Do While dbResult.Read()
                    result.Add(dbResult.GetString(0))
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Sets NotFound on rows with exactly this FilePath. True hides the row from the record
    ''' queries, which filter on NotFound = 0, and makes it eligible for
    ''' DeleteFileDBNotFoundOlderThan.
    ''' </summary>
    Public WriteOnly Property SetAudioFileNotFoundStatus(ByVal filepath As String) As Boolean
        Set(ByVal value As Boolean)
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [FileLibrary] SET [NotFound] = @NotFound WHERE ([FilePath] = @FilePath)"
            _command.Parameters.Add("@NotFound", value)
            _command.Parameters.Add("@FilePath", filepath)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Playlist counterpart: it sets NotFound on PlaylistLibrary rows with exactly this path.
    ''' </summary>
    Public WriteOnly Property SetPlaylistFileNotFoundStatus(ByVal filepath As String) As Boolean
        Set(ByVal value As Boolean)
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [PlaylistLibrary] SET [NotFound] = @NotFound WHERE ([FilePath] = @FilePath)"
            _command.Parameters.Add("@NotFound", value)
            _command.Parameters.Add("@FilePath", filepath)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Updates the NotFound status for every file in the database
    ''' </summary>
    Public Sub UpdateAllFileNotFoundStatus()
        _command.Parameters.Clear()
        ' A separate command reads the path list because each pass of the loop calls
        ' SetAudioFileNotFoundStatus or SetPlaylistFileNotFoundStatus, which replace _command's
        ' text while this reader is still open.
        Using dbCommand As SqlCeCommand = _connection.CreateCommand()
            dbCommand.CommandText = "SELECT [FilePath] FROM FileLibrary"
            Using dbResult As SqlCeDataReader = dbCommand.ExecuteReader()
                Do While dbResult.Read()
                    If dbResult.FieldCount = 1 Then
                        Dim path As String = dbResult.GetString(0)
                        ' Each row's NotFound becomes the negation of
                        ' Library.Monitor.IsFileInScanPathAndExists for that path under the
                        ' current scan and exclude settings, so this pass can also switch rows
                        ' back to 0.
                        SetAudioFileNotFoundStatus(path) = _
                            Not Library.Monitor.IsFileInScanPathAndExists(path, Settings.LibraryScanPaths, Settings.LibraryExcludePaths)
                    End If
                Loop
            End Using
            ' The same separate command is reused for the second query only after the first reader
            ' has been disposed.
            dbCommand.CommandText = "SELECT [FilePath] FROM PlaylistLibrary"
            Using dbResult As SqlCeDataReader = dbCommand.ExecuteReader()
                Do While dbResult.Read()
                    If dbResult.FieldCount = 1 Then
                        Dim path As String = dbResult.GetString(0)
                        SetPlaylistFileNotFoundStatus(path) = _
                            Not Library.Monitor.IsFileInScanPathAndExists(path, Settings.LibraryScanPaths, Settings.LibraryExcludePaths)
                    End If
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes LastFoundDate for one audio row without the clamping that the table classes apply, so
    ''' the value reaches SQL unchanged.
    ''' </summary>
    Public WriteOnly Property SetAudioFileLastFoundDate(ByVal filepath As String) As DateTime
        Set(ByVal value As DateTime)
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [FileLibrary] SET [LastFoundDate] = @LastFoundDate WHERE (([FilePath] = @FilePath))"
            _command.Parameters.Add("@LastFoundDate", value)
            _command.Parameters.Add("@FilePath", filepath)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Playlist counterpart; the date is likewise written without clamping.
    ''' </summary>
    Public WriteOnly Property SetPlaylistFileLastFoundDate(ByVal filepath As String) As DateTime
        Set(ByVal value As DateTime)
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [PlaylistLibrary] SET [LastFoundDate] = @LastFoundDate WHERE (([FilePath] = @FilePath))"
            _command.Parameters.Add("@LastFoundDate", value)
            _command.Parameters.Add("@FilePath", filepath)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Writes FileModifyDate for one audio row by path, without clamping and whether or not the row
    ''' is marked NotFound.
    ''' </summary>
    Public WriteOnly Property SetAudioFileModifyDate(ByVal filepath As String) As DateTime
        Set(ByVal value As DateTime)
            _command.Parameters.Clear()
            _command.CommandText = "UPDATE [FileLibrary] SET [FileModifyDate] = @FileModifyDate WHERE (([FilePath] = @FilePath))"
            _command.Parameters.Add("@FileModifyDate", value)
            _command.Parameters.Add("@FilePath", filepath)
            _command.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Inserts a new visible audio row (NotFound 0) from ft. AddedDate is always DateTime.Now, not
    ''' ft.AddedDate, and MD5Hash becomes DB NULL when ft has none. Album art is stored as JPEG
    ''' bytes through ConvertBitmapToByteArray, and HasAlbumArt is True as soon as either bitmap is
    ''' present; with neither bitmap, both image columns are NULL and HasAlbumArt is False.
    ''' </summary>
    Public Sub InsertAudioFileDBData(ByVal ft As AudioFileTable)
        _command.Parameters.Clear()
        _command.CommandText = "INSERT INTO FileLibrary (FilePath, Artist, Title, Album, Genre, Format, AlbumArtist, Copyright, " + _
                               "Bitrate, FileSize, LengthSeconds, FileModifyDate, LastPlayPosition, Rating, " + _
                               "SkipForMetaPlaylist, IsPodcast, MD5Hash, LastFoundDate, Comments, Year, " + _
                               "NotFound, TrackNumber, AlbumArt, AlbumArtThumbnail, HasAlbumArt, AddedDate, LastPlayedDate, IsFavorite) " + _
                               "VALUES (@FilePath, @Artist, @Title, @Album, @Genre, @Format, @AlbumArtist, @Copyright, " + _
                               "@Bitrate, @FileSize, @LengthSeconds, @FileModifyDate, @LastPlayPosition, @Rating, " + _
                               "@SkipForMetaPlaylist, @IsPodcast, @MD5Hash, @LastFoundDate, @Comments, @Year, " + _
                               "0, @TrackNumber, @AlbumArt, @AlbumArtThumbnail, @HasAlbumArt, @AddedDate, @LastPlayedDate, @IsFavorite)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Artist", ft.Artist)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Album", ft.Album)
        _command.Parameters.Add("@Genre", ft.Genre)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@AlbumArtist", ft.AlbumArtist)
        _command.Parameters.Add("@Copyright", ft.Copyright)
        _command.Parameters.Add("@Bitrate", ft.Bitrate)
        _command.Parameters.Add("@FileSize", ft.FileSize)
        _command.Parameters.Add("@LengthSeconds", ft.LengthSeconds)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@LastPlayPosition", ft.LastPlayPosition)
        _command.Parameters.Add("@Rating", ft.Rating)
        _command.Parameters.Add("@SkipForMetaPlaylist", ft.SkipForMetaPlaylist)
        _command.Parameters.Add("@IsPodcast", ft.IsPodcast)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@AddedDate", DateTime.Now())
        _command.Parameters.Add("@LastPlayedDate", ft.LastPlayedDate)
        _command.Parameters.Add("@Comments", ft.Comments)
        _command.Parameters.Add("@Year", ft.Year)
        _command.Parameters.Add("@TrackNumber", ft.TrackNumber)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        If ft.MD5Hash Is Nothing Then
            _command.Parameters.Add("@MD5Hash", DBNull.Value)
        Else
            _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        End If
        If ft.AlbumArt Is Nothing AndAlso ft.AlbumArtThumbnail Is Nothing Then
            ' DBNull.Value alone gives no type to infer, so the image parameters are declared
            ' explicitly as SqlDbType.Image.
            _command.Parameters.Add("@AlbumArt", SqlDbType.Image).Value = DBNull.Value
            _command.Parameters.Add("@AlbumArtThumbnail", SqlDbType.Image).Value = DBNull.Value
            _command.Parameters.Add("@HasAlbumArt", False)
        Else
            ' Each bitmap is re-encoded as JPEG here; a bitmap that is Nothing converts to
            ' Nothing.
            _command.Parameters.Add("@AlbumArt", SqlDbType.Image).Value = ConvertBitmapToByteArray(ft.AlbumArt)
            _command.Parameters.Add("@AlbumArtThumbnail", SqlDbType.Image).Value = ConvertBitmapToByteArray(ft.AlbumArtThumbnail)
            _command.Parameters.Add("@HasAlbumArt", True)
        End If
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts a visible playlist row; MD5Hash is sent as DB NULL when ft has none, and NotFound is
    ''' the literal 0.
    ''' </summary>
    Public Sub InsertPlaylistFileDBData(ByVal ft As PlaylistFileTable)
        _command.Parameters.Clear()
        _command.CommandText = "INSERT INTO PlaylistLibrary (FilePath, Title, Format, FileModifyDate, LastFoundDate, " + _
                               "IsFavorite, ContainsFiles, ContainsStreams, MD5Hash, NotFound) " + _
                               "VALUES (@FilePath, @Title, @Format, @FileModifyDate, @LastFoundDate, " + _
                               "@IsFavorite, @ContainsFiles, @ContainsStreams, @MD5Hash, 0)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        _command.Parameters.Add("@ContainsFiles", ft.ContainsFiles)
        _command.Parameters.Add("@ContainsStreams", ft.ContainsStreams)
        If ft.MD5Hash Is Nothing Then
            _command.Parameters.Add("@MD5Hash", DBNull.Value)
        Else
            _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        End If
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Same insert as InsertAudioFileDBData, but it leaves out both image columns and stores
    ''' HasAlbumArt as False whatever bitmaps ft holds, so no JPEG encoding takes place.
    ''' </summary>
    Public Sub InsertAudioFileDBDataNoAlbumArt(ByVal ft As AudioFileTable)
        _command.Parameters.Clear()
        _command.CommandText = "INSERT INTO FileLibrary (FilePath, Artist, Title, Album, Genre, Format, AlbumArtist, Copyright, " + _
                               "Bitrate, FileSize, LengthSeconds, FileModifyDate, LastPlayPosition, Rating, " + _
                               "SkipForMetaPlaylist, IsPodcast, MD5Hash, LastFoundDate, Comments, Year, " + _
                               "NotFound, TrackNumber, HasAlbumArt, AddedDate, LastPlayedDate, IsFavorite) " + _
                               "VALUES (@FilePath, @Artist, @Title, @Album, @Genre, @Format, @AlbumArtist, @Copyright, " + _
                               "@Bitrate, @FileSize, @LengthSeconds, @FileModifyDate, @LastPlayPosition, @Rating, " + _
                               "@SkipForMetaPlaylist, @IsPodcast, @MD5Hash, @LastFoundDate, @Comments, @Year, " + _
                               "0, @TrackNumber, @HasAlbumArt, @AddedDate, @LastPlayedDate, @IsFavorite)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Artist", ft.Artist)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Album", ft.Album)
        _command.Parameters.Add("@Genre", ft.Genre)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@AlbumArtist", ft.AlbumArtist)
        _command.Parameters.Add("@Copyright", ft.Copyright)
        _command.Parameters.Add("@Bitrate", ft.Bitrate)
        _command.Parameters.Add("@FileSize", ft.FileSize)
        _command.Parameters.Add("@LengthSeconds", ft.LengthSeconds)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@LastPlayPosition", ft.LastPlayPosition)
        _command.Parameters.Add("@Rating", ft.Rating)
        _command.Parameters.Add("@SkipForMetaPlaylist", ft.SkipForMetaPlaylist)
        _command.Parameters.Add("@IsPodcast", ft.IsPodcast)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@AddedDate", DateTime.Now())
        _command.Parameters.Add("@LastPlayedDate", ft.LastPlayedDate)
        _command.Parameters.Add("@Comments", ft.Comments)
        _command.Parameters.Add("@Year", ft.Year)
        _command.Parameters.Add("@TrackNumber", ft.TrackNumber)
        _command.Parameters.Add("@HasAlbumArt", False)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        If ft.MD5Hash Is Nothing Then
            _command.Parameters.Add("@MD5Hash", DBNull.Value)
        Else
            _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        End If
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Overwrites the metadata of the row whose FilePath equals ft.FilePath, sets NotFound back to
    ''' 0, and re-encodes album art the same way as InsertAudioFileDBData. If no row has that path,
    ''' nothing changes and no row is created.
    ''' </summary>
    Public Sub UpdateAudioFileDBData(ByVal ft As AudioFileTable)
        _command.Parameters.Clear()
        ' Update does not include LastPlayPosition, Skipformetaplaylist, addeddate, lastplayeddate
        _command.CommandText = "UPDATE FileLibrary SET Artist = @Artist, Title = @Title, Album = @Album, " + _
                               "Genre = @Genre, Format = @Format, AlbumArtist = @AlbumArtist, " + _
                               "Copyright = @Copyright, Bitrate = @Bitrate, FileSize = @FileSize, " + _
                               "LengthSeconds = @LengthSeconds, FileModifyDate = @FileModifyDate, " + _
                               "Rating = @Rating, IsPodcast = @IsPodcast, LastFoundDate = @LastFoundDate, " + _
                               "Comments = @Comments, Year = @Year, TrackNumber = @TrackNumber, " + _
                               "AlbumArt = @AlbumArt, AlbumArtThumbnail = @AlbumArtThumbnail, " + _
                               "HasAlbumArt = @HasAlbumArt, MD5Hash = @MD5Hash, IsFavorite = @IsFavorite, " + _
                               "NotFound = 0 " + _
                               "WHERE (FilePath = @FilePath)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Artist", ft.Artist)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Album", ft.Album)
        _command.Parameters.Add("@Genre", ft.Genre)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@AlbumArtist", ft.AlbumArtist)
        _command.Parameters.Add("@Copyright", ft.Copyright)
        _command.Parameters.Add("@Bitrate", ft.Bitrate)
        _command.Parameters.Add("@FileSize", ft.FileSize)
        _command.Parameters.Add("@LengthSeconds", ft.LengthSeconds)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@Rating", ft.Rating)
        _command.Parameters.Add("@SkipForMetaPlaylist", ft.SkipForMetaPlaylist)
        _command.Parameters.Add("@IsPodcast", ft.IsPodcast)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@Comments", ft.Comments)
        _command.Parameters.Add("@Year", ft.Year)
        _command.Parameters.Add("@TrackNumber", ft.TrackNumber)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        If ft.MD5Hash Is Nothing Then
            _command.Parameters.Add("@MD5Hash", DBNull.Value)
        Else
            _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        End If
        ' As in the insert, either bitmap being present sets HasAlbumArt to True, and having
        ' neither clears both image columns to NULL.
        If ft.AlbumArt Is Nothing AndAlso ft.AlbumArtThumbnail Is Nothing Then
            _command.Parameters.Add("@AlbumArt", SqlDbType.Image).Value = DBNull.Value
            _command.Parameters.Add("@AlbumArtThumbnail", SqlDbType.Image).Value = DBNull.Value
            _command.Parameters.Add("@HasAlbumArt", False)
        Else
            _command.Parameters.Add("@AlbumArt", SqlDbType.Image).Value = ConvertBitmapToByteArray(ft.AlbumArt)
            _command.Parameters.Add("@AlbumArtThumbnail", SqlDbType.Image).Value = ConvertBitmapToByteArray(ft.AlbumArtThumbnail)
            _command.Parameters.Add("@HasAlbumArt", True)
        End If
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Updates the metadata like UpdateAudioFileDBData but leaves the AlbumArt and
    ''' AlbumArtThumbnail columns as stored. It sets HasAlbumArt to 0 and NotFound to 0.
    ''' </summary>
    Public Sub UpdateAudioFileDBDataNoAlbumArt(ByVal ft As AudioFileTable)
        _command.Parameters.Clear()
        ' Update does not include LastPlayPosition, Skipformetaplaylist, addeddate, lastplayeddate
        _command.CommandText = "UPDATE FileLibrary SET Artist = @Artist, Title = @Title, Album = @Album, " + _
                               "Genre = @Genre, Format = @Format, AlbumArtist = @AlbumArtist, " + _
                               "Copyright = @Copyright, Bitrate = @Bitrate, FileSize = @FileSize, " + _
                               "LengthSeconds = @LengthSeconds, FileModifyDate = @FileModifyDate, " + _
                               "Rating = @Rating, IsPodcast = @IsPodcast, MD5Hash = @MD5Hash, " + _
                               "LastFoundDate = @LastFoundDate, Comments = @Comments, " + _
                               "Year = @Year, TrackNumber = @TrackNumber, IsFavorite = @IsFavorite, " + _
                               "HasAlbumArt = 0, NotFound = 0 WHERE (FilePath = @FilePath)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Artist", ft.Artist)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Album", ft.Album)
        _command.Parameters.Add("@Genre", ft.Genre)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@AlbumArtist", ft.AlbumArtist)
        _command.Parameters.Add("@Copyright", ft.Copyright)
        _command.Parameters.Add("@Bitrate", ft.Bitrate)
        _command.Parameters.Add("@FileSize", ft.FileSize)
        _command.Parameters.Add("@LengthSeconds", ft.LengthSeconds)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@Rating", ft.Rating)
        _command.Parameters.Add("@SkipForMetaPlaylist", ft.SkipForMetaPlaylist)
        _command.Parameters.Add("@IsPodcast", ft.IsPodcast)
        _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@Comments", ft.Comments)
        _command.Parameters.Add("@Year", ft.Year)
        _command.Parameters.Add("@TrackNumber", ft.TrackNumber)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Updates the playlist row with ft.FilePath. FilePath appears in both SET and WHERE with the
    ''' same value, so this call cannot change the path; UpdatePlaylistFileDBFilePath does that.
    ''' NotFound is reset to 0.
    ''' </summary>
    Public Sub UpdatePlaylistFileDBData(ByVal ft As PlaylistFileTable)
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE PlaylistLibrary SET FilePath = @FilePath, Title = @Title, Format = @Format, " + _
                               "FileModifyDate = @FileModifyDate, LastFoundDate = @LastFoundDate, IsFavorite = @IsFavorite, " + _
                               "ContainsFiles = @ContainsFiles, ContainsStreams = @ContainsStreams, " + _
                               "MD5Hash = @MD5Hash, NotFound = 0 WHERE (FilePath = @FilePath)"
        _command.Parameters.Add("@FilePath", ft.FilePath)
        _command.Parameters.Add("@Title", ft.Title)
        _command.Parameters.Add("@Format", ft.Format)
        _command.Parameters.Add("@FileModifyDate", ft.FileModifyDate)
        _command.Parameters.Add("@LastFoundDate", ft.LastFoundDate)
        _command.Parameters.Add("@IsFavorite", ft.IsFavorite)
        _command.Parameters.Add("@ContainsFiles", ft.ContainsFiles)
        _command.Parameters.Add("@ContainsStreams", ft.ContainsStreams)
        If ft.MD5Hash Is Nothing Then
            _command.Parameters.Add("@MD5Hash", DBNull.Value)
        Else
            _command.Parameters.Add("@MD5Hash", ft.MD5Hash)
        End If
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Removes rows from both tables only when both conditions hold: NotFound = 1 and LastFoundDate
    ''' earlier than dt. Example: with dt thirty days before now, a NotFound row last found forty
    ''' days ago is deleted, one last found ten days ago is kept, and a visible row is kept whatever
    ''' its date.
    ''' </summary>
    Public Sub DeleteFileDBNotFoundOlderThan(ByVal dt As DateTime)
        ' Delete files in audio file db older (earlier than) than datetime
        _command.Parameters.Clear()
        _command.CommandText = "DELETE FROM FileLibrary WHERE (LastFoundDate < @DeleteOlderEntriesThanDate) AND (NotFound = 1)"
        _command.Parameters.Add("@DeleteOlderEntriesThanDate", dt)
        _command.ExecuteNonQuery()
        ' Delete files in playlist file db older (earlier than) than datetime
        _command.Parameters.Clear()
        _command.CommandText = "DELETE FROM PlaylistLibrary WHERE (LastFoundDate < @DeleteOlderEntriesThanDate) AND (NotFound = 1)"
        _command.Parameters.Add("@DeleteOlderEntriesThanDate", dt)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Renames an audio path without the check for an existing newpath row that
    ''' RenameFileDatabaseEntry performs, and without catching errors.
    ''' </summary>
    Public Sub UpdateAudioFileDBFilePath(ByVal oldpath As String, ByVal newpath As String)
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE FileLibrary SET FilePath = @NewFilePath WHERE (FilePath = @OldFilePath)"
        _command.Parameters.Add("@NewFilePath", newpath)
        _command.Parameters.Add("@OldFilePath", oldpath)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Playlist counterpart; it changes only FilePath.
    ''' </summary>
    Public Sub UpdatePlaylistFileDBFilePath(ByVal oldpath As String, ByVal newpath As String)
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE PlaylistLibrary SET FilePath = @NewFilePath WHERE (FilePath = @OldFilePath)"
        _command.Parameters.Add("@NewFilePath", newpath)
        _command.Parameters.Add("@OldFilePath", oldpath)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Overload that sets Title in the same statement as the new path.
    ''' </summary>
    Public Sub UpdatePlaylistFileDBFilePath(ByVal oldpath As String, ByVal newpath As String, ByVal newtitle As String)
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE PlaylistLibrary SET FilePath = @NewFilePath, Title = @Title WHERE (FilePath = @OldFilePath)"
        _command.Parameters.Add("@Title", newtitle)
        _command.Parameters.Add("@NewFilePath", newpath)
        _command.Parameters.Add("@OldFilePath", oldpath)
        _command.ExecuteNonQuery()
    End Sub
    '
    ' Updates the lastplayposition of the associated file in the FileLibrary
    '
    Public Sub UpdateLastPlayPosition(ByVal path As String, ByVal position As Integer)
        ' cannot be less than 0
        If position < 0 Then position = 0

        _command.Parameters.Clear()
        ' The update does not filter on NotFound, so hidden rows have their position stored as
        ' well.
        _command.CommandText = "UPDATE [FileLibrary] SET [LastPlayPosition] = @Position WHERE (FilePath = @FilePath)"
        _command.Parameters.Add("@FilePath", path)
        _command.Parameters.Add("@Position", position)
        _command.ExecuteNonQuery()
    End Sub
    '
    ' Sets the lastplayeddate of the associated file in the FileLibrary to the current time
    '
    Public Sub UpdateLastPlayedDateToNow(ByVal path As String)
        _command.Parameters.Clear()
        ' Stores the current local time from DateTime.Now, unclamped.
        _command.CommandText = "UPDATE [FileLibrary] SET [LastPlayedDate] = @LastPlayedDate WHERE (FilePath = @FilePath)"
        _command.Parameters.Add("@FilePath", path)
        _command.Parameters.Add("@LastPlayedDate", DateTime.Now)
        _command.ExecuteNonQuery()
    End Sub
    '
    ' Returns lastplayposition (duration in milliseconds) from file table
    '
    ' This should not throw an exception but just log errors and return 0
    '
    Public ReadOnly Property GetLastPlayPosition(ByVal path As String) As Integer
        Get
            Dim result As Integer = 0
            Dim o As Object
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [LastPlayPosition] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", path)
            ' ExecuteScalar gives Nothing when no row matches, which leaves 0. A NULL column comes
            ' back as DBNull.Value, whose conversion to Integer throws InvalidCastException; that
            ' exception is logged and also leaves 0.
            o = _command.ExecuteScalar()
            If o Is Nothing = False Then
                Try
                    result = CType(o, Integer)
                Catch ex As Exception
                    ErrorLog.WriteToErrorLog("GetLastPlayPosition :: Query Failed" + vbCrLf + ex.ToString())
                End Try
            End If
            Return result
        End Get
    End Property
    '
    ' Returns Genre Name from index in table ID3V1Genre
    '
    ' This should not throw an exception but log any errors and return blank string
    '
    Public ReadOnly Property GetID3V1GenreByIndex(ByVal index As Integer) As String
        Get
            Dim result As String = ""
            Dim o As Object
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [Genre] FROM [ID3V1Genre] WHERE [Index] = @Index"
            _command.Parameters.Add("@Index", index)
            ' No matching row gives Nothing and keeps "". A NULL Genre comes back as DBNull.Value,
            ' whose ToString is also "", so both cases return the same empty string.
            o = _command.ExecuteScalar()
            If o Is Nothing = False Then
                Try
                    result = o.ToString()
                Catch ex As Exception
                    ErrorLog.WriteToErrorLog("GetID3V1GenreByIndex :: Query Failed" + vbCrLf + ex.ToString())
                End Try
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Reads IsPodcast for a path, including rows marked NotFound, and returns False when no row
    ''' exists.
    ''' </summary>
    Public ReadOnly Property IsFilePodcast(ByVal filepath As String) As Boolean
        Get
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [IsPodcast] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read AndAlso dbResult.FieldCount = 1 Then
                    Return dbResult.GetBoolean(0)
                End If
            End Using
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same query, but it returns Nothing when no row exists, so callers can tell an unknown path
    ''' from a known non-podcast.
    ''' </summary>
    Public ReadOnly Property IsFilePodcastTristate(ByVal filepath As String) As Boolean?
        Get
            Dim result As Boolean? = Nothing
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [IsPodcast] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read AndAlso dbResult.FieldCount = 1 Then
                    Return dbResult.GetBoolean(0)
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Has three possible results. It returns the stored FileModifyDate for a visible row. It
    ''' returns DateTime.MinValue when no row exists, or when the row is NotFound and
    ''' includeNotFoundFiles is False. It returns DateTime.MinValue plus one tick when the row is
    ''' NotFound and includeNotFoundFiles is True. Both special values lie below MinimumDateTime,
    ''' the floor the table classes clamp to, so callers can test for them.
    ''' </summary>
    Public ReadOnly Property GetAudioFileLastModifyDate(ByVal filepath As String, Optional ByVal includeNotFoundFiles As Boolean = False) As DateTime
        Get
            Dim result As DateTime = DateTime.MinValue
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FileModifyDate], [NotFound] FROM [FileLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read AndAlso dbResult.FieldCount = 2 Then
                    If dbResult.GetBoolean(1) = True Then
                        ' Example: a row with NotFound = 1 and includeNotFoundFiles True yields a
                        ' DateTime of tick 1; with the flag False the result stays at tick 0, the
                        ' same as a missing row.
                        If includeNotFoundFiles Then result = New DateTime(DateTime.MinValue.Ticks + 1)
                    Else
                        result = dbResult.GetDateTime(0)
                    End If
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Playlist counterpart with the same three outcomes and the same special values.
    ''' </summary>
    Public ReadOnly Property GetPlaylistFileLastModifyDate(ByVal filepath As String, Optional ByVal includeNotFoundFiles As Boolean = False) As DateTime
        Get
            Dim result As DateTime = DateTime.MinValue
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [FileModifyDate], [NotFound] FROM [PlaylistLibrary] WHERE (FilePath = @FilePath)"
            _command.Parameters.Add("@FilePath", filepath)
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                If dbResult.Read AndAlso dbResult.FieldCount = 2 Then
                    If dbResult.GetBoolean(1) = True Then
                        If includeNotFoundFiles Then result = New DateTime(DateTime.MinValue.Ticks + 1)
                    Else
                        result = dbResult.GetDateTime(0)
                    End If
                End If
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Resets FileModifyDate on every audio row to MinimumDateTime, so any real file timestamp
    ''' later than that compares as different from the stored value.
    ''' </summary>
    Public Sub SetAllAudioFilesToMinimumModifyDate()
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE [FileLibrary] SET [FileModifyDate] = @FileModifyDate"
        _command.Parameters.Add("@FileModifyDate", MinimumDateTime)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Same reset for every playlist row.
    ''' </summary>
    Public Sub SetAllPlaylistFilesToMinimumModifyDate()
        _command.Parameters.Clear()
        _command.CommandText = "UPDATE [PlaylistLibrary] SET [FileModifyDate] = @FileModifyDate"
        _command.Parameters.Add("@FileModifyDate", MinimumDateTime)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Returns every podcast subscription row with the newest PublishTime first, the same order
    ''' that PodcastSubscriptionTable.CompareTo gives when sorting. Values pass through the class
    ''' setters, which truncate FilePath and DownloadURL and clamp both times.
    ''' </summary>
    Public ReadOnly Property GetAllSubscriptionPodcastFiles() As List(Of PodcastSubscriptionTable)
        Get
            Dim result As New List(Of PodcastSubscriptionTable)
            _command.Parameters.Clear()
            _command.CommandText = "SELECT [Key], [FilePath], [DownloadTime], [DownloadURL], [PublishTime], [Subscription] FROM [PodcastSubscriptions] ORDER BY [PublishTime] DESC"
            Using dbResult As SqlCeDataReader = _command.ExecuteReader()
                Do While dbResult.Read AndAlso dbResult.FieldCount = 6
                    Dim pst As New PodcastSubscriptionTable()
                    pst.Key = dbResult.GetInt32(0)
                    pst.FilePath = dbResult.GetString(1)
                    pst.DownloadTime = dbResult.GetDateTime(2)
                    pst.DownloadURL = dbResult.GetString(3)
                    pst.PublishTime = dbResult.GetDateTime(4)
                    pst.Subscription = dbResult.GetInt32(5)
                    result.Add(pst)
                Loop
            End Using
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Deletes by numeric Key; a key that matches no row deletes nothing.
    ''' </summary>
    Public Sub RemoveSubscriptionPodcastFile(ByVal key As Integer)
        _command.Parameters.Clear()
        _command.CommandText = "DELETE FROM [PodcastSubscriptions] WHERE ([Key] = @Key)"
        _command.Parameters.Add("@Key", key)
        _command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Convenience overload; a Nothing argument is ignored.
    ''' </summary>
    Public Sub RemoveSubscriptionPodcastFile(ByVal pst As PodcastSubscriptionTable)
        If pst Is Nothing = False Then
            RemoveSubscriptionPodcastFile(pst.Key)
        End If
    End Sub

    ''' <summary>
    ''' Key is not part of the insert, and pst.Key is left as it was, so the new row's key is seen
    ''' only by reading rows back, for example through GetAllSubscriptionPodcastFiles. A Nothing
    ''' argument is ignored.
    ''' </summary>
    Public Sub InsertSubscriptionPodcastFile(ByRef pst As PodcastSubscriptionTable)
        If pst Is Nothing = False Then
            _command.Parameters.Clear()
            _command.CommandText = "INSERT INTO PodcastSubscriptions ([FilePath], [DownloadTime], [DownloadURL], [PublishTime], [Subscription]) VALUES (@FilePath, @DownloadTime, @DownloadURL, @PublishTime, @Subscription)"
            _command.Parameters.Add("@FilePath", pst.FilePath)
            _command.Parameters.Add("@DownloadTime", pst.DownloadTime)
            _command.Parameters.Add("@DownloadURL", pst.DownloadURL)
            _command.Parameters.Add("@PublishTime", pst.PublishTime)
            _command.Parameters.Add("@Subscription", pst.Subscription)
            _command.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites every column except Key on the row whose Key equals pst.Key; a Nothing argument
    ''' is ignored.
    ''' </summary>
    Public Sub UpdateSubscriptionPodcastFile(ByRef pst As PodcastSubscriptionTable)
        If pst Is Nothing = False Then
            _command.Parameters.Clear()
            _command.CommandText = "Update PodcastSubscriptions Set [FilePath]=@FilePath, [DownloadTime]=@DownloadTime, [DownloadURL]=@DownloadURL, [PublishTime]=@PublishTime, [Subscription]=@Subscription WHERE [Key]=@Key"
            _command.Parameters.Add("@Key", pst.Key)
            _command.Parameters.Add("@FilePath", pst.FilePath)
            _command.Parameters.Add("@DownloadURL", pst.DownloadURL)
            _command.Parameters.Add("@DownloadTime", pst.DownloadTime)
            _command.Parameters.Add("@PublishTime", pst.PublishTime)
            _command.Parameters.Add("@Subscription", pst.Subscription)
            _command.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Returns a new command on the shared connection. Dispose on this class does not dispose it,
    ''' so that is left to the caller, and the command is usable only while the connection stays
    ''' open.
    ''' </summary>
    Public Function CreateAdHocCommand() As SqlCeCommand
        Return _connection.CreateCommand()
    End Function

    ''' <summary>
    ''' Hands out the shared _command with its parameters cleared. The next member that runs
    ''' replaces any text or parameters the caller sets, so the caller must finish with it before
    ''' calling another member.
    ''' </summary>
    Public ReadOnly Property GetInternalCommandForAdHocCommand() As SqlCeCommand
        Get
            _command.Parameters.Clear()
            Return _command
        End Get
    End Property

    ''' <summary>
    ''' Copies the display fields of ft into ple and marks ple as a file entry; a Nothing ft leaves
    ''' ple untouched. The thumbnail is cloned, so ple gets its own Bitmap, independent of ft's.
    ''' </summary>
    Public Shared Sub FillPlayListEntryFromFileTable(ByVal ft As AudioFileTable, ByRef ple As AVPLPlaylistEntry)
        Dim ibmp As New Bitmap(1, 1)
        Dim image As Graphics = Graphics.FromImage(ibmp)
        If ft Is Nothing = False Then
            ple.Type = AVPLPlaylistEntry.EntryType.File
            ple.FilePath = ft.FilePath
            ple.Artist = ft.Artist
            ple.Title = ft.Title
            ple.AlbumArtist = ft.AlbumArtist
            ple.Album = ft.Album
            ple.Genre = ft.Genre
            ple.HasDBThumbnail = ft.HasAlbumArt
            If ft.AlbumArtThumbnail Is Nothing = False Then
                ple.Thumbnail = CType(ft.AlbumArtThumbnail.Clone(), Bitmap)
                ft.AlbumArt.Dispose()
                ft.AlbumArt = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads a visible audio row by path without album art or hash and copies it into ple. The
    ''' thumbnail is therefore not set from here; only HasDBThumbnail reflects the stored
    ''' HasAlbumArt. When no visible row exists, ple is left as it was.
    ''' </summary>
    Public Shared Sub FillPlayListEntryFromDB(ByVal filepath As String, ByVal db As DalraLinDB, ByRef ple As AVPLPlaylistEntry)
        FillPlayListEntryFromFileTable(db.GetAudioFileDBData(filepath), ple)
    End Sub

    ''' <summary>
    ''' Reads the whole file through MD5CryptoServiceProvider and returns its 16-byte digest; a
    ''' missing or unreadable file throws from the FileStream constructor.
    ''' </summary>
    Public Shared Function MD5FileHash(ByVal filepath As String) As Byte()
        Dim result As Byte()
        Using fs As FileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read)
            Using MD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
                result = MD5.ComputeHash(fs)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Encodes a Bitmap as JPEG and returns the bytes, or Nothing for a Nothing input. JPEG is
    ''' lossy, so a bitmap that is stored and reloaded is not identical pixel for pixel.
    ''' </summary>
    Public Shared Function ConvertBitmapToByteArray(ByVal bmp As Bitmap) As Byte()
        If bmp Is Nothing Then Return Nothing
        Dim b As Byte()
        Using memoryStream As New MemoryStream()
            bmp.Save(memoryStream, Drawing.Imaging.ImageFormat.Jpeg)
            Dim bytes(memoryStream.Length - 1) As Byte
            ' ToArray copies the stream's full contents regardless of the stream position after
            ' Save.
            b = memoryStream.ToArray()
        End Using
        Return b
    End Function

    ''' <summary>
    ''' Decodes stored image bytes into a new Bitmap; a Nothing input gives Nothing.
    ''' </summary>
    Public Shared Function ConvertByteArrayToBitmap(ByVal bytes() As Byte) As Bitmap
        If bytes Is Nothing Then Return Nothing
        Dim bmp As Bitmap
        Using memoryStream As New MemoryStream(bytes)
            bmp = New Bitmap(memoryStream)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Compares byte by byte. Two Nothing arrays, or one Nothing, give False, and different lengths
    ''' give False. For example, {1,2,3} against {1,2,4} fails at index 2, while two equal 16-byte
    ''' hashes return True once all 16 positions match.
    ''' </summary>
    Public Shared Function AreByteArraysEqual(ByVal bytes1 As Byte(), ByVal bytes2 As Byte()) As Boolean
        If bytes1 Is Nothing OrElse bytes2 Is Nothing Then Return False
        If bytes1.Length = bytes2.Length Then
            Dim i As Integer
            For i = 0 To bytes1.Length - 1
                If bytes1(i) <> bytes2(i) Then Return False
            Next i
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Disposes the command and closes the connection on the first call with disposing True; later
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _command Is Nothing = False Then
                    _command.Dispose()
                    _command = Nothing
                End If
                If _connection Is Nothing = False Then
                    _connection.Close()
                    _connection = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' In-memory copy of one FileLibrary row. Setters enforce the storage limits: strings are cut
    ''' with Left (a 150-character Artist keeps its first 100, for example), and dates are clamped
    ''' into the MinimumDateTime to MaximumDateTime range. It holds up to two Bitmaps, which Dispose
    ''' releases.
    ''' </summary>
    Public Class AudioFileTable
        Implements IDisposable

        Private _FilePath As String = ""
        Private _Artist As String = ""
        Private _Title As String = ""
        Private _Album As String = ""
        Private _Genre As String = ""
        Private _Format As String = ""
        Private _AlbumArtist As String = ""
        Private _Copyright As String = ""
        Private _Bitrate As Integer = 0
        Private _FileSize As Integer = 0
        Private _LengthSeconds As Integer = 0
        Private _AlbumArt As Bitmap = Nothing
        Private _AlbumArtThumbnail As Bitmap = Nothing
        Private _HasAlbumArt As Boolean = False
        ''' <summary>
        ''' Date fields start at MinimumDateTime, and that is also what a NULL date column leaves
        ''' after FillAudioFileFields.
        ''' </summary>
        Private _FileModifyDate As DateTime = DalraLinDB.MinimumDateTime
        Private _LastPlayPosition As Integer = 0
        Private _Rating As Byte = 0
        Private _SkipForMetaPlaylist As Boolean = False
        Private _IsPodcast As Boolean = False
        Private _MD5Hash As Byte() = Nothing
        Private _LastFoundDate As DateTime = DalraLinDB.MinimumDateTime
        Private _Comments As String = ""
        Private _Year As Integer = 0
        Private _TrackNumber As Integer = 0
        Private _AddedDate As DateTime = DalraLinDB.MinimumDateTime
        Private _LastPlayedDate As DateTime = DalraLinDB.MinimumDateTime
        Private _IsFavorite As Boolean = False
        Private disposedValue As Boolean = False        ' To detect redundant calls

        Public Property FilePath() As String
            Get
                Return _FilePath
            End Get
            Set(ByVal value As String)
                ' Paths longer than 260 characters are cut to their first 260.
                _FilePath = Left(value, 260)
            End Set
        End Property

        Public Property Artist() As String
            Get
                Return _Artist
            End Get
            Set(ByVal value As String)
                _Artist = Left(value, 100)
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = Left(value, 100)
            End Set
        End Property

        Public Property Album() As String
            Get
                Return _Album
            End Get
            Set(ByVal value As String)
                _Album = Left(value, 100)
            End Set
        End Property

        Public Property Genre() As String
            Get
                Return _Genre
            End Get
            Set(ByVal value As String)
                _Genre = Left(value, 50)
            End Set
        End Property

        Public Property Format() As String
            Get
                Return _Format
            End Get
            Set(ByVal value As String)
                _Format = Left(value, 25)
            End Set
        End Property

        Public Property AlbumArtist() As String
            Get
                Return _AlbumArtist
            End Get
            Set(ByVal value As String)
                _AlbumArtist = Left(value, 100)
            End Set
        End Property

        Public Property Copyright() As String
            Get
                Return _Copyright
            End Get
            Set(ByVal value As String)
                _Copyright = Left(value, 100)
            End Set
        End Property

        Public Property Bitrate() As Integer
            Get
                Return _Bitrate
            End Get
            Set(ByVal value As Integer)
                _Bitrate = value
            End Set
        End Property

        Public Property FileSize() As Integer
            Get
                Return _FileSize
            End Get
            Set(ByVal value As Integer)
                _FileSize = value
            End Set
        End Property

        Public Property LengthSeconds() As Integer
            Get
                Return _LengthSeconds
            End Get
            Set(ByVal value As Integer)
                _LengthSeconds = value
            End Set
        End Property

        Public Property AlbumArt() As Bitmap
            Get
                Return _AlbumArt
            End Get
            Set(ByVal value As Bitmap)
                _AlbumArt = value
            End Set
        End Property

        Public Property AlbumArtThumbnail() As Bitmap
            Get
                Return _AlbumArtThumbnail
            End Get
            Set(ByVal value As Bitmap)
                _AlbumArtThumbnail = value
            End Set
        End Property

        Public Property HasAlbumArt() As Boolean
            Get
                Return _HasAlbumArt
            End Get
            Set(ByVal value As Boolean)
                _HasAlbumArt = value
            End Set
        End Property

        Public Property FileModifyDate() As DateTime
            Get
                Return _FileModifyDate
            End Get
            Set(ByVal value As DateTime)
                ' Example: DateTime.MinValue becomes MinimumDateTime, DateTime.MaxValue becomes
                ' MaximumDateTime, and values in range are kept unchanged.
                If value < DalraLinDB.MinimumDateTime Then
                    value = DalraLinDB.MinimumDateTime
                ElseIf value > DalraLinDB.MaximumDateTime Then
                    value = DalraLinDB.MaximumDateTime
                End If
                _FileModifyDate = value
            End Set
        End Property

        Public Property LastPlayPosition() As Integer
            Get
                Return _LastPlayPosition
            End Get
            Set(ByVal value As Integer)
                _LastPlayPosition = value
            End Set
        End Property

        Public Property Rating() As Byte
            Get
                Return _Rating
            End Get
            Set(ByVal value As Byte)
                _Rating = value
            End Set
        End Property

        Public Property SkipForMetaPlaylist() As Boolean
            Get
                Return _SkipForMetaPlaylist
            End Get
            Set(ByVal value As Boolean)
                _SkipForMetaPlaylist = value
            End Set
        End Property

        Public Property IsPodcast() As Boolean
            Get
                Return _IsPodcast
            End Get
            Set(ByVal value As Boolean)
                _IsPodcast = value
            End Set
        End Property

        Public Property MD5Hash() As Byte()
            Get
                Return _MD5Hash
            End Get
            Set(ByVal value As Byte())
                _MD5Hash = value
            End Set
        End Property

        Public Property LastFoundDate() As DateTime
            Get
                Return _LastFoundDate
            End Get
            Set(ByVal value As DateTime)
                If value < DalraLinDB.MinimumDateTime Then
                    value = DalraLinDB.MinimumDateTime
                ElseIf value > DalraLinDB.MaximumDateTime Then
                    value = DalraLinDB.MaximumDateTime
                End If
                _LastFoundDate = value
            End Set
        End Property

        Public Property Comments() As String
            Get
                Return _Comments
            End Get
            Set(ByVal value As String)
                _Comments = Left(value, 200)
            End Set
        End Property

        Public Property Year() As Integer
            Get
                Return _Year
            End Get
            Set(ByVal value As Integer)
                _Year = value
            End Set
        End Property

        Public Property TrackNumber() As Integer
            Get
                Return _TrackNumber
            End Get
            Set(ByVal value As Integer)
                ' Only zero or positive values are stored; assigning a negative value leaves the
                ' previous track number in place.
                If value >= 0 Then
                    _TrackNumber = value
                Else
                    value = 0
                End If
            End Set
        End Property

        Public ReadOnly Property AddedDate() As DateTime
            Get
                Return _AddedDate
            End Get
        End Property

        ''' <summary>
        ''' Friend, so code in this assembly such as FillAudioFileFields can set AddedDate despite
        ''' the read-only public property; it clamps like the public date setters.
        ''' </summary>
        Friend Sub SetAddedDate(ByVal Value As DateTime)
            If Value < DalraLinDB.MinimumDateTime Then
                Value = DalraLinDB.MinimumDateTime
            ElseIf Value > DalraLinDB.MaximumDateTime Then
                Value = DalraLinDB.MaximumDateTime
            End If
            _AddedDate = Value
        End Sub

        Public Property LastPlayedDate() As DateTime
            Get
                Return _LastPlayedDate
            End Get
            Set(ByVal value As DateTime)
                If value < DalraLinDB.MinimumDateTime Then
                    value = DalraLinDB.MinimumDateTime
                ElseIf value > DalraLinDB.MaximumDateTime Then
                    value = DalraLinDB.MaximumDateTime
                End If
                _LastPlayedDate = value
            End Set
        End Property

        ''' <summary>
        ''' Typed Object but backed by a Boolean: the setter converts with CBool, so True, 1 or the
        ''' string "True" all store True, and the getter returns a boxed Boolean.
        ''' </summary>
        Public Property IsFavorite() As Object
            Get
                Return _IsFavorite
            End Get
            Set(ByVal value As Object)
                _IsFavorite = CBool(value)
            End Set
        End Property

        ''' <summary>
        ''' Disposes both bitmaps on the first call with disposing True; later calls do nothing.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _AlbumArt IsNot Nothing Then
                        _AlbumArt.Dispose()
                    End If
                    If _AlbumArtThumbnail IsNot Nothing Then
                        _AlbumArtThumbnail.Dispose()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' In-memory copy of one PlaylistLibrary row. FilePath and Format are truncated but Title is
    ''' not, and both dates are clamped like those of AudioFileTable.
    ''' </summary>
    Public Class PlaylistFileTable
        Private _Title As String = ""
        Private _FilePath As String = ""
        Private _Format As String = ""
        Private _MD5Hash As Byte() = Nothing
        Private _LastFoundDate As DateTime = DalraLinDB.MinimumDateTime
        Private _FileModifyDate As DateTime = DalraLinDB.MinimumDateTime
        Private _IsFavorite As Boolean = False
        Private _ContainsStreams As Boolean = False
        Private _ContainsFiles As Boolean = False

        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        ''' <summary>
        ''' Removes everything from the last dot onward in FileName. "list.m3u" gives "list",
        ''' "a.b.pls" gives "a.b", and a name without a dot is returned whole.
        ''' </summary>
        Public ReadOnly Property FileNameWithoutExtension() As String
            Get
                Dim name As String = FileName
                Dim pos As Integer = name.LastIndexOf(".")
                If pos < 0 Then
                    pos = name.Length
                End If
                Return name.Substring(0, pos)
            End Get
        End Property

        Public ReadOnly Property FileName() As String
            Get
                ' LastIndexOf returns -1 when there is no backslash, so pos becomes 0 and the
                ' whole path is returned. Example: "\Music\list.m3u" has its last backslash at
                ' index 6, so pos is 7 and the result is "list.m3u". A path ending in a backslash
                ' makes pos equal the length, which the check resets to 0, so the whole path is
                ' returned again.
                Dim pos As Integer = _FilePath.LastIndexOf("\") + 1
                If pos < 0 OrElse pos > _FilePath.Length - 1 Then
                    pos = 0
                End If
                Return _FilePath.Substring(pos)
            End Get
        End Property

        Public Property FilePath() As String
            Get
                Return _FilePath
            End Get
            Set(ByVal value As String)
                _FilePath = Left(value, 260)
            End Set
        End Property

        Public Property Format() As String
            Get
                Return _Format
            End Get
            Set(ByVal value As String)
                ' Format is cut to 20 characters here, while AudioFileTable allows 25.
                _Format = Left(value, 20)
            End Set
        End Property

        Public Property MD5Hash() As Byte()
            Get
                Return _MD5Hash
            End Get
            Set(ByVal value As Byte())
                _MD5Hash = value
            End Set
        End Property

        Public Property LastFoundDate() As DateTime
            Get
                Return _LastFoundDate
            End Get
            Set(ByVal value As DateTime)
                If value < DalraLinDB.MinimumDateTime Then
                    value = DalraLinDB.MinimumDateTime
                ElseIf value > DalraLinDB.MaximumDateTime Then
                    value = DalraLinDB.MaximumDateTime
                End If
                _LastFoundDate = value
            End Set
        End Property

        Public Property FileModifyDate() As DateTime
            Get
                Return _FileModifyDate
            End Get
            Set(ByVal value As DateTime)
                If value < DalraLinDB.MinimumDateTime Then
                    value = DalraLinDB.MinimumDateTime
                ElseIf value > DalraLinDB.MaximumDateTime Then
                    value = DalraLinDB.MaximumDateTime
                End If
                _FileModifyDate = value
            End Set
        End Property

        Public Property IsFavorite() As Boolean
            Get
                Return _IsFavorite
            End Get
            Set(ByVal value As Boolean)
                _IsFavorite = value
            End Set
        End Property

        Public Property ContainsStreams() As Boolean
            Get
                Return _ContainsStreams
            End Get
            Set(ByVal value As Boolean)
                _ContainsStreams = value
            End Set
        End Property

        Public Property ContainsFiles() As Boolean
            Get
                Return _ContainsFiles
            End Get
            Set(ByVal value As Boolean)
                _ContainsFiles = value
            End Set
        End Property
    End Class

    Public Class WhereClause
        Private _whereItems As New List(Of WhereItem)

        Public Sub Clear()
            _whereItems.Clear()
        End Sub

        ''' <summary>
        ''' Exposes the live list, so items added through it count the same as items added with
        ''' AddItem.
        ''' </summary>
        Public ReadOnly Property WhereItems() As List(Of WhereItem)
            Get
                Return _whereItems
            End Get
        End Property

        ''' <summary>
        ''' Returns the item count boxed as Object; callers use it in arithmetic such as Count - 1.
        ''' </summary>
        Public ReadOnly Property Count() As Object
            Get
                Return _whereItems.Count
            End Get
        End Property

        Public Sub AddItem(ByVal wi As WhereItem)
            _whereItems.Add(wi)
        End Sub

        Public ReadOnly Property SQLCEWhereClause() As String
            Get
                Dim result As String = ""
                Dim i As Integer
                For i = 0 To _whereItems.Count - 1
                    result &= Me.SQLCEWhereClause(i)
                Next i
                Return result
            End Get
        End Property

        Public ReadOnly Property SQLCEWhereClause(ByVal index As Integer) As String
            Get
                If index >= 0 AndAlso index < _whereItems.Count Then
                    ' Example: item 0 with Parameter "[Artist] =" yields " ([Artist] = @P0) "; an
                    ' index outside the list returns Nothing.
                    Return " (" & _whereItems(index).Parameter & " @P" & index.ToString() & ") "
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Builds the full parameter list in index order; with no items it returns Nothing rather
        ''' than an empty list.
        ''' </summary>
        Public ReadOnly Property SQLCEParameter() As List(Of SqlCeParameter)
            Get
                If _whereItems.Count > 0 Then
                    Dim result As New List(Of SqlCeParameter)
                    Dim i As Integer
                    For i = 0 To _whereItems.Count - 1
                        result.Add(Me.SQLCEParameter(i))
                    Next i
                    Return result
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SQLCEParameter(ByVal index As Integer) As SqlCeParameter
            Get
                If index >= 0 AndAlso index < _whereItems.Count Then
                    If _whereItems(index).ValueIsString Then
                        Dim p As New SqlCeParameter("@P" & index.ToString(), SqlDbType.NVarChar)
                        p.Value = _whereItems(index).ValueString
                        Return p
                    End If
                    Dim pi As New SqlCeParameter("@P" & index.ToString(), SqlDbType.Int)
                    pi.Value = _whereItems(index).ValueInteger
                    Return pi
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' One condition: the SQL text that goes before the placeholder, plus either a string or an
        ''' integer value. The constructor overload, or the last value setter used, decides which
        ''' kind SQLCEParameter sends; the other stored value is kept but ignored.
        ''' </summary>
        Public Class WhereItem
            Private _parameter As String
            Private _valueStr As String
            Private _valueInt As Integer
            Private _valueIsString As Boolean = False

            Public Sub New(ByVal param As String, ByVal value As String)
                _parameter = param
                _valueStr = value
                _valueIsString = True
            End Sub

            Public Sub New(ByVal param As String, ByVal value As Integer)
                _parameter = param
                _valueInt = value
                _valueIsString = False
            End Sub

            Public Property Parameter() As String
                Get
                    Return _parameter
                End Get
                Set(ByVal value As String)
                    _parameter = value
                End Set
            End Property

            Public Property ValueString() As String
                Get
                    Return _valueStr
                End Get
                Set(ByVal value As String)
                    _valueStr = value
                    _valueIsString = True
                End Set
            End Property

            Public Property ValueInteger() As Integer
                Get
                    Return _valueInt
                End Get
                Set(ByVal value As Integer)
                    _valueInt = value
                    _valueIsString = False
                End Set
            End Property

            Public ReadOnly Property ValueIsString() As Boolean
                Get
                    Return _valueIsString
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Plain pair of path and stored hash, returned by the NotFound hash queries.
    ''' </summary>
    Public Class MD5FileTable
        Public FilePath As String = ""
        Public MD5Hash As Byte() = Nothing
    End Class

    ''' <summary>
    ''' In-memory copy of one PodcastSubscriptions row. FilePath and DownloadURL are truncated to
    ''' 260 and 512 characters, and both times are clamped into the MinimumDateTime to
    ''' MaximumDateTime range. Sorting a list of these puts the latest PublishTime first.
    ''' </summary>
    Public Class PodcastSubscriptionTable
        Implements IComparable(Of PodcastSubscriptionTable)

        Private _key As Integer
        Private _subscription As Integer
        Private _filePath As String = String.Empty
        Private _downloadURL As String = String.Empty
        Private _downloadTime As DateTime = DalraLinDB.MinimumDateTime
        Private _publishTime As DateTime = DalraLinDB.MinimumDateTime

        Public Property Key() As Integer
            Get
                Return _key
            End Get
            Set(ByVal value As Integer)
                _key = value
            End Set
        End Property

        Public Property Subscription() As Integer
            Get
                Return _subscription
            End Get
            Set(ByVal value As Integer)
                _subscription = value
            End Set
        End Property

        Public Property FilePath() As String
            Get
                Return _filePath
            End Get
            Set(ByVal value As String)
                _filePath = Left(value, 260)
            End Set
        End Property

        Public Property DownloadURL() As String
            Get
                Return _downloadURL
            End Get
            Set(ByVal value As String)
                _downloadURL = Left(value, 512)
            End Set
        End Property

        Public Property DownloadTime() As DateTime
            Get
                Return _downloadTime
            End Get
            Set(ByVal value As DateTime)
                ' The value is stored first and then clamped, upper bound before lower; the result
                ' equals that of the other classes' date setters.
                _downloadTime = value
                If _downloadTime > DalraLinDB.MaximumDateTime Then
                    _downloadTime = DalraLinDB.MaximumDateTime
                End If
                If _downloadTime < DalraLinDB.MinimumDateTime Then
                    _downloadTime = DalraLinDB.MinimumDateTime
                End If
            End Set
        End Property

        Public Property PublishTime() As DateTime
            Get
                Return _publishTime
            End Get
            Set(ByVal value As DateTime)
                ' Same store-then-clamp sequence as DownloadTime, so out-of-range publish times
                ' end at the nearest bound.
                _publishTime = value
                If _publishTime > DalraLinDB.MaximumDateTime Then
                    _publishTime = DalraLinDB.MaximumDateTime
                End If
                If _publishTime < DalraLinDB.MinimumDateTime Then
                    _publishTime = DalraLinDB.MinimumDateTime
                End If
            End Set
        End Property

        Public Function CompareTo(ByVal other As PodcastSubscriptionTable) As Integer Implements IComparable(Of PodcastSubscriptionTable).CompareTo
            ' The result is negated so sorting is descending: an item whose PublishTime is earlier
            ' than other's gets 1 and sorts after it, and equal times give 0.
            Dim result As Integer = PublishTime.CompareTo(other.PublishTime)
            Return 0 - result
        End Function
    End Class

End Class
