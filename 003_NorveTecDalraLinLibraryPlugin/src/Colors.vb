Imports System.Drawing

''' <summary>
''' Public mutable fields; any color left unassigned keeps the default shown here.
''' </summary>
Public Class Colors

    Public BackgroundColor As Color = Color.Black         ' Default form background
    Public BackgroundTextboxColor As Color = Color.DarkBlue   ' Textboxes, listboxes, etc.
    Public ForegroundColor As Color = Color.White         ' Default form foreground
    Public ForegroundInactiveColor As Color = Color.Gray  ' Inactive foreground

End Class
