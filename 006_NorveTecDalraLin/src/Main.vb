' Runs the application's whole lifetime from one routine. It clears read-only flags and leftovers
' in the application folder, loads the language, sets up the error log, and builds the audio
' engine, podcast manager and main form. It then runs the form's message loop and tears everything
' down afterwards. TerminateWithoutReportException passes through every handler and is swallowed
' at the outer level, so it ends the program with no message box and no log entry. Threads in
' MainThreadPool are aborted after a crash and joined before exit.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO
Imports NorveTec.DalraLin.ErrorLog

Module Main
    Public Class TerminateWithoutReportException
        Inherits Exception
    End Class

    Public Sub ch()
        Try
            If True Then

                Try
                    FixReadOnlyAndCleanup()

                    Dim audioEngineReference As AudioEngine = Nothing
                    Dim podcastManagerReference As PodcastManager = Nothing
                    Dim mainFormReference As DalraLinMain = Nothing

                    'set up error log and audio driver
                    Try
                        ' The language is loaded first because its reader is handed to the error
                        ' log on the next line.
                        NorveTec.DalraLin.Language.LoadLanguage(NorveTec.DalraLin.Settings.LanguageFolder, NorveTec.DalraLin.Settings.LanguageFolderDefault)
                        ErrorLog.Language = NorveTec.DalraLin.Language.GetLanguageReader
                        ErrorLog.LogPath = NorveTec.DalraLin.Settings.ErrorLogPath
                        ErrorLog.MaxRows = NorveTec.DalraLin.Settings.ErrorLogLengthRows

                        ErrorLog.WriteToErrorLog("<<< Application Start >>> " + System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)

                        audioEngineReference = New AudioEngine
                        podcastManagerReference = New PodcastManager

                        _mn = New DalraLinMain

                    Catch ex As TerminateWithoutReportException
                        Throw
                    Catch ex As Exception
                        ' Any other startup failure is shown to the user and rethrown. The outer
                        ' handler logs it, and the message loop and its shutdown block are
                        ' skipped.
                        MessageBox.Show("Unable to initialize DalraLin: " + ex.Message, "DalraLin")
                        Throw
                    End Try

                    Try
                        audioEngineReference.StartAudioEngine()
                        _mn.SetAudioEngine(audioEngineReference)
                        _mn.SetPodcastManager(podcastManagerReference)
                        ' Blocks until the main form closes. A normal close returns here, and the
                        ' Finally block below then ends the audio engine and stops the podcast
                        ' manager.
                        Application.Run(_mn)
                    Catch ex As Exception When _mn.GracefulExit
                        TerminateAllDanglingThreads()
                    Catch tf As TerminateWithoutReportException
                        Throw
                    Catch tc As Exception
                        ' Worker threads are aborted before the crash is logged and the message
                        ' box waits for the user.
                        TerminateAllDanglingThreads()
                        WriteToErrorLog("!! APPLICATION CRASH !!" + vbNewLine + tc.ToString)

                        Dim errorMessage As String = "An error has occurred which has caused DalraLin to crash.  For information on the error, see the error log file.  For help with this error, post this error to the forums for the DalraLin online community.  Exception:"
                        ' The English text is the fallback when the language has no AppCrashError
                        ' key.
                        If NorveTec.DalraLin.Language.IsLanguageKeyValid("AppCrashError") Then
                            errorMessage = NorveTec.DalraLin.Language.GetLanguageString("AppCrashError")
                        End If
                        MessageBox.Show(errorMessage + " " + tc.GetType().ToString + " / " + tc.Message, "DalraLin")
                    Finally
                        If audioEngineReference IsNot Nothing Then audioEngineReference.EndAudioEngine()

                        If podcastManagerReference IsNot Nothing Then
                            podcastManagerReference.RaiseEvents = False
                            podcastManagerReference.Stop()
                        End If
                    End Try
                Catch tf As TerminateWithoutReportException
                Catch tc As Exception
                    WriteToErrorLog("Crash while terminating application: " + vbNewLine + tc.ToString)
                End Try

            End If
        Finally
            ' Each shutdown step has its own empty Catch, so a failure in one never skips the
            ' steps after it.
            Try
                SpinDanglingThreads()
            Catch
            End Try
            Try
                WriteToErrorLog("<<< Application End >>>")
            Catch
            End Try
            Try
                Application.Exit()
            Catch

            End Try
        End Try
    End Sub

    '// Collect and terminate all dangling threads
    Private _mainThreadPool As List(Of Threading.Thread) = New List(Of Threading.Thread)

    ''' <summary>
    ''' Threads in this list are aborted by TerminateAllDanglingThreads and waited for by
    ''' SpinDanglingThreads.
    ''' </summary>
    Public ReadOnly Property MainThreadPool() As List(Of Threading.Thread)
        Get
            Return Main._mainThreadPool
        End Get
    End Property

    Private _mn As DalraLinMain = Nothing

    Public ReadOnly Property MainFormReference() As DalraLinMain
        Get
            Return Main._mn
        End Get
    End Property

    Friend Sub TerminateAllDanglingThreads()
        ' An abort failure on one thread is ignored, and the loop moves on to the next.
        SyncLock MainThreadPool
            For Each t As Threading.Thread In MainThreadPool
                Try
                    t.Abort()
                Catch
                End Try
            Next
        End SyncLock
    End Sub

    Friend Sub SpinDanglingThreads()
        ' Join waits with no timeout and without the lock. After a normal exit no abort was sent,
        ' so shutdown waits for every listed thread to finish on its own.
        For Each t As Threading.Thread In MainThreadPool
            Try
                t.Join()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Remove read-only attribute and remove any unnecessary files still remaining in the app directory
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub FixReadOnlyAndCleanup()
        Dim rootDirectory As String = Settings.ApplicationPath

        'remove read-only files due to windows runonce call
        Try
            ' Each file has its own Try so one failing file does not stop the rest, and the outer
            ' Try ignores a missing or unreadable folder.
            For Each f As String In System.IO.Directory.GetFiles(rootDirectory)
                Try
                    Dim fsi As New FileInfo(f)

                    'if the file has read only set then remove the read only attribute
                    If (fsi.Attributes And FileAttributes.ReadOnly) <> 0 Then
                        ' Clears only the read-only bit, so ReadOnly plus Archive becomes just
                        ' Archive.
                        fsi.Attributes = fsi.Attributes And Not FileAttributes.ReadOnly
                    End If
                Catch
                End Try
            Next
        Catch

        End Try
        Try
            ' The INI subfolder gets the same treatment, and its own subfolders are not visited.
            For Each f As String In System.IO.Directory.GetFiles(rootDirectory + "\INI")
                Try
                    Dim fsi As New FileInfo(f)

                    'if the file has read only set then remove the read only attribute
                    If (fsi.Attributes And FileAttributes.ReadOnly) <> 0 Then
                        fsi.Attributes = fsi.Attributes And Not FileAttributes.ReadOnly
                    End If
                Catch
                End Try
            Next
        Catch

        End Try

        'delete multicab application left over from update installer
        Try
            If File.Exists(rootDirectory + "\multicab.exe") Then File.Delete(rootDirectory + "\multicab.exe")
        Catch

        End Try
    End Sub

End Module
