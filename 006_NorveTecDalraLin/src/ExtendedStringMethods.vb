Imports System.Text
Friend Module ExtendedStringMethods

#Region "String Methods"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function StringSplitByString(ByVal src As String, ByVal sep As String) As String()
        Dim rs As New List(Of String)
        Dim srcstr As New String(CType(src, Char()))
        ' Each pass takes the text before the first sep and continues after it. A trailing
        ' separator adds no empty element.
        Do Until srcstr = String.Empty
            Dim ind As Integer = srcstr.IndexOf(sep)
            ' A separator at index 0, or no separator, ends the loop with the whole remainder as
            ' one element. For sep ",", "a,,b" gives {"a", ",b"}.
            If ind >= 1 Then
                rs.Add(srcstr.Substring(0, ind))
                If ind + sep.Length < srcstr.Length Then
                    srcstr = srcstr.Substring(ind + sep.Length)
                Else
                    srcstr = String.Empty
                End If
            Else
                rs.Add(srcstr)
                srcstr = String.Empty
            End If
        Loop
        Return rs.ToArray
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function StringCaseInsensitiveReplace(ByVal original As String, ByVal search As String, ByVal replace As String) As String

        If String.IsNullOrEmpty(original) OrElse String.IsNullOrEmpty(search) Then
            Return original
        End If

        ' Append characters one by one, except when search string is found
        ' or until original string has been iterated.

        Dim oldPos As Integer = 0
        Dim newPos As Integer = -1

        Dim sb As New StringBuilder()

        ' Matches are found left to right without overlap, and inserted text is never searched
        ' again. Replacing "FOO" with "x" in "Foo foo" gives "x x".
        Do
            ' Optimization 1: Use StringComparison over manual use of ToLower or ToUpper
            newPos = original.IndexOf(search, oldPos, StringComparison.OrdinalIgnoreCase)

            If newPos < 0 Then
                sb.Append(original, oldPos, original.Length - oldPos)
                Exit Do
            End If

            sb.Append(original, oldPos, newPos - oldPos)
            sb.Append(replace)

            ' Optimization 2: Move substring margin by search length instead of always incrementing by 1
            oldPos = newPos + search.Length

        Loop

        Return sb.ToString()

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function StringRemoveBetween(ByVal original As String, ByVal startStr As String, ByVal endStr As String) As String

        If String.IsNullOrEmpty(original) OrElse String.IsNullOrEmpty(startStr) OrElse String.IsNullOrEmpty(endStr) Then
            Return original
        End If

        Dim start As Integer = -1
        Dim stop1 As Integer = -1
        Dim oldPos As Integer = 0
        Dim sb As New StringBuilder()
        Do
            start = original.IndexOf(startStr, oldPos, StringComparison.OrdinalIgnoreCase)
            ' The end marker is searched only after the start marker, and the first one found
            ' closes the span.
            stop1 = original.IndexOf(endStr, start + 1, StringComparison.OrdinalIgnoreCase)
            If start < 0 OrElse stop1 < 0 Then
                sb.Append(original, oldPos, original.Length - oldPos)
                Exit Do
            End If

            ' Each span from startStr through endStr is dropped. "a[b]c[d]e" with "[" and "]"
            ' gives "ace". An unmatched start keeps the rest of the text.
            sb.Append(original, oldPos, start - oldPos)
            oldPos = stop1 + endStr.Length
        Loop

        Return sb.ToString()

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function StringNoNull(ByVal str As String)
        If str Is Nothing Then
            Return String.Empty
        End If
        Return str
    End Function

    ''' <summary>
    ''' Removes all double \ from any path
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function StripExtraSlashesInPath(ByVal str As String) As String
        Dim path As String = str
        ' Repeats until no doubled backslash is left, so "a\\\\b" becomes "a\b". This also lets
        ' folder end with "\".
        Do Until Not path.Contains("\\")
            path = path.Replace("\\", "\")
        Loop
        Return path
    End Function

#End Region

    ''' <summary>
    ''' Gets a random file name for playlist with the specified length random + number
    ''' Seed is the string prefix, randLen is the length of random digits, CountLen is the length of the number
    ''' </summary>
    Public Function GetRandomFileName(ByVal folder As String, ByVal seed As String, ByVal randLen As Integer, ByVal countLen As Integer, ByVal ext As String) As String
        'Get a Guid from .NET; strip out the dashes - and get the specified amount of characters
        Dim count As Integer = 0
        Dim path As String = String.Empty
        Dim randomGuid As System.Guid
        'Strip illegal characters from Seed
        Dim seedout() As Char = seed.ToArray
        For index As Integer = 0 To seedout.Length - 1
            ' Characters outside this list become "_", so the seed cannot add path separators or
            ' other characters to the name.
            If Not "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_".Contains(seedout(index)) Then
                seedout(index) = "_"c
            End If
        Next
        seed = New String(seedout)
        'Generate random file name
        Do
            randomGuid = System.Guid.NewGuid
            ' Right takes up to randLen of the 32 hex digits. count is zero-padded to countLen.
            ' Folder "\Music", seed "My List", randLen 6, countLen 2 and ext ".m3u" give
            ' "\Music\My_List" + six hex + "00.m3u".
            path = seed & Right(randomGuid.ToString("N"), randLen) & count.ToString("D" & countLen.ToString)
            path = folder & "\" & path & ext
            path = path.StripExtraSlashesInPath
            count += 1
        Loop While IO.File.Exists(path)
        Return path
    End Function


End Module
