''' Provides access to the key value pairs
''' of one section in a certain ini file.
Public Class Section

' defines the sections name
    Private _name As String = ""

' holds the key related to the section
    Private _valuePair As New Dictionary(Of String, ValueTristate)(System.StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Pairs the stored text with a flag used only by the preserving save: True once the key
    ''' has been written in the current pass.
    ''' </summary>
    Friend Class ValueTristate

  Public Sub New()
    _value = String.Empty
    _tristate = False
  End Sub

  Private _value As String
  Public Property Value() As String
    Get
      Return _value
    End Get
    Set
      ' VB names are case-insensitive, so _Value is _value, and Value here is the setter's
      ' incoming value.
      _Value = Value
    End Set
  End Property

  Private _tristate As Boolean
  Public Property Tristate() As Boolean
    Get
      Return _tristate
    End Get
    Set
      _tristate = Value
    End Set
  End Property
  End Class

''' <summary>
''' Renaming does not re-key the owning File's dictionary; this name is what the preserving save
''' writes for appended sections.
''' </summary>
Friend Sub SetName(newname As String)
  _name = newname
  End Sub

Public ReadOnly Property Name() As String
  Get
    Return _name
    End Get
End Property

''' Clear this section of all key value pairs
Public Sub Clear()
  _valuePair.Clear()
End Sub

' Add a string valu to the section. 
' Will overwrite the object if it exists
Public Sub Add(key As String, value As String)

  ' if the key alread exists then overwrite its value,
  '  otherwise add it....
  If _valuePair.ContainsKey(key) Then
    ' Nothing is stored as an empty string, so StringValue returns Nothing only for a missing
    ' key. An existing key keeps its tristate flag.
    _valuePair(key).Value = IIf(value Is Nothing, "", value)
  Else
    Dim v As New ValueTristate
    v.Value = IIf(value Is Nothing, "", value)
    _valuePair.Add(key, v)
  End If

End Sub

' Add an integer value to the section
' This will overwrite the key if it exists
Public Sub Add(key As String, value As Integer)
  Add(key, value.ToString)
End Sub

' Add a long value to the section
' This will overwrite the key if it exists
Public Sub Add(key As String, value As Long)
  Add(key, value.ToString)
End Sub

' Add a boolean value to the section (as either a 1 or 0)
' This will overwrite the key if it exists
Public Sub Add(key As String, value As Boolean)
  ' Stored as "1" or "0"; reading treats any nonzero integer as True.
  If value Then
    Add(key, "1")
  Else
    Add(key, "0")
  End If
End Sub

' Remove a key. Return success or failure
Public Function Remove(key As String) As Boolean
  Return _valuePair.Remove(key)
End Function

' A list of all the keys
' this is a copy of the keys list.
Public ReadOnly Property Keys() As String()
  Get
    ' Returns a copy, so keys can be removed while looping over the result.
    Return _valuePair.Keys.ToArray
  End Get
End Property

' Gives access to all the values in the sections
' they are all stored as strings
Default Public Property StringValue(key As String) As String
  Get
    ' see if the key exists, and if it does, 
    If _valuePair.ContainsKey(key) Then
      ' it exists, so return the current value
      Return _valuePair(key).Value
    Else
      ' it doesn't exist, return null (nothing)
      Return Nothing
    End If
  End Get
  Set
    ' see if the key exists.
    If _valuePair.ContainsKey(key) Then
      ' key exists so either set the value, or remove it
      If Not value Is Nothing Then
        _valuePair(key).Value = value
      Else
        ' remove it.
        Remove(key)
      End If
    Else
      ' Key doesn't exist so add it, unless the value is nothing
      If Not value Is Nothing Then
        Add(key, value)
      End If
    End If

  End Set
End Property

' Gives access to all the values in the sections
' they are all stored as strings. You have to specify a default value
Public ReadOnly Property StringValueNoNull(
  key As String,
  Optional defaultValue As String = ""
) As String
  Get
    ' see if the key exists
    If _valuePair.ContainsKey(key) Then
      ' it exists, so return the value
      Return _valuePair(key).Value
    Else
      ' it doesn't exist, so return the default value.
      Return defaultValue
    End If

  End Get
End Property

' Gives access to all the values in the sections
' if the values can be converted to integers.
' Access is the same as a string.
Public Property IntegerValue(key As String) As Nullable(Of Integer)
  Get
    ' see if the key is defined, and if it is, try to parse the integer.
    If _valuePair.ContainsKey(key) Then
      ' Text that is not a whole number in Integer range, such as "abc", "" or "3000000000",
      ' yields Nothing instead of throwing.
      Try
        ' Return the parsed integer
        Return Integer.Parse(_valuePair(key).Value)
      Catch
      End Try
    End If

    Return Nothing
  End Get
  Set(value As Nullable(Of Integer))
    If _valuePair.ContainsKey(key) Then
      If value.HasValue Then
        _valuePair(key).Value = value.ToString
      Else
        ' Setting Nothing removes the key; on a missing key it does nothing.
        Remove(key)
      End If
    Else
      If value.HasValue Then
        Add(key, value.Value)
      End If

    End If
  End Set
End Property

' Gives access to all the values in the sections
' if the values can be converted to integers.
' Access is the same as a string. You must specify a default value
Public ReadOnly Property IntegerValueNoNull(
  key As String,
  Optional defaultValue As Integer = 0
) As Integer
  Get

    ' get the integer value
    Dim n = IntegerValue(key)

    ' if the value isn't null then return it
    ' otherwise return the default value
    If n.HasValue Then
      ' HasValue was checked, so this conversion cannot throw.
      Return n
    Else
      Return defaultValue
    End If

  End Get
End Property

' Gives access to all the values in the sections
' if the values can be converted to Longs.
' Access is the same as a string.
Public Property LongValue(key As String) As Nullable(Of Long)
  Get
    ' see if the key is defined, and if it is, try to parse the long.
    If _valuePair.ContainsKey(key) Then
      ' Same as IntegerValue but in Long range, so "3000000000" parses here.
      Try
        ' Return the parsed long
        Return Long.Parse(_valuePair(key).Value)
      Catch
      End Try

    End If

    Return Nothing
  End Get
  Set(value As Nullable(Of Long))
    If _valuePair.ContainsKey(key) Then
      If value.HasValue Then
        _valuePair(key).Value = value.ToString
      Else
        Remove(key)
      End If
    Else
      If value.HasValue Then
        Add(key, value.Value)
      End If

    End If
  End Set
End Property

' Gives access to all the values in the sections
' if the values can be converted to long values.
' You need to specify a default value
Public ReadOnly Property LongValueNoNull(key As String,
Optional defaultValue As Long = 0
) As Long
  Get
    ' get the long value
    Dim n = LongValue(key)

    ' if the value isn't null then return it
    ' otherwise return the default value
    If n.HasValue Then
      Return n
    Else
      Return defaultValue
    End If
  End Get

End Property

' Gives access to all the values in the sections
' if the values can be converted to bool values stored as 0 or 1.
Public Property BooleanValue(key As String) As Boolean?
  Get
    ' get the integer value
    Dim n = IntegerValue(key)

    ' if the integer value exists, return it if it's non zero
    If n.HasValue Then
      ' return the value of the comparison.
      Return n <> 0
    End If

    ' Goes through IntegerValue, so "3000000000" reads as Nothing here although LongValue
    ' accepts it. "yes" or "true" also give Nothing.
    Return Nothing
  End Get
  Set(value As Boolean?)
    ' see if the value is found
    If _valuePair.ContainsKey(key) Then
      If value.HasValue Then
        If value.Value Then
          _valuePair(key).Value = "1"
        Else
          _valuePair(key).Value = "0"
        End If
      Else
        Remove(key)
      End If
    Else
      If value.HasValue Then
        Add(key, value.Value)
      End If

    End If
  End Set
End Property

' Gives access to all the values in the sections
' if the values can be converted to bool values stored as 0 or 1.
' Note: you must specify a default value
Public ReadOnly Property BooleanValueNoNull(key As String,
Optional defaultValue As Boolean = False
) As Boolean
  Get

    Dim n = BooleanValue(key)

    ' if the value isn't null then return it
    ' otherwise return the default value
    If n.HasValue Then
      Return n
    Else
      Return defaultValue
    End If
  End Get
End Property


' Tells whether the key exists in this section
Public ReadOnly Property ContainsKey(
key As String
)
  Get
    ' Declared without As, so the result is an Object holding the Boolean.
    Return _valuePair.ContainsKey(key)
  End Get
End Property

' Gives access to all the values in the sections
' we need a read only property so that we chan set the value from the
' file object (in a tri-state way, which makes it read only to any
' external consumers of the file object)
Friend Property TriStateValue(key As String) As Boolean
  Get
    ' Throws for a missing key; callers pass only keys taken from Keys.
    Return _valuePair(key).Tristate
  End Get
  Set
    _valuePair(key).Tristate = Value
  End Set
End Property

End Class
