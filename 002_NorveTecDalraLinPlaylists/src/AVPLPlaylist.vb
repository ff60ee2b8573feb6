' Holds an ordered list of file and stream playlist entries and reads and writes it as an
' INI-style AVPL file with a General section and numbered Entry1, Entry2… sections. A separate
' shuffle order is kept as a list of entry hash codes; the previous/next lookups check it against
' the entries and rebuild it when it no longer matches. Refresh settings (a file path, or a query
' WHERE, its parameters and an ORDER) are kept in fields and round-tripped through the General
' section. Stream URLs can be refreshed on a background thread that works on copies of the stream
' entries and then applies the results to the live entries on the UI thread of a given form.
Imports System.IO
Imports MobilePrettyGui

Public Class AVPLPlaylist
	Implements IEnumerable(Of iPrettyListItem)

	''' <summary>
	''' Highest AVPL format version this class reads and writes; LoadFromFile reports it when a
	''' file's version is too new.
	''' </summary>
	Public Const APPL_VERSION As Integer = 1

#Region "Variables"

	Private _lastFileQueryWhere As String = ""
	''' <summary>
	''' Parameter name to value text, kept in insertion order for saving as RefreshQueryWhereParam1,
	''' 2, ….
	''' </summary>
	Private _lastFileQueryWhereParameters As New Dictionary(Of String, String)
	Private _lastFileQueryOrder As String = ""
	Private _lastFilePath As String = ""
	''' <summary>
	''' True when the refresh source is the query fields, False when it is _lastFilePath.
	''' </summary>
	Private _lastFileIsQuery As Boolean = False

	Private _refreshEnabled As Boolean = False

	Private _entries As New List(Of AVPLPlaylistEntry)
	''' <summary>
	''' Hash codes of entries in shuffled play order, not indexes, so it survives sorting but must
	''' be rebuilt when entries are added or removed.
	''' </summary>
	Private _shuffle As New List(Of Integer)

#End Region

	Public ReadOnly Property Count() As Integer
		Get
			Return _entries.Count
		End Get
	End Property

#Region "Shuffle management methods"

	''' <summary>
	''' The order is valid only when it has as many codes as there are entries and every entry's
	''' hash code appears in it, so any change to the entries is detected before the next shuffled
	''' lookup.
	''' </summary>
	Private ReadOnly Property IsShuffleListValid() As Boolean
		Get
			If _entries.Count <> _shuffle.Count Then
				Return False
			End If

			For Each avple As AVPLPlaylistEntry In _entries
				Dim b As Boolean = False

				For Each a As Integer In _shuffle
					If a = avple.GetHashCode Then
						b = True
						Exit For
					End If
				Next

				If Not b Then
					Return False
				End If
			Next

			Return True
		End Get
	End Property

	''' <summary>
	''' Rebuilds the order by drawing each remaining code at random and removing it from the pool.
	''' Example: entries hashing to A, B, C with startHash B give B first, then A and C in random
	''' order. A startHash not in the list is ignored.
	''' </summary>
	Public Sub ReShuffle(ByVal startHash As Integer?)
		Dim directShufflelist As New List(Of Integer)

		For Each avple As AVPLPlaylistEntry In _entries
			directShufflelist.Add(avple.GetHashCode)
		Next

		_shuffle.Clear()

		'If the startHash is given - move this item to the beginning of the shuffle list.
		If startHash IsNot Nothing Then
			For i As Integer = 0 To directShufflelist.Count - 1
				If directShufflelist(i) = startHash Then
					_shuffle.Add(directShufflelist(i))
					directShufflelist.RemoveAt(i)
					Exit For
				End If
			Next
		End If

		Dim r As New Random

		While directShufflelist.Count > 0
			Dim ri As Integer = r.Next(0, directShufflelist.Count)
			_shuffle.Add(directShufflelist(ri))
			directShufflelist.RemoveAt(ri)
		End While
	End Sub

	Public Sub ReShuffle()
		ReShuffle(Nothing)
	End Sub

	''' <summary>
	''' Returns True when the order has at most one entry or the given code is its last item;
	''' Nothing always gives False. An outdated order is rebuilt first with this code at the front.
	''' </summary>
	Public ReadOnly Property IsItemLastInShuffleList(ByVal hashcode As Integer?) As Boolean
		Get
			If hashcode Is Nothing Then
				Return False
			End If

			If Not IsShuffleListValid Then
				ReShuffle(CType(hashcode, Integer))
			End If

			If _shuffle.Count > 1 AndAlso _shuffle.Last <> CType(hashcode, Integer) Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	Public ReadOnly Property GetPreviousItemShuffled(ByVal avple As AVPLPlaylistEntry) As AVPLPlaylistEntry
		Get
			If avple IsNot Nothing Then
				Return GetPreviousItemShuffled(CType(avple.GetHashCode, Integer?))
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' foundKey starts as the last code and follows each code passed before the match, so the first
	''' item wraps to the last. Example: order B, A, C gives previous of B = C and previous of C =
	''' A. An unknown code gives the first item. The first entry whose hash code matches the chosen
	''' key is returned.
	''' </summary>
	Public ReadOnly Property GetPreviousItemShuffled(ByVal hashCode As Integer?) As AVPLPlaylistEntry
		Get
			If _entries.Count > 0 AndAlso Not hashCode Is Nothing Then
				If Not IsShuffleListValid Then
					ReShuffle(CType(hashCode, Integer))
				End If

				If _shuffle.Count <= 0 Then
					Return Nothing
				Else
					Dim found As Boolean = False
					Dim foundKey As Integer = _shuffle.Last

					'Find the key before the hashcode
					For Each k As Integer In _shuffle
						If k = CType(hashCode, Integer) Then
							found = True
							Exit For
						Else
							foundKey = k
						End If
					Next

					'If not found, default is first always
					If Not found Then
						foundKey = _shuffle(0)
					End If

					For Each entry As AVPLPlaylistEntry In _entries
						If entry.GetHashCode = foundKey Then
							Return entry
						End If
					Next
				End If
			End If

			Return Nothing
		End Get
	End Property

	Public ReadOnly Property GetNextItemShuffled(ByVal avple As AVPLPlaylistEntry) As AVPLPlaylistEntry
		Get
			If avple IsNot Nothing Then
				Return GetNextItemShuffled(CType(avple.GetHashCode, Integer?))
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' The code after the match is taken; the last item, or a code not in the order, wraps to the
	''' first. Example: order B, A, C gives next of A = C and next of C = B.
	''' </summary>
	Public ReadOnly Property GetNextItemShuffled(ByVal hashCode As Integer?) As AVPLPlaylistEntry
		Get
			If _entries.Count > 0 AndAlso Not hashCode Is Nothing Then
				If Not IsShuffleListValid Then
					ReShuffle(CType(hashCode, Integer))
				End If

				If _shuffle.Count <= 0 Then
					Return Nothing
				Else
					Dim found As Boolean = False
					Dim foundNext As Boolean = False
					Dim foundKey As Integer = _shuffle(0)

					'Find the next key
					For Each k As Integer In _shuffle
						If found Then
							foundNext = True
							foundKey = k
							Exit For
						End If

						If k = CType(hashCode, Integer) Then
							found = True
						End If
					Next

					'If not found, default is first always
					If Not found OrElse Not foundNext Then
						foundKey = _shuffle(0)
					End If

					For Each entry As AVPLPlaylistEntry In _entries
						If entry.GetHashCode = foundKey Then
							Return entry
						End If
					Next
				End If
			End If

			Return Nothing
		End Get
	End Property

#End Region

#Region "Load/Save"

	Public Class AVPLPlaylistException
		Inherits Exception
		Public Sub New(Optional ByVal message As String = "", Optional ByVal innerException As Exception = Nothing)
			MyBase.New(message, innerException)
		End Sub
	End Class

	''' <summary>
	''' Entries are appended to the current list, which is not cleared first. The version must be
	''' exactly 1. A non-empty RefreshPath selects path mode; otherwise the query fields are read.
	''' </summary>
	Public Sub LoadFromFile(ByVal filename As String, Optional ByVal doNotLoadMissingFiles As Boolean = False)
		Try
			Dim ini As New NorveTec.Ini.File
			ini.LoadFile(filename)

			Dim iniSection As Ini.Section = ini.Section("General")

			If iniSection Is Nothing Then
				Throw New AVPLPlaylistException("Malformatted AVPL: No 'General' section")
			End If

			Dim v As Integer = iniSection.IntegerValueNoNull("Version", 0)

			If v < 1 Then
				Throw New AVPLPlaylistException("Malformatted AVPL: Invalid version")
			End If

			If v > 1 Then
				Throw New AVPLPlaylistException("Cannot parse AVPL: Version " & v & " is newer than what this version of DalraLin can support (" & APPL_VERSION & ")")
			End If

			_refreshEnabled = iniSection.BooleanValueNoNull("ListRefreshEnabled", False)

			_lastFilePath = iniSection.StringValueNoNull("RefreshPath", "")

			If _lastFilePath <> String.Empty Then
				_lastFileIsQuery = False
			Else
				_lastFileIsQuery = True
				_lastFileQueryWhere = iniSection.StringValueNoNull("RefreshQueryWhere", "")
				_lastFileQueryOrder = iniSection.StringValueNoNull("RefreshQueryOrder", "")

				Dim stillLookingForWhereParams As Boolean = False
				Dim currentWhereParam As Integer = 1

				_lastFileQueryWhereParameters.Clear()

				' Parameters are read from RefreshQueryWhereParam1 upward and reading stops at the
				' first missing number, so a gap hides every later one.
				Do
					Dim k As String = "RefreshQueryWhereParam" & currentWhereParam.ToString

					If iniSection.ContainsKey(k) Then
						stillLookingForWhereParams = True

						Dim p As String = iniSection.StringValueNoNull(k, "")

						Dim equalsLocation As Integer = p.IndexOf("=")

						' Name and value are split at the first '=' and trimmed, so "@genre =
						' Rock", as SaveToFile writes it, gives key "@genre" and value "Rock";
						' "@genre=" gives an empty value.
						If equalsLocation > 0 AndAlso equalsLocation < p.Length - 1 Then
							Dim pname As String = p.Substring(0, equalsLocation).Trim
							Dim pval As String = p.Substring(equalsLocation + 1).Trim
							_lastFileQueryWhereParameters(pname) = pval
						ElseIf equalsLocation = p.Length - 1 Then
							Dim pname As String = p.Substring(0, equalsLocation).Trim
							_lastFileQueryWhereParameters(pname) = ""
						End If
					Else
						stillLookingForWhereParams = False
					End If

					currentWhereParam += 1
				Loop While stillLookingForWhereParams

			End If

			' Entry sections are read from Entry1 upward until one is missing, so entries after a
			' gap are not loaded.
			Dim secNum As Integer = 1

			iniSection = ini.Section("Entry" & secNum.ToString)

			While iniSection IsNot Nothing
				Dim oType As Integer? = iniSection.IntegerValue("Type")

				If oType IsNot Nothing Then

					Select Case oType
						Case AVPLPlaylistEntry.EntryType.File
							Dim newEntry As New AVPLPlaylistEntry
							newEntry.Type = AVPLPlaylistEntry.EntryType.File

							Dim fp As String = iniSection.StringValue("FilePath")

							If fp Is Nothing Then
								Throw New AVPLPlaylistException("Cannot parse AVPL: Entry " & secNum.ToString & ": 'FilePath' is a required parameter in 'File' type entries.")
							End If

							newEntry.FilePath = fp

							newEntry.Artist = iniSection.StringValueNoNull("Artist", "")
							newEntry.AlbumArtist = iniSection.StringValueNoNull("AlbumArtist", "")
							newEntry.Title = iniSection.StringValueNoNull("Title", "")
							newEntry.Album = iniSection.StringValueNoNull("Album", "")
							newEntry.Genre = iniSection.StringValueNoNull("Genre", "")

							' With doNotLoadMissingFiles set, only file entries whose path exists
							' on disk are kept.
							If Not doNotLoadMissingFiles OrElse File.Exists(fp) Then
								_entries.Add(newEntry)
							End If
						Case AVPLPlaylistEntry.EntryType.Stream
							Dim newEntry As New AVPLPlaylistEntry
							newEntry.Type = AVPLPlaylistEntry.EntryType.Stream
							' Files without StreamTitle take the stream title from the Title key.
							If iniSection.StringValue("StreamTitle") Is Nothing Then
								'Handle older versions
								newEntry.StreamTitle = iniSection.StringValueNoNull("Title", "")
							Else
								newEntry.StreamTitle = iniSection.StringValueNoNull("StreamTitle", "")
							End If
							newEntry.StreamSubtitle = iniSection.StringValueNoNull("StreamSubtitle", "")
							' The refresh time is stored as DateTime ticks; a missing key gives
							' tick 0, the earliest DateTime, so RefreshStreamURLsThread finds such
							' an entry due for any daysOld.
							newEntry.LastStreamRefresh = New DateTime(iniSection.LongValueNoNull("StreamPlaylistLastRefresh", 0))
							newEntry.StreamPlaylistUrlString = iniSection.StringValueNoNull("StreamPlaylistURL", "")
							newEntry.StreamUsePlaylistUrlOnce = iniSection.BooleanValueNoNull("StreamUsePlaylistURLOnce", False)

							Dim currentURL As Integer = 1
							Dim k As String = "StreamURL" & currentURL

							While iniSection.ContainsKey(k)
								Dim u As String = iniSection.StringValueNoNull(k, "")
								If u <> String.Empty Then
									Try
										newEntry.StreamURLs.Add(New Uri(u))
									Catch : Exit Select : End Try
								End If
								currentURL += 1
								k = "StreamURL" & currentURL
							End While

							_entries.Add(newEntry)
						Case AVPLPlaylistEntry.EntryType.Meta
							Throw New AVPLPlaylistException("Cannot parse AVPL: Entry " & secNum.ToString & ": 'meta' types are not supported in this version.")
						Case Else
							Throw New AVPLPlaylistException("Cannot parse AVPL: Entry " & secNum.ToString & " has an invalid 'type' field.")
					End Select
				Else
					Throw New AVPLPlaylistException("Cannot parse AVPL: Entry " & secNum.ToString & " has a missing 'type' field.")
				End If

				'Next section
				secNum += 1
				iniSection = ini.Section("Entry" & secNum.ToString)
			End While
		Catch mex As AVPLPlaylistException
			' Playlist exceptions pass through unchanged; any other failure, such as a read or
			' parse error, is wrapped.
			Throw
		Catch e As Exception
			Throw New AVPLPlaylistException("Unable to save AVPL [General].", e)
		End Try
	End Sub

	''' <summary>
	''' Writes the General section, then one EntryN section per entry in list order, numbered from 1
	''' so LoadFromFile reads them back in the same order.
	''' </summary>
	Public Sub SaveToFile(ByVal filename As String)
		Try
			Dim ini As New NorveTec.Ini.File

			ini.AddSection("General")

			With ini.Section("General")
				.Add("Version", 1.ToString)
				.Add("ListRefreshEnabled", _refreshEnabled)

				' Refresh settings are written only while refresh is enabled, and only those of
				' the active mode.
				If _refreshEnabled Then
					If _lastFileIsQuery Then
						.Add("RefreshQueryWhere", _lastFileQueryWhere)
						For i As Integer = 0 To _lastFileQueryWhereParameters.Count - 1
							' Parameters are written as "name = value", which LoadFromFile splits
							' and trims back into the same pair.
							.Add("RefreshQueryWhereParam" & (i + 1).ToString, _lastFileQueryWhereParameters.Keys(i) & " = " & _lastFileQueryWhereParameters.Values(i))
						Next
						.Add("RefreshQueryOrder", _lastFileQueryOrder)
					Else
						.Add("RefreshPath", _lastFilePath)
					End If
				End If
			End With

			For i As Integer = 0 To _entries.Count - 1
				Dim secName As String = "Entry" & (i + 1).ToString
				ini.AddSection(secName)

				With ini.Section(secName)
					' The entry type is written as its enum value, which LoadFromFile reads back
					' with IntegerValue.
					.Add("Type", _entries(i).Type)

					Select Case _entries(i).Type
						Case AVPLPlaylistEntry.EntryType.File
							.Add("FilePath", _entries(i).FilePath)

							If _entries(i).Artist.Trim.Length > 0 Then
								.Add("Artist", _entries(i).Artist)
							End If
							If _entries(i).AlbumArtist.Trim.Length > 0 Then
								.Add("AlbumArtist", _entries(i).AlbumArtist)
							End If
							If _entries(i).Title.Trim.Length > 0 Then
								.Add("Title", _entries(i).Title)
							End If
							If _entries(i).Album.Trim.Length > 0 Then
								.Add("Album", _entries(i).Album)
							End If
							If _entries(i).Genre.Trim.Length > 0 Then
								.Add("Genre", _entries(i).Genre)
							End If
						Case AVPLPlaylistEntry.EntryType.Stream
							' Empty or blank text fields are left out; loading turns a missing key
							' back into an empty string.
							If _entries(i).StreamTitle.Trim.Length > 0 Then
								.Add("StreamTitle", _entries(i).StreamTitle)
							End If
							If _entries(i).StreamSubtitle.Trim.Length > 0 Then
								.Add("StreamSubtitle", _entries(i).StreamSubtitle)
							End If

							.Add("StreamPlaylistLastRefresh", _entries(i).LastStreamRefresh.Ticks)

							If _entries(i).StreamPlaylistUrlString.Trim.Length > 0 Then
								.Add("StreamPlaylistURL", _entries(i).StreamPlaylistUrlString)
							End If

							If _entries(i).StreamUsePlaylistUrlOnce Then
								.Add("StreamUsePlaylistUrlOnce", "1")
							End If

							For j As Integer = 0 To _entries(i).StreamURLs.Count - 1
								.Add("StreamURL" & (j + 1).ToString, _entries(i).StreamURLs(j).ToString)
							Next

						Case AVPLPlaylistEntry.EntryType.Meta
							' A Meta entry stops the save before anything is written to the file.
							Throw New AVPLPlaylistException("AVPL: META Query is not supported in this version.")
					End Select
				End With
			Next

			ini.Save(filename, False)
		Catch tex As System.Threading.ThreadAbortException
			' A thread abort is rethrown as it is rather than wrapped.
			Throw
		Catch mex As AVPLPlaylistException
			Throw
		Catch e As Exception
			Throw New AVPLPlaylistException("Unable to save AVPL playlist.", e)
		End Try
	End Sub

#End Region

#Region "Refresh"

	Public Property LastFileQueryWhereString() As String
		Get
			Return _lastFileQueryWhere
		End Get
		Set(ByVal value As String)
			_lastFileQueryWhere = value
		End Set
	End Property

	''' <summary>
	''' Only names and value text are kept; Nothing clears the parameters. Two parameters with the
	''' same name make Dictionary.Add throw.
	''' </summary>
	Public WriteOnly Property LastFileQueryWhereParameters() As List(Of System.Data.SqlServerCe.SqlCeParameter)
		Set(ByVal value As List(Of System.Data.SqlServerCe.SqlCeParameter))
			_lastFileQueryWhereParameters.Clear()

			If value IsNot Nothing Then
				For Each p As System.Data.SqlServerCe.SqlCeParameter In value
					_lastFileQueryWhereParameters.Add(p.ParameterName, p.Value.ToString)
				Next
			End If
		End Set
	End Property

	Public Property LastFileQueryOrder() As String
		Get
			Return _lastFileQueryOrder
		End Get
		Set(ByVal value As String)
			_lastFileQueryOrder = value
		End Set
	End Property

	Public Property LastFilePath() As String
		Get
			Return _lastFilePath
		End Get
		Set(ByVal value As String)
			_lastFilePath = value
		End Set
	End Property

	Public Property LastFileIsQuery() As Boolean
		Get
			Return _lastFileIsQuery
		End Get
		Set(ByVal value As Boolean)
			_refreshEnabled = True
			_lastFileIsQuery = value
		End Set
	End Property

	Public Sub SetRefreshDisabled()
		_refreshEnabled = False
	End Sub

#End Region

#Region "Enumerator"

	''' <summary>
	''' Walks the playlist's own list object, so it sees changes made to that list while
	''' enumerating.
	''' </summary>
	Public Class AVPLPlaylistEnumerator
		Implements IEnumerator(Of iPrettyListItem)

		Private _entries As List(Of AVPLPlaylistEntry)

		Sub New(ByRef entries As List(Of AVPLPlaylistEntry))
			_entries = entries
		End Sub

		Private disposedValue As Boolean = False

		''' <summary>
		''' Index of the current entry; -1 means before the first MoveNext, and Current returns
		''' Nothing outside the list's range.
		''' </summary>
		Private _count As Integer = -1

		Public ReadOnly Property Current As iPrettyListItem Implements IEnumerator(Of MobilePrettyGui.iPrettyListItem).Current
			Get
				If _entries IsNot Nothing AndAlso _count >= 0 AndAlso _count < _entries.Count Then
					Return _entries(_count)
				Else
					Return Nothing
				End If
			End Get
		End Property

		Public ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
			Get
				Return Current
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If _entries IsNot Nothing AndAlso _count < _entries.Count - 1 Then
				_count += 1
				Return True
			End If

			Return False
		End Function

		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			_count = -1
		End Sub

		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		''' <summary>
		''' There are no resources to release; this only records that Dispose ran.
		''' </summary>
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
				End If
			End If
			Me.disposedValue = True
		End Sub

	End Class

	Public Function GetEnumerator() As IEnumerator(Of iPrettyListItem) Implements IEnumerable(Of iPrettyListItem).GetEnumerator
		Return New AVPLPlaylistEnumerator(_entries)
	End Function

	''' <summary>
	''' The non-generic path enumerates the list directly instead of using AVPLPlaylistEnumerator.
	''' </summary>
	Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return _entries.GetEnumerator()
	End Function

#End Region

#Region "Refresh stream urls"

	Public Sub AbortRefreshStreamURLs()
		If _refreshThread IsNot Nothing Then
			_refreshThread.Abort()
		End If
	End Sub

	''' <summary>
	''' Any running refresh is aborted first. A negative daysOld starts nothing, and a thread is
	''' started only when at least one stream entry exists. The form and daysOld are stored for the
	''' thread and for marshalling the results back.
	''' </summary>
	Public Sub RefreshStreamURLs(ByVal mainThreadForm As Form, ByVal daysOld As Integer)
		AbortRefreshStreamURLs()

		If daysOld >= 0 Then
			Dim bHasStreamEntries As Boolean = False

			For Each avple As AVPLPlaylistEntry In _entries
				If avple.Type = AVPLPlaylistEntry.EntryType.Stream Then
					bHasStreamEntries = True
					Exit For
				End If
			Next

			If bHasStreamEntries Then
				_mainThreadForm = mainThreadForm
				_daysOld = daysOld
				_refreshThread = New Threading.Thread(AddressOf RefreshStreamURLsThread)
				_refreshThread.Priority = Threading.ThreadPriority.BelowNormal
				_refreshThread.Start()
			End If
		End If
	End Sub

	''' <summary>
	''' Copies the stream entries that have a playlist URL into a separate playlist and refreshes
	''' only the copies, so the live entries change only in UpdateStreamURLs on the UI thread.
	''' </summary>
	Private Sub RefreshStreamURLsThread()
		Try
			Dim refreshList As New AVPLPlaylist

			For Each avple As AVPLPlaylistEntry In _entries
				If avple.Type = AVPLPlaylistEntry.EntryType.Stream AndAlso avple.StreamPlaylistUrl IsNot Nothing Then
					Dim navple As New AVPLPlaylistEntry
					navple.Type = AVPLPlaylistEntry.EntryType.Stream
					navple.StreamPlaylistUrlString = avple.StreamPlaylistUrlString
					navple.StreamUsePlaylistUrlOnce = avple.StreamUsePlaylistUrlOnce
					navple.LastStreamRefresh = avple.LastStreamRefresh
					refreshList.Entries.Add(navple)
				End If
			Next

			If refreshList.Count > 0 Then
				For Each navple As AVPLPlaylistEntry In refreshList
					' Only copies at least daysOld whole days old are refreshed. Example: with
					' daysOld 7, an entry refreshed 10 days ago is refreshed and one refreshed 3
					' days ago is not; daysOld 0 refreshes every copy.
					If DateTime.Now.Subtract(navple.LastStreamRefresh).Days >= _daysOld Then
						Try
							' Keeps the playlist URL before the refresh, because a use-once
							' refresh clears it on the copy.
							Dim plsUri As New Uri(navple.StreamPlaylistUrl, "")
							navple.RefreshStreamURLsFromPlaylistURL()
							If navple.StreamPlaylistUrl Is Nothing Then
								'USEONCE
								navple.Artist = "USEONCE"
								navple.StreamPlaylistUrl = plsUri
							End If
						Catch
						End Try
					Else
						' Copies that are not due have their playlist URL cleared.
						navple.StreamPlaylistUrl = Nothing
					End If
				Next

				UpdateStreamURLs(refreshList)
			End If
		Catch ex As Threading.ThreadAbortException
		Catch ex As Exception
			ErrorLog.WriteToErrorLog("RefreshStreamURLsThread() :: " & ex.ToString)
		End Try
	End Sub

#Region "Update after"

	Private Delegate Sub UpdateStreamURLsDelegate(ByVal newEntries As AVPLPlaylist)

	Private _refreshThread As Threading.Thread = Nothing

	Private _daysOld As Integer = 0

	Private _mainThreadForm As Form = Nothing

	''' <summary>
	''' When called off the UI thread, the call is passed to the form's thread with Invoke, which
	''' waits for it to finish; without a form nothing is updated.
	''' </summary>
	Private Sub UpdateStreamURLs(ByVal newEntries As AVPLPlaylist)
		If _mainThreadForm IsNot Nothing Then

			If _mainThreadForm.InvokeRequired Then
				Dim d As New UpdateStreamURLsDelegate(AddressOf UpdateStreamURLs)
				_mainThreadForm.Invoke(d, New Object() {newEntries})
			Else
				For Each ole As AVPLPlaylistEntry In _entries
					If ole.Type = AVPLPlaylistEntry.EntryType.Stream AndAlso ole.StreamPlaylistUrlString.Length > 0 Then
						For Each nle As AVPLPlaylistEntry In newEntries
							' Live and refreshed entries are paired by playlist URL text, ignoring
							' case. The URL list is replaced only when the refresh returned at
							' least one URL; the refresh time is always copied.
							If String.Compare(nle.StreamPlaylistUrlString, ole.StreamPlaylistUrlString, True) = 0 Then
								If nle.StreamURLs.Count > 0 Then
									ole.StreamURLs = nle.StreamURLs
								End If
								ole.LastStreamRefresh = nle.LastStreamRefresh

								'If only this once, set at 0 when saving - probably best not to set this here though
								If nle.Artist = "USEONCE" Then
									' A use-once entry loses its playlist URL and flag here, so
									' later refreshes skip it.
									ole.StreamUsePlaylistUrlOnce = False
									ole.StreamPlaylistUrl = Nothing
								End If
							End If
						Next
					End If
				Next
			End If
		End If
	End Sub

#End Region

#End Region

	''' <summary>
	''' SortBy is set on every entry before sorting because List.Sort uses each entry's own
	''' comparison, which depends on that mode; the shuffle order keeps its hash codes and is
	''' unaffected.
	''' </summary>
	Public Sub SortByText()
		For Each avple As AVPLPlaylistEntry In _entries
			avple.SortBy = AVPLPlaylistEntry.SortMode.Text
		Next
		_entries.Sort()
	End Sub

	Public Sub SortBySubtext()
		For Each avple As AVPLPlaylistEntry In _entries
			avple.SortBy = AVPLPlaylistEntry.SortMode.Subtext
		Next
		_entries.Sort()
	End Sub

	Public Sub SortByType()
		For Each avple As AVPLPlaylistEntry In _entries
			avple.SortBy = AVPLPlaylistEntry.SortMode.Type
		Next
		_entries.Sort()
	End Sub

	''' <summary>
	''' Returns Nothing for a Nothing playlist. Locations with a file: scheme become file entries
	''' with the local path, other URIs become streams with that one URL, and text that is not a URI
	''' is taken as a file path as it is.
	''' </summary>
	Public Shared Function FromStandardPlaylist(ByVal spl As StandardPlaylist) As AVPLPlaylist
		If spl IsNot Nothing Then
			Dim avpl As New AVPLPlaylist
			Dim avple As AVPLPlaylistEntry, spe As StandardPlaylistEntry, uri As Uri, doAdd As Boolean

			For Each spe In spl.Entries
				avple = New AVPLPlaylistEntry
				doAdd = True

				Try
					uri = New Uri(spe.Location)

					If uri.Scheme.Trim.ToUpper = "FILE" Then
						avple.Type = AVPLPlaylistEntry.EntryType.File
						avple.FilePath = uri.LocalPath
					Else
						avple.Type = AVPLPlaylistEntry.EntryType.Stream
						avple.StreamURLs.Add(uri)
					End If
				Catch
					avple.Type = AVPLPlaylistEntry.EntryType.File
					avple.FilePath = spe.Location
				End Try

				If avple.Type = AVPLPlaylistEntry.EntryType.File Then
					avple.Title = spe.Title

					If avple.FilePath.Length > 0 Then
						' File paths are made rooted, e.g. "Music\a.mp3" becomes
						' "\Music\a.mp3"; a rooted path stays. Empty paths are dropped.
						If avple.FilePath(0) <> "\"c AndAlso Not IO.Path.IsPathRooted(avple.FilePath) Then
							avple.FilePath = "\" & avple.FilePath
						End If
					Else
						doAdd = False
					End If
				ElseIf avple.Type = AVPLPlaylistEntry.EntryType.Stream Then
					avple.StreamTitle = spe.Title

					If avple.StreamURLs.Count <= 0 Then
						doAdd = False
					End If
				Else
					doAdd = False
				End If

				If doAdd Then
					avpl.Entries.Add(avple)
				End If
			Next

			Return avpl
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Gives the live list itself; entries added, removed or replaced through it make the shuffle
	''' order out of date, and the next shuffled lookup rebuilds it.
	''' </summary>
	Public Property Entries() As List(Of AVPLPlaylistEntry)
		Get
			Return _entries
		End Get
		Set(ByVal value As List(Of AVPLPlaylistEntry))
			_entries = value
		End Set
	End Property

End Class
