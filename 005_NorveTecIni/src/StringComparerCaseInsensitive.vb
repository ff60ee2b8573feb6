''' <summary>
''' Supplies case-insensitive key matching for hashed collections such as the section dictionary,
''' comparing with String.Compare ignoring case and hashing the lower-cased text.
''' </summary>
Public Class StringComparerCaseInsensitive
  Implements IEqualityComparer(Of String)

  Public Overloads Function Equals(
    x As String,
    y As String
  ) As Boolean Implements IEqualityComparer(Of String).Equals

    Return String.Compare(x, y, True) = 0

  End Function

  Public Overloads Function GetHashCode(
    obj As String
  ) As Integer Implements IEqualityComparer(Of String).GetHashCode
    Return obj.ToLower.GetHashCode
  End Function

End Class
