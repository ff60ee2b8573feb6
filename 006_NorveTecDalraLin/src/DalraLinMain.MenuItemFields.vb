' Declares the form's menu item fields, grouped into the main screen and library menu, the
' playlist editor menu, and the settings menu. Every field is declared WithEvents, so any method
' of this class with a Handles clause naming one of them is attached to whatever MenuItem the
' field holds. The fields start as Nothing and hold no menu structure themselves; creating the
' items, nesting them and adding them to a menu all happen outside this file.
Imports System.Data.SqlServerCe
Imports Microsoft.WindowsMobile.Status
Imports OpenNETCF
Imports OpenNETCF.Drawing.Imaging
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.IO
Imports NorveTec.ErrorReports

Partial Public Class DalraLinMain
    Inherits System.Windows.Forms.Form

#Region "ContextMenu: Main Screen and Libraries"
    '------------------
    'Context Menu Item 0: Control
    '------------------
    Private WithEvents _menuItemControlStop As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A field still holding Nothing cannot be added to a menu or raise Click, so each of these
    ''' needs a MenuItem assigned before the menu is built.
    ''' </summary>
    Private WithEvents _menuItemControlClose As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlSource As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlPrevious As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlNext As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlRepeat As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlShuffle As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemControlNextScene As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Being Private, these items can be reached only from code inside DalraLinMain. Other classes
    ''' cannot attach handlers to them directly.
    ''' </summary>
    Private WithEvents _menuItemControlSetVolume As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 1: Add to Playlist
    '------------------
    Private WithEvents _menuItemOpenPlaylistFile As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemAddMusicFile As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemClearList As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemOpenInPlaylistEditor As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 2: Libraries
    '------------------
    Private WithEvents _menuItemLibraryRefreshList As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemLibraryRescanStart As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Assigning a new MenuItem to a WithEvents field detaches Handles-bound handlers from the old
    ''' item and attaches them to the new one. Replacing an item therefore keeps its wiring without
    ''' any AddHandler or RemoveHandler calls.
    ''' </summary>
    Private WithEvents _menuItemLibraryRescanCancel As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemLibraryUpdatePodcastsStart As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemLibraryUpdatePodcastsCancel As System.Windows.Forms.MenuItem
#End Region
#Region "ContextMenu: Playlist Editor"
    '------------------
    'Context Menu Item 0: Open
    '------------------
    Private WithEvents _menuItemEditorOpen As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorOpenPlaylistFile As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Setting one of these fields to Nothing detaches its Handles-bound handlers. The MenuItem
    ''' object itself stays in any menu it was already added to.
    ''' </summary>
    Private WithEvents _menuItemEditorOpenNPMusic As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorOpenNPPodcast As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorOpenNPRadio As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 1: Save
    '------------------
    Private WithEvents _menuItemEditorSaveAs As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 2: Send to other Editor
    '------------------
    Private WithEvents _menuItemEditorSendTo As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The type is written out in full, so these declarations compile whether or not the Imports
    ''' list includes System.Windows.Forms.
    ''' </summary>
    Private WithEvents _menuItemEditorSendToNPMusic As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorSendToNPPodcast As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorSendToNPRadio As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 3: Sort
    '------------------
    Private WithEvents _menuItemEditorSort As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorSortAlphaL1 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Each field is a separate object even where captions may match. A handler bound to one item
    ''' does not fire for another.
    ''' </summary>
    Private WithEvents _menuItemEditorSortAlphaL2 As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorSortType As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorReverse As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 4: Add
    '------------------
    Private WithEvents _menuItemEditorAddFile As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemEditorAddStream As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Item 5: Clear List
    '------------------
    Private WithEvents _menuItemEditorClearList As System.Windows.Forms.MenuItem
#End Region
#Region "ContextMenu: Settings Menu"
    '------------------
    'Context Menu Folder 0: Power
    '------------------
    Private WithEvents _menuItemSettingsResetAudioEngine As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' These settings items follow the same WithEvents rules as the items above.
    ''' </summary>
    Private WithEvents _menuItemSettingsResetLibraryItemUpdateStatus As System.Windows.Forms.MenuItem
    '------------------
    'Context Menu Folder 1: INI Options
    '------------------
    Private WithEvents _menuItemSettingsResetINIFiles As System.Windows.Forms.MenuItem
    Private WithEvents _menuItemSettingsResetAllFiles As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The last field has no special role and no other item depends on it.
    ''' </summary>
    Private WithEvents _menuItemSettingsResetControlsFile As System.Windows.Forms.MenuItem
#End Region

End Class
