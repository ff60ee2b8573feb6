' Declares the state of the main form: controls, menus and timers held in WithEvents fields, plus
' private fields for playlists, playback status, library and settings navigation, stream retry
' counters, caches and background threads. Dispose is the only method here. It releases the
' components container, but only when disposing is True, and then passes control to the base Form.
' Option Strict in this file makes every narrowing conversion explicit, which matters for the
' Integer, Int32 and Single fields below.
Option Explicit On
Option Strict On
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Data.SqlServerCe
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsMobile
Imports Microsoft.WindowsCE.Forms
Imports Playlists
Imports NorveTec.DalraLin.ControlManager
Imports NorveTec.DalraLin.Library
Imports NorveTec.DalraLin.Settings
Imports MobilePrettyGui
Imports NorveTec.TagsMP3WMA
Imports NorveTec.TagXiph
Imports NorveTec.DalraLin.Native
Imports OpenNETCF.GDIPlus
Imports Language
Imports ErrorLog


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds components that need disposal. It may be Nothing, so Dispose checks it before calling
    ''' Dispose on it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed objects are released only on an explicit Dispose call. On the finalizer path
        ' other managed objects may already be finalized, so they are left alone.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs whatever the value of disposing, so the Form always releases its own
        ' window resources.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Any method with a Handles clause naming a WithEvents field is bound to whatever object the
    ''' field holds. Assigning a new object to the field moves those bindings to it, and assigning
    ''' Nothing detaches them.
    ''' </summary>
    Friend WithEvents PlaybackLabelTop As PlaybackLabel
    Friend WithEvents PrettyListMiddle As PrettyList

    Friend WithEvents SlidingButtonStripMain As SlidingButtonStrip
    Friend WithEvents ControlContainerMain As ControlContainer
    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread. Their handlers can therefore read and
    ''' change controls directly, without Invoke.
    ''' </summary>
    Friend WithEvents TimerAfterLoad As System.Windows.Forms.Timer
    Friend WithEvents MainMenuMain As System.Windows.Forms.MainMenu
    Friend WithEvents InputPanelMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents MenuItemLeft As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemRight As System.Windows.Forms.MenuItem
    Friend WithEvents TimerOverlay As System.Windows.Forms.Timer
    Friend WithEvents TimerTrackCounter As System.Windows.Forms.Timer
    Friend WithEvents TimerStatusMessageFlip As System.Windows.Forms.Timer
    Friend WithEvents TimerPlayAfterBriefDelay As System.Windows.Forms.Timer
    Friend WithEvents TimerStreamRetry As System.Windows.Forms.Timer
    Friend WithEvents TimerUpdateTrackPositionInDB As System.Windows.Forms.Timer
    Friend WithEvents TimerClosing As System.Windows.Forms.Timer
    Friend WithEvents TimerControlsButtonLongPress As System.Windows.Forms.Timer
    Friend WithEvents TimerFwdRewind As System.Windows.Forms.Timer
    Friend WithEvents BreadcrumbLabelMain As BreadcrumbLabel
    Friend WithEvents TimerStartFullScan As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuNowPlayingItem As System.Windows.Forms.ContextMenu
    Friend WithEvents ContextMenuItemNowPlayingRemoveItem As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemNowPlayingRefreshStreamURLs As System.Windows.Forms.MenuItem
    Friend WithEvents TimerStreamTitleFlip As System.Windows.Forms.Timer
    Friend WithEvents TimerSeekSet As System.Windows.Forms.Timer
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemNowPlayingMoveUp As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemNowPlayingMoveDown As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemMoveUp As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuLibraryAVPLItem As System.Windows.Forms.ContextMenu
    Friend WithEvents ContextMenuEditorItem As System.Windows.Forms.ContextMenu
    Friend WithEvents ContextMenuItemEditorRemoveItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemEditorMoveUp As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemEditorMoveDown As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemLibrarySendToMusic As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemLibrarySendToPodcast As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemLibrarySendToRadio As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemLibrarySendToEditor As System.Windows.Forms.MenuItem
    Friend WithEvents TimerLongPressAnimation As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuLibraryPlaylistItem As System.Windows.Forms.ContextMenu
    Friend WithEvents ContextMenuLibraryPlaylistItemIsFavorite As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemLibraryIsFavorite As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuItemNowPlayingEditItem As System.Windows.Forms.MenuItem
    Private _db As DalraLinDB
    Private _dsm As DeviceSleepManager
    Private _lmb As Library.MenuBuilder
    Private _smb As SettingsMenuBuilder
    Private _libraryRestartScan As Boolean
    ''' <summary>
    ''' Controls belong to the thread that created them. Code running on these Thread fields must
    ''' marshal any control access back through Invoke.
    ''' </summary>
    Private _nowPlayingUpdateThread As Thread
    Private _nowPlayingEntries As List(Of String)
    Private _thumbnailEntries As List(Of ThumbnailData)
    Private _thumbnailCache As List(Of ThumbnailData)
    Private _keyDownHandled As Boolean
    Private _keyPressHandled As Boolean
    Private _isExiting As Boolean
    Private _gracefulExit As Boolean
    Private _currentPlaylist As Playlists.AVPLPlaylist
    Private _currentAlbumName As String
    Private _currentTrackNumber As Int32
    Private _musicPlaylist As Playlists.AVPLPlaylist
    Private _podcastPlaylist As Playlists.AVPLPlaylist
    Private _radioPlaylist As Playlists.AVPLPlaylist
    Private _editorPlaylist As Playlists.AVPLPlaylist
    Private _cacheSaveThread As Thread
    ''' <summary>
    ''' Queue(Of T) is not thread-safe. When one thread enqueues and another dequeues, every access
    ''' has to share a common lock. Dequeue on an empty queue throws InvalidOperationException.
    ''' </summary>
    Private _cacheSaveQueue As Queue(Of CacheSaveItems)
    Private _cacheSaveQuit As Boolean

    Private _checkMemorizeThread As Thread
    Private _contextMenuAVPLE As Playlists.AVPLPlaylistEntry
    Private _contextMenuPlaylist As String
    Private _lastSmallLabel As Boolean
    Private _libraryIsEnabled As Boolean
    Private _slidingStripHeight As Integer
    ''' <summary>
    ''' Scaling an Integer size by this Single yields a Single. Under Option Strict it must be
    ''' converted back explicitly, for example CInt(40 * 1.5F) gives 60.
    ''' </summary>
    Private _dpiFactor As Single
    ''' <summary>
    ''' The list is typed by both the concrete button class and the strip item interface, so one
    ''' collection can serve code that expects either type.
    ''' </summary>
    Private _buttonStripItems As EnumerableInterfaceList(Of BottomStripButton, iSlidingButtonStripItem)
    Private _musicIndex As Integer
    Private _podcastIndex As Integer
    Private _radioIndex As Integer
    Private _libraryIndex As Integer
    Private _editorIndex As Integer
    Private _settingsIndex As Integer
    Private _currentIndex As Integer
    Private _playingIndex As Integer
    Private _prettyListMiddleShouldBeVisible As Boolean
    ''' <summary>
    ''' These Stopwatch fields are Nothing until assigned. Calling Start, Stop or Elapsed before
    ''' that throws NullReferenceException.
    ''' </summary>
    Private _streamStopWatch As Stopwatch
    Private _streamSongStopWatch As Stopwatch
    Private _showStatusMessageAlt As Boolean
    Private _streamRetryStart As Integer
    Private _streamRetryTicks As Integer
    Private _streamRetryMaxTicks As Integer
    Private _streamRetry As Integer
    Private _streamRetryFlushed As Boolean
    Private _noItemLoaded As Boolean
    Private _libraryScrollPositionSlide As Integer
    ''' <summary>
    ''' A Stack is last-in, first-out. After pushing 0 and then 120, Pop returns 120 first, so the
    ''' newest level comes back before older ones. Pop on an empty stack throws
    ''' InvalidOperationException, so check Count first.
    ''' </summary>
    Private _libraryScrollPosition As Stack(Of Integer)
    Private _settingScrollPosition As Integer
    Private _settingScrollPositionSlide As Integer
    Private _editorScrollPositionSlide As Integer
    Private _libraryBreadcrumb As Stack(Of String)
    Private _settingsBreadcrumb As Stack(Of String)
    Private _nextMenuBreadcrumb As String
    Private _statusBitrate As Integer
    ''' <summary>
    ''' These fields start at their type defaults: False for Boolean, 0 for Integer and Nothing for
    ''' String. A first comparison against a live value that equals the default therefore reports no
    ''' change.
    ''' </summary>
    Private _lastIsReady As Boolean
    Private _lastNoItemLoaded As Boolean
    Private _lastIsWait As Boolean
    ''' <summary>
    ''' Enum fields default to the member whose underlying value is 0, or to 0 itself if no member
    ''' has that value.
    ''' </summary>
    Private _lastStatus As AudioEngine.MAP_STATUS
    Private _lastStreamStatus As AudioEngine.MAP_STREAMING_STATUS
    Private _lastStreamURLIndex As Integer
    Private _lastMonitorIsUpdating As Boolean
    Private _lastPodcastIsUpdating As Boolean
    Private _lastPodcastIsDownloading As Boolean
    Private _lastPodcastDownloadedBytes As Integer
    Private _lastPodcastDownloadSize As Integer
    Private _lastArtist As String
    Private _lastTitle As String
    Private _lastButtonDownFunc As Integer
    Private _lastButtonDownParam As Integer
    Private _forwardRewindIsRewind As Boolean
    Private _longPressStopWatch As Stopwatch
    Private _isFinishedLoading As Boolean

    ''' <summary>
    ''' This list is Nothing until created. Adding to it before then throws NullReferenceException.
    ''' </summary>
    Private _controlSourceSubMenuList As List(Of System.Windows.Forms.MenuItem)

    ''' <summary>
    ''' Declaring these menu items WithEvents lets Handles clauses bind to their Click events as
    ''' soon as the items are assigned.
    ''' </summary>
    Friend WithEvents _menuItemSettingsResetEventsFile As System.Windows.Forms.MenuItem
    Friend WithEvents _menuItemSettingsResetLibraryFile As System.Windows.Forms.MenuItem
    Friend WithEvents _menuItemSettingsResetPodcastsFile As System.Windows.Forms.MenuItem
    Friend WithEvents _menuItemSettingsResetRegExFile As System.Windows.Forms.MenuItem
    Friend WithEvents _menuItemSettingsResetSchemaFile As System.Windows.Forms.MenuItem
    Friend WithEvents _menuItemSettingsResetSettingsFile As System.Windows.Forms.MenuItem

    Friend WithEvents _menuItemExit As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' The separators are plain Private fields without WithEvents, so no Handles clause can bind to
    ''' their events.
    ''' </summary>
    Private _menuItemSeparator1 As System.Windows.Forms.MenuItem
    Private _menuItemSeparator2 As System.Windows.Forms.MenuItem
    Private _menuItemSeparator3 As System.Windows.Forms.MenuItem
    Private _menuItemSeparator4 As System.Windows.Forms.MenuItem

End Class
