Imports NorveTec.DalraLin.Playlists
Imports System.Drawing

''' <summary>
''' Defines items that can be on the user interface.
''' </summary>
Public Interface iLibraryItem

    ''' <summary>
    ''' Every member is read-write, so any value can be replaced after the item is built.
    ''' </summary>
    Property Icon() As Bitmap
    Property Text() As String
    Property Subtext() As String
    Property Key() As String
    ''' <summary>
    ''' If this entry has an AVPL entry, create a reference to it here.
    ''' </summary>
    Property AVPLRef() As AVPLPlaylistEntry
End Interface
