' Loads display strings from the "Strings" section of every .ini file in a folder into shared
' dictionaries keyed by lowercase key, with an optional second folder as the fallback set.
' LoadLanguage must run before any lookup. Each lookup checks the main set first, then the
' fallback set with an "[ENG] " prefix, and the lookups differ only in what they return when
' neither set has the key. LanguageReader works on the same dictionaries, passed to it by
' reference.
Imports NorveTec.Ini
Imports System.IO

Public Class Language

    Private Shared _langDefault As Generic.Dictionary(Of String, String) = Nothing
    Private Shared _lang As New Generic.Dictionary(Of String, String)

    Public Shared Sub LoadLanguage(ByVal langFolderPath As String, ByVal defaultFolderPath As String)
        LoadLanguageFile(_lang, langFolderPath)
        ' With no default folder, any fallback dictionary from an earlier call is kept.
        If defaultFolderPath IsNot Nothing AndAlso defaultFolderPath.Length > 0 Then
            _langDefault = New Generic.Dictionary(Of String, String)
            LoadLanguageFile(_langDefault, defaultFolderPath)
        End If
    End Sub

    Private Shared Sub LoadLanguageFile(ByVal dic As Generic.Dictionary(Of String, String), ByVal iniFolderPath As String)
        Dim iniFile As New NorveTec.Ini.File

        Try
            ' Clearing first makes a reload replace the old strings rather than merge with them.
            dic.Clear()

            For Each filename As String In Directory.GetFiles(iniFolderPath, "*.ini")
                Try
                    ' One parser is reused for every file, so clearing it stops one file's
                    ' sections carrying into the next.
                    iniFile.Clear()
                    iniFile.LoadFile(filename)
                    Dim sec As NorveTec.Ini.Section = iniFile.SectionNoNull("Strings")
                    For Each key As String In sec.Keys
                        ' Lowercasing makes lookups case-insensitive. Add throws on a repeated
                        ' key, so if two files both define "Title", the second file's remaining
                        ' keys are skipped by the catch below.
                        dic.Add(key.ToLower, sec.StringValueNoNull(key, ""))
                    Next
                Catch ex As Exception
                    ' A bad file is reported and the loop moves on, keeping keys already added.
                    Windows.Forms.MessageBox.Show("Unable to load language file " + filename + ".  Error: " + ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' A missing or unreadable folder leaves the dictionary empty.
            Windows.Forms.MessageBox.Show("Unable to load language folder " + iniFolderPath + ".  Error: " + ex.Message)
        End Try
    End Sub

    '<summary>Gets a language string.  If it doesn't exist in the main language, looks up the string in the default language.  If that fails it returns a missing marker with the key ID</summary>
    Public Shared ReadOnly Property GetLanguageString(ByVal key As String) As String
        Get
            Dim k As String = key.ToLower

            If _lang.ContainsKey(k) = True Then
                Return _lang.Item(k)
            ElseIf _langDefault IsNot Nothing AndAlso _langDefault.ContainsKey(k) = True Then
                Return "[ENG] " + _langDefault.Item(k)
            Else
                Return "<Missing: " + key + ">"
            End If
        End Get
    End Property

    '<summary>Gets a language string.  If it doesn't exist in the main language, looks up the string in the default language.  If that fails it returns empty string.</summary>
    Public Shared ReadOnly Property GetLanguageStringNoMissing(ByVal key As String) As String
        Get
            Dim k As String = key.ToLower

            If _lang.ContainsKey(k) = True Then
                Return _lang.Item(k)
            ElseIf _langDefault IsNot Nothing AndAlso _langDefault.ContainsKey(k) = True Then
                Return "[ENG] " + _langDefault.Item(k)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    '<summary>Returns whether a key exists in the main language</summary>
    Public Shared ReadOnly Property IsLanguageKeyValid(ByVal key As String) As Boolean
        Get
            ' Only the main set is checked, not the fallback.
            Return _lang.ContainsKey(key.ToLower)
        End Get
    End Property

    Public Shared Function GetLanguageReader() As LanguageReader
        ' A reader made before a later LoadLanguage call still sees the reloaded main set, which
        ' is cleared in place, but keeps the old fallback dictionary, which is replaced.
        Return New LanguageReader(_lang, _langDefault)
    End Function

    Public Class LanguageReader
        Private _lang As New Generic.Dictionary(Of String, String)
        Private _langDefault As Generic.Dictionary(Of String, String) = Nothing

        Public Sub New(ByVal lang As Generic.Dictionary(Of String, String), ByVal langDefault As Generic.Dictionary(Of String, String))
            _lang = lang
            _langDefault = langDefault
        End Sub

        Default Public ReadOnly Property GetString(ByVal key As String) As String
            Get
                Dim k As String = key.ToLower

                If _lang.ContainsKey(k) = True Then
                    Return _lang.Item(k)
                ElseIf _langDefault IsNot Nothing AndAlso _langDefault.ContainsKey(k) = True Then
                    Return "[ENG] " + _langDefault.Item(k)
                Else
                    ' Returns Nothing rather than a marker.
                    Return Nothing
                End If
            End Get
        End Property

    End Class

End Class
