' A shared error logger appends one timestamped line per message to a log file. When MaxRows is
' positive, it first trims the file so that only the newest MaxRows lines remain. The path, row
' limit and language reader are shared by every caller and are set through write-only properties.
' Language must be set before any file error occurs, because the message boxes use it. Trimming
' and appending run under one lock.
Imports System.IO
Imports System.Web

Public Class ErrorLog
    
    Private Shared _language As Language.LanguageReader
    ''' <summary>
    ''' A path starting with a backslash and no drive resolves to the root of the current drive.
    ''' </summary>
    Private Shared _logPath As String = "\DalraLinError.log"
    ''' <summary>
    ''' Any value of zero or less, including this default of -1, turns trimming off.
    ''' </summary>
    Private Shared _logLength As Integer = -1

    Public Shared WriteOnly Property LogPath() As String
        Set(ByVal Value As String)
            _logPath = Value
        End Set
    End Property

    Public Shared WriteOnly Property Language() As Language.LanguageReader
        Set(ByVal Value As Language.LanguageReader)
            _language = Value
        End Set
    End Property

    Public Shared WriteOnly Property MaxRows() As Integer
        Set(ByVal Value As Integer)
            _logLength = Value
        End Set
    End Property

    Public Shared Sub WriteToErrorLog(ByVal msg As String)

        ' Locking on the type object keeps trimming and appending from interleaving between
        ' threads of this process.
        SyncLock GetType(ErrorLog)
            ErrorLogCleanup()

            Dim fs As FileStream = Nothing
            Try
                ' Append mode creates the file if it is missing, and FileShare.Read still lets
                ' other readers open it.
                fs = New FileStream(_logPath, FileMode.Append, FileAccess.Write, FileShare.Read)
                Dim s As StreamWriter = Nothing
                Try
                    s = New StreamWriter(fs)
                    ' URL encoding keeps each entry on one line. For example, the message "a b"
                    ' followed by a newline and "c" is written as "a+b%0ac". Spaces in the
                    ' timestamp become + to match.
                    s.WriteLine((DateTime.Now.ToString().Replace(" ", "+")) & " " & HttpUtility.UrlEncode(msg))
                    s.Flush()
                Finally
                    ' Closing the writer also closes the stream, so fs is cleared and the outer
                    ' Finally does not close it again.
                    If (Not s Is Nothing) Then
                        s.Close()
                        s = Nothing
                        fs = Nothing
                    End If
                End Try
            Catch ex As Exception
                ' Failures are shown to the user instead of being thrown to the caller.
                System.Windows.Forms.MessageBox.Show(_language.GetString("UnableToWriteErrorLog") & " " & ex.Message)
            Finally
                If (Not fs Is Nothing) Then
                    fs.Close()
                End If
            End Try
        End SyncLock
    End Sub

    Private Shared Sub ErrorLogCleanup()
        If File.Exists(_logPath) Then
            If _logLength > 0 Then
                Dim logtail As Queue(Of String) = New Queue(Of String)()
                Dim fs As FileStream = Nothing
                Try
                    fs = New FileStream(_logPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim s As StreamReader = Nothing
                    Try
                        s = New StreamReader(fs)
                        While Not s.EndOfStream
                            logtail.Enqueue(s.ReadLine())
                            If logtail.Count > _logLength Then
                                logtail.Dequeue()
                            End If
                        End While
                    Finally
                        If Not s Is Nothing Then
                            s.Close()
                            s = Nothing
                            fs = Nothing
                        End If
                    End Try
                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show(_language.GetString("UnableToTruncateErrorLog") & " [1] " & ex.Message)
                    ' If the read fails, the file is left as it is, and the caller still appends
                    ' afterwards.
                    Return
                Finally
                    If Not fs Is Nothing Then
                        fs.Close()
                    End If
                End Try

                fs = Nothing
                Try
                    ' Truncate empties the existing file so that only the kept lines are written
                    ' back, oldest first.
                    fs = New FileStream(_logPath, FileMode.Truncate, FileAccess.Write, FileShare.Read)
                    Dim s As StreamWriter = Nothing
                    Try
                        s = New StreamWriter(fs)
                        While logtail.Count > 0
                            s.WriteLine(logtail.Dequeue())
                        End While
                        s.Flush()
                    Finally
                        If Not s Is Nothing Then
                            s.Close()
                            s = Nothing
                            fs = Nothing
                        End If
                    End Try
                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show(_language.GetString("UnableToTruncateErrorLog") & " [2] " & ex.Message)
                Finally
                    If Not fs Is Nothing Then
                        Try
                            fs.Close()
                        Catch
                        End Try
                    End If
                    If Not fs Is Nothing Then
                        Try
                            fs.Close()
                        Catch
                        End Try
                    End If
                End Try
            End If
        End If
    End Sub

End Class
