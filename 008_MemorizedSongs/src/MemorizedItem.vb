' Library item for one memorized song, seen by the plugin interface as its title plus a combined
' artist and date line. The icon, the playlist reference and the interface's text setters do
' nothing. Each new instance takes its key from a shared counter, and that key also serves as the
' hash code.
Imports NorveTec.DalraLin.Library.Plugin
Imports System.Drawing

Imports NorveTec.DalraLin.Playlists

Public Class MemorizedItem
   Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem


   Private _key As Integer
   Private _artist As String = String.Empty
   Private _title As String = String.Empty
   Private _date As String = String.Empty
   Private _station As String = String.Empty

   ''' <summary>
   ''' The first item gets key Int32.MinValue (-2147483648), the second -2147483647, and so on.
   ''' </summary>
   Private Shared hash As Integer = Int32.MinValue
   Public Sub New()
      _key = hash
      hash += 1
   End Sub

   Public Property AVPLRef() As NorveTec.DalraLin.Playlists.AVPLPlaylistEntry Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem.AVPLRef
      Get
         Return Nothing
      End Get
      Set(ByVal value As NorveTec.DalraLin.Playlists.AVPLPlaylistEntry)

      End Set
   End Property

   Public Property Icon() As Bitmap Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem.Icon
      Get
         Return Nothing
      End Get
      Set(ByVal value As Bitmap)

      End Set
   End Property

   Public Property Key() As String Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem.Key
      Get
         Return _key.ToString()
      End Get
      Set(ByVal value As String)
         ' A string that is not a valid integer, or Nothing, leaves the key unchanged because the
         ' parse exception is swallowed.
         Try
            _key = Integer.Parse(value)
         Catch
         End Try
      End Set
   End Property

   Public Property Text() As String Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem.Text
      Get
         ' The displayed text is always the title; setting Text through the interface has no
         ' effect.
         Return _title
      End Get
      Set(ByVal value As String)

      End Set
   End Property

   Public Property Subtext() As String Implements NorveTec.DalraLin.Library.Plugin.iLibraryItem.Subtext
      Get
         ' Example: artist "A" and date "D" give "A - D"; with an empty artist only "D" is
         ' returned; with both empty the result is an empty string.
         If _artist.Length > 0 AndAlso _date.Length > 0 Then
            Return _artist & " - " & _date
         ElseIf _artist.Length > 0 Then
            Return _artist
         ElseIf _date.Length > 0 Then
            Return _date
         Else
            Return String.Empty
         End If
      End Get
      Set(ByVal value As String)

      End Set
   End Property
   Public Property Artist() As String
      Get
         Return _artist
      End Get
      Set(ByVal value As String)
         _artist = value
      End Set
   End Property

   Public Property Title() As String
      Get
         Return _title
      End Get
      Set(ByVal value As String)
         _title = value
      End Set
   End Property

   Public Property [Date]() As String
      Get
         Return _date
      End Get
      Set(ByVal value As String)
         _date = value
      End Set
   End Property

   Public Property Station() As String
      Get
         Return _station
      End Get
      Set(ByVal value As String)
         _station = value
      End Set
   End Property

   Public ReadOnly Property HasData() As Boolean
      Get
         ' Only artist and title count here; an item holding just a date or station reports no
         ' data.
         If _artist.Length > 0 OrElse _title.Length > 0 Then
            Return True
         Else
            Return False
         End If
      End Get
   End Property

   Public Overrides Function GetHashCode() As Integer
      ' Because the hash is the key, assigning a new Key changes the hash code of an existing
      ' item.
      Return _key
   End Function
End Class
