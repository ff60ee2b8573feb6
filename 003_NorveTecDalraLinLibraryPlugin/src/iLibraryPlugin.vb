Imports NorveTec.DalraLin.Library.Language

''' <summary>
''' Interface definition for the library plugin.  Any plugin for the library plugin page must implement this interface.
''' </summary>
Public Interface iLibraryPlugin

    Sub SetLanguageStrings(ByVal lang As LanguageReader)
    Sub SetColors(ByVal col As Colors)
    Function NextMenu(ByVal key As String) As Boolean
    Sub CancelAsync()
    Event NextMenuAsyncCompleted()
    Function PreviousMenu() As Boolean
    Function GetRefreshListString() As String
    Function RefreshListFromString(ByVal RefreshString As String) As iLibraryItem()
    ReadOnly Property Items() As iLibraryItem()

    ''' <summary>
    ''' Handlers answer through the ByRef value and keyFound arguments, which the plugin reads after
    ''' RaiseEvent returns; with no handler attached, both keep their prior values.
    ''' </summary>
    Event GetApplicationSetting(ByVal section As String, ByVal key As String, ByRef value As String, ByRef keyFound As Boolean)

End Interface
