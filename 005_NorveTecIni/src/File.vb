Imports System.IO

''' ini file class that knows how to parse and write ini files. 
''' This class can optionally preserves comments (and your manual orderings of sections)
Public Class File

  ' contains the sections
  Private _sections As New Dictionary(Of String, Section)(New StringComparerCaseInsensitive)

  ''' <summary>
  ''' Starts with no sections; loading or AddSection fills it.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' Construct a File object from the specified filename.
  ''' Loads the file if it exists, otherwise, this creates an en empty file object
  Public Sub New(filename As String)
    Me.New()
    ' A missing file is not an error: the object simply stays empty.
    LoadFile(filename)
  End Sub

  ''' Construct a File object from the specified stream.
  ''' Loads data from the stream
  Public Sub New(data As Stream)
    Me.New()
    ' The stream is read from its current position and is left open, so the caller still owns
    ' it.
    LoadData(data)
  End Sub

  ''' Load data from a string
  ''' This has to be an INI formatted string
  Public Sub LoadData(data As String)
    ' Create a new StringReader
    Dim sr As New StringReader(data)

    ' Load the data with the string reader
    LoadData(sr)
  End Sub

  ''' Load data from a specified Stream
  ''' This has to be an INI formatted stream
  Public Sub LoadData(data As Stream)
    ' Create a new StreamReader object and set the encoding to Auto Detect
    Dim sr As New StreamReader(data, True)

    ' Now load the data with the StreamReader
    LoadData(sr)
  End Sub

  ''' Load data from a specified TextReader object.
  ''' This is common code that is needed by both streams and strings.
  ''' You should not normally call this (use one of the Load methods)
  Public Sub LoadData(
 tr As TextReader
)
    ' Stays Nothing until the first valid section header, so key lines above any header are
    ' dropped. Loading does not clear existing data: sections from this input are merged in by
    ' name.
    Dim curSection As Section = Nothing

    ' Read through all the lines
    Do While tr.Peek > -1

      ' Read next line into a string. Remove leading and trailing whitespace.
      Dim textLine As String = tr.ReadLine.Trim

      ' If the line is empty then ignore it
      If textLine.Length = 0 Then
        ' Blank lines carry no data here; only the preserving save keeps the file's spacing.
        Continue Do
      End If

      ' if the line is a comment then ignore it
      If textLine(0) = ";"c Then
        ' Only a semicolon that starts the trimmed line marks a comment. Text after a value
        ' stays part of it, e.g. "a = 1 ; note" gives the value "1 ; note".
        Continue Do
      End If

      ' if this is a section line then do the following
      If textLine(0) = "["c Then

        ' get the index of the closing ]
        Dim ind As Integer = textLine.IndexOf("]"c)

        ' make sure the ] exists and that there are characters between the ]
        '   and the [
        If ind > 1 Then

          ' Create the new section
          curSection = New Section()

          ' Get the section name
          ' Extract the text between the [ and ]
          curSection.SetName(textLine.Substring(1, ind - 1).Trim)

          ' now see if the section is already defined
          ' if it is then remove it
          If _sections.ContainsKey(curSection.Name) Then
            ' A repeated header replaces the earlier section wholesale, so only the later
            ' block's keys remain. Within one section a repeated key overwrites, and the last
            ' one wins.
            _sections.Remove(curSection.Name)
          End If

          ' Add the section to the Sections dictionary
          _sections.Add(curSection.Name, curSection)

        End If

        ' Ignore any characters outside of the [ and ] characters

      Else

        ' at this point we know the current line is a 
        '  valid section line or a line outside of a section 
        ' or simply it is garbage given how this will work with
        ' non RS Ini files.

        ' if we are not inside a section then ignore this line
        If Not curSection Is Nothing Then
          ' Find the index of the first = sign
          Dim ind As Integer = textLine.IndexOf("=")

          ' see if the = sign exists and it has characters to the left and right of it
          If ind > 0 AndAlso ind < textLine.Length - 1 Then

            ' Extract the key
            Dim key As String = textLine.Substring(0, ind).Trim

            ' You now have the key
            ' everything else after the = sign
            '  should be the value (everything to the right of the = sign)
            '  This may also contain comma delimeted values.

            Dim value As String = textLine.Substring(ind + 1).Trim

            ' Add the key and valu to the collection
            curSection.Add(key, value)

          ElseIf ind = textLine.Length - 1 Then
            ' Handle the case where a value is set but is just an empty string
            '  If you remove the value you are removing the key.

            ' Extract the key
            Dim key As String = textLine.Substring(0, ind).Trim

            ' Add an empty value
            curSection.Add(key, "")
          End If

        End If

      End If

    Loop

  End Sub

  ''' Load data from the specified filename.
  ''' This will not throw an exception if the file does not exist.
  ''' If the file does not exist then an empty ini file obect is returned.
  Public Sub LoadFile(filename As String)

    ' Returns without touching current sections, so a missing file neither clears nor throws.
    If Not System.IO.File.Exists(filename) Then
      Return
    End If

    ' Open the file and construct a StreamReader on the stream
    Dim fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)

    ' Load the stream data
    LoadData(fs)

    ' close the stream
    fs.Close()

  End Sub

  ''' saves the ini data to the specified filename.
  ''' If the filename exists, this will attempt to write the data to
  ''' that file if it fails (due to a file write permission error).  It will
  ''' throw an exception (even if preserve comments is true)
  ''' If preserve comments is true, then comments will be preserved but
  '''  the order of the sections will be preserved. Also, if the file doesn't
  '''  exist, the file will be saved as a normal file (no preserved comments)
  Public Sub Save(filename As String, Optional preserveComments As Boolean = False)

    ' The existing file is used as a template. Its comments, blank lines and section order are
    ' copied, key lines are rewritten with current values, and anything only in memory is
    ' appended.
    If preserveComments Then

      ' Output goes to a numbered sibling file first, so the original is replaced only once the
      ' whole write has finished.
      Dim tempfilename = GetRandomNewFilename(filename)
      ' OpenOrCreate turns a missing file into an empty template, so every section falls through
      ' to the append path at the end. FileShare.None keeps other processes from opening it
      ' meanwhile.
      Dim fs As New FileStream(filename, FileMode.OpenOrCreate, FileAccess.Read, FileShare.None)
      Dim fs2 As New FileStream(tempfilename, FileMode.Create, FileAccess.Write, FileShare.None)
      Dim sin As New StreamReader(fs, True)
      ' Output is always UTF-8, whatever encoding the template was detected as.
      Dim sout As New StreamWriter(fs2, System.Text.Encoding.UTF8)
      Dim success As Boolean = False
      ' Holds lowercased names of sections not yet met in the template; whatever is left after
      ' the read loop is appended as new sections.
      Dim sectionsWritten As New List(Of String)

      Try
        Dim curSection As String = ""
        Dim pendingNewLine As Boolean = False
        Dim sectionIsHidden As Boolean = False

        ' before we do anything, we mark all key value pairs as not being processed
        For Each sect In Me._sections.Values
          sectionsWritten.Add(sect.Name.ToLower)

          For Each key In sect.Keys
            ' False means not yet written in this pass. Any key still False when its section
            ' ends in the template is appended there.
            sect.TriStateValue(key) = False
          Next

        Next

        ' now load the data with the StreamReader
        Do While sin.Peek > -1

          ' Read in  one line of data from the INI file.
          Dim textLine As String = sin.ReadLine
          ' The untrimmed line is what gets copied for comments and headers, so their
          ' indentation survives.
          Dim textLineTrim As String = textLine.Trim

          ' Save this line to the output file.
          ' also check for blank lines (we want to preserve this
          '  to preserve manual line spacing)
          If textLineTrim.Length = 0 Then
            ' this is a line that has no length
            ' we don't know if we should write it yet 
            ' (or if we should write a string of them)
            ' so we don't write it and merely set a flag
            If pendingNewLine Then
              ' In a run of blank lines, each extra blank writes the one held before it, and the
              ' last is held until something visible follows. Example: three blanks give two
              ' written now and one pending.
              sout.WriteLine()
            End If

            pendingNewLine = True
            Continue Do
          End If

          If textLineTrim(0) = ";" Then

            ' we have a comment line.

            ' if we have a comment line then write out any pending new lines
            '  also mark that we no longer have any pending new lines
            If Not sectionIsHidden Then
              ' Comments above the first header are always kept, since no section is hidden yet.
              ' Comments in a section removed from memory are dropped with it.
              If pendingNewLine Then
                sout.WriteLine()
                pendingNewLine = False
              End If
              sout.WriteLine(textLine)
            End If
            Continue Do
          End If

          ' if the line is a section line write it
          If textLineTrim(0) = "["c Then

            ' if we are switching sections then fix up the previous section
            '  by adding the values that were not written
            ' first we need to save the current section (because it's going to be lost)
            Dim prevSection As String = curSection

            ' get the index of the ]
            Dim ind As Integer = textLineTrim.IndexOf("]"c)

            ' make sure the ] exists and that there are characters between
            ' the brackets
            If ind > 1 Then

              ' get the name of the section
              curSection = textLineTrim.Substring(1, ind - 1).Trim

              ' Removing by lowercased name makes a header seen twice, or one not in memory, a
              ' no-op here.
              sectionsWritten.Remove(curSection.ToLower)

              ' see if we are switching sections
              ' if we are, then we need to do some fix up (we have a flag for this)
              If prevSection.Length > 0 Then

                ' if the prev section is defined then we need to 
                ' write out all values that haven't been written but are defined
                If _sections.ContainsKey(prevSection) Then

                  ' get a reference to the section
                  Dim secPrev As Section = _sections(prevSection)

                  ' iterate through the keys
                  For Each key In secPrev.Keys

                    ' get the value (this should be non-null)
                    Dim val As String = secPrev(key)

                    ' see if the value is defined and not yet processed
                    If Not val Is Nothing AndAlso Not secPrev.TriStateValue(key) Then
                      ' if the value is not null and not processed, write it
                      sout.WriteLine(key & " = " & val)
                      ' and mark it as processed
                      secPrev.TriStateValue(key) = True
                    End If

                  Next

                End If

              End If

              ' check to see if this is a known section
              If _sections.ContainsKey(curSection) Then

                ' this is a known section so we need to 
                ' uncheck the skipSection flag
                sectionIsHidden = False

                ' if we have a section line then write out any pending new lines
                '  also mark that we no longer have any pending new lines
                ' (We don't write out blank lines before the section line)
                If pendingNewLine Then
                  ' The held blank line comes after the previous section's appended keys and
                  ' before this header, so new keys sit directly under the old ones.
                  sout.WriteLine()
                  pendingNewLine = False
                End If

                ' write the section line
                sout.WriteLine(textLine)
              Else
                ' This is NOT a known section so we need to check the 
                ' skip section flag ON
                sectionIsHidden = True
              End If

            End If

            ' Header lines failing the bracket test are dropped and leave the current section
            ' unchanged.
            Continue Do
          End If

          ' At this point we have a key value line (or an unknown line)
          ' We only process known lines in defined sections

          If _sections.ContainsKey(curSection) Then

            ' at this point we have a line inside a known section

            ' this is a known section so we need to 
            ' uncheck the skipSection flag
            sectionIsHidden = False

            ' if we have a key line then write out any pending new lines
            '  also mark that we no longer have any pending new lines
            '  (Don't write any blank lines before the key line
            If pendingNewLine Then
              sout.WriteLine()
              pendingNewLine = False
            End If

            ' Searched on the untrimmed line; the key is trimmed afterward. Lines without an
            ' equals sign are not copied. A line with nothing after the sign fails the test
            ' below and is not copied either; if its key is still set, it is appended when the
            ' section ends instead.
            Dim ind As Integer = textLine.IndexOf("=")

            ' make sure the = sign exists and that there are characters to
            ' the left and the right of it
            If ind > 0 AndAlso ind < textLine.Length - 1 Then

              ' We have a key line.  Get the key (that identifies the current line)
              Dim key As String = textLine.Substring(0, ind).Trim

              ' A key line repeated in the template is rewritten at every occurrence with the
              ' current value, since the flag is not checked. Key lines whose key was removed
              ' from memory are dropped.
              If _sections.ContainsKey(curSection) Then

                ' Get the current section
                Dim sec = _sections(curSection)

                ' Extract the value from the dictionary
                Dim val As String = sec.StringValue(key)

                ' see if the value is defined
                If Not val Is Nothing Then

                  ' if the value is defined then write it
                  ' out with the key ...
                  sout.WriteLine(key & " = " & val)

                  ' and set the tristate flag to true.
                  sec.TriStateValue(key) = True

                End If

              End If


            End If

            Continue Do
          End If

          ' this should be an unknown line type
          ' since we have several spurious sections in the file
          ' Skip them completely

        Loop

        ' Process the last section (have to do this separately because 
        ' it can't be done when you switch sections (there are no sections 
        ' after the last one)

        If _sections.ContainsKey(curSection) Then

          ' Get the current section
          Dim sec = _sections(curSection)

          ' write out any pending new lines before the remaining values
          If pendingNewLine Then
            ' The last section has no following header to trigger the append, so its unwritten
            ' keys are added here, after any held blank line.
            sout.WriteLine()
            pendingNewLine = False
          End If

          ' Iterate through the values and write any that haven't been written already
          For Each key In sec.Keys

            Dim val As String = sec.StringValue(key)

            If Not val Is Nothing AndAlso Not sec.TriStateValue(key) Then
              sout.WriteLine(key & " = " & val)

              ' set the tristate so it gets the right value
              sec.TriStateValue(key) = True
            End If

          Next

        End If


        ' Now write out any new sections that we haven't written yet 
        '   This happens if we have defined a new section not in the original file
        For Each sectName In sectionsWritten
          If _sections.ContainsKey(sectName) Then
            Dim sect As Section = _sections(sectName)

            ' write out the section line
            sout.WriteLine()
            ' Appended sections use the stored name, not the lowercased list entry, and are
            ' preceded by one blank line.
            sout.WriteLine("[" & sect.Name & "]")

            ' now write out each key value pair in the section

            For Each key In sect.Keys
              Dim val As String = sect.StringValue(key)
              If Not val Is Nothing Then
                ' Every key is written, because Add stores Nothing as an empty string.
                sout.WriteLine(key & " = " & val)
                ' don't need to set the tristate flag here
                ' It doesn't matter at this point.
              End If
            Next

          End If

        Next

        ' The writer buffers text; without this flush, closing fs2 would leave the temp file
        ' short.
        sout.Flush()

        ' close the streams and delete the old file
        fs.Close()
        ' Both files must be closed before the delete and move below, since the template was
        ' opened with FileShare.None.
        fs2.Close()
        ' Set once both streams are closed, so Finally does not close them a second time.
        success = True
        ' File.Move throws if the target exists, hence the delete first.
        System.IO.File.Delete(filename)
        System.IO.File.Move(tempfilename, filename)

      Catch
        ' Catch any exceptions, delete the temp file, and rethrow the exception
        Try
          ' Cleanup failures are swallowed so the original exception is the one rethrown.
          fs2.Close()
          If System.IO.File.Exists(tempfilename) Then
            System.IO.File.Delete(tempfilename)
          End If
        Catch
        End Try

        Throw
      Finally
        ' in case an error happens, we need to cleanup the file, and close the streams
        If Not success Then
          ' Only reached on failure. Each Close is guarded so one failing does not stop the
          ' other.
          Try
            fs.Close()
          Catch
          End Try

          Try
            fs2.Close()
          Catch
          End Try
        End If
      End Try

    Else

      ' not preserving comments so just save the file normally
      Dim fs As New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)

      ' FileMode.Create truncates any existing file, so comments and unknown lines are lost in
      ' this mode.
      Try
        ' Save the ini file to the filestream
        Save(fs)
      Finally

        ' Close the file stream
        Try
          fs.Flush()
          fs.Close()
        Catch
        End Try

      End Try

    End If

  End Sub

  ''' Saves the ini data to a stream
  Public Sub Save(data As Stream)
    ' Disposing a StreamWriter closes its stream, so this one is only flushed and the caller's
    ' stream stays open.
    Dim sw As New StreamWriter(data, System.Text.Encoding.UTF8)
    sw.Write(GetINIString())
    sw.Flush()
  End Sub

  ' Get a string representation of the ini file
  ' This is what the save methods use...
  Public Function GetINIString() As String
    Dim sb As New System.Text.StringBuilder(512)

    ' Sections come out in dictionary enumeration order: a header using the dictionary key, each
    ' key as "key = value", then one blank line. An empty section still gets its header, and no
    ' sections give an empty string.
    For Each sect In _sections

      ' Write the section name to the string
      sb.AppendLine("[" & sect.Key & "]")

      ' Write the values to the string
      For Each key In sect.Value.Keys
        sb.AppendLine(key & " = " & sect.Value(key))
      Next

      ' once we have written the value write a blank line
      sb.AppendLine()
    Next

    Return sb.ToString
  End Function

  ''' Clear all the sections and their key/value pairs from the File object
  Public Sub Clear()
    ' Sections are emptied before being dropped, so any Section reference a caller still holds
    ' also ends up with no keys.
    For Each kvp In _sections
      kvp.Value.Clear()
    Next

    _sections.Clear()
  End Sub

  ''' Get a non-null reference to a section.
  ''' If the section does not exist, it returns an empty (non-null) section
  Public ReadOnly Property SectionNoNull(
    sectionName As String
  ) As Section
    Get

      ' Check to see if the section name exists
      If _sections.ContainsKey(sectionName) Then
        ' The empty section returned for an unknown name is not added to the file, so values set
        ' on it are never saved.
        Dim sect As Section

        ' The section name exists so get a reference to
        ' the section object
        sect = _sections(sectionName)

        ' if section is not null then return it, otherwise
        ' return a new default section object
        If Not sect Is Nothing Then
          Return sect
        Else
          Return New Section
        End If

      Else

        ' Non existent section, return a new default section object
        Return New Section

      End If

    End Get

  End Property

  ''' Get a reference to a section object by name
  Default Public ReadOnly Property Section(
    sectionName As String
  ) As Section
    Get
      ' Check to see if the section name exists
      If _sections.ContainsKey(sectionName) Then

        ' The section exists, return a reference to it
        Return _sections(sectionName)
      End If

      ' The section doesn't exist so return nothing
      Return Nothing

    End Get
  End Property

  ''' Return a reference to the Sections
  ''' You can iterate through them with a foreach
  Public ReadOnly Property Sections() As Dictionary(Of String, Section).ValueCollection
    Get
      ' A live view that reflects later adds and removes; changing sections while enumerating it
      ' throws.
      Return _sections.Values
    End Get
  End Property

  ''' Add a new named section to the ini file
  Public Function AddSection(sectionName As String) As Boolean
    ' see if the section already exists, if it does return false
    '  to indicate that is existed already
    If _sections.ContainsKey(sectionName) Then
      ' Names compare case-insensitively, so "Main" and "MAIN" collide; the existing section is
      ' left as is.
      Return False
    End If

    ' Create a new section object
    Dim sect As New Section

    ' set the section name value
    sect.SetName(sectionName)

    ' add it to the collection
    _sections.Add(sectionName, sect)

    ' Return true to indicate success
    Return True
  End Function

  ''' Remove a named section (if it exists) from the ini file.
  Public Function RemoveSection(
 sectionName As String
) As Boolean

    ' If the section doesn't exist then return false
    If Not _sections.ContainsKey(sectionName) Then
      ' A preserving save also drops the removed section's header, keys and comments from the
      ' file.
      Return False
    End If

    ' remove the section from the Sections dictionary
    _sections.Remove(sectionName)

    ' Return true to indicate success
    Return True

  End Function

  ''' Get the next available random new filename 
  '''    this is used because we want to do secure writing and checking
  '''    on potential file errors
  Private Shared Function GetRandomNewFilename(name As String) As String

    ' start an index counter
    Dim i As Integer = 1

    ' make up a random filename by concatenating the start filename
    '  with .1 and then trying the next index until one is found
    '  that doesn't exist
    Dim sval As String

    ' Suffixes count up from 1 until a name is free, e.g. if "app.ini.1" exists then "app.ini.2"
    ' is returned.
    Do
      sval = name & "." & i.ToString
      i += 1

    Loop While System.IO.File.Exists(sval)

    Return sval

  End Function

End Class
