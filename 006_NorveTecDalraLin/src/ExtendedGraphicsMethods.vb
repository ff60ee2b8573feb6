' Drawing helpers built on native coredll calls and OpenNETCF's GDI+ wrapper. InitGDIPlus must run
' before GDI+ is used and ShutdownGDIPlus after it, with the startup token kept in module state
' between the two. The other helpers stretch bitmaps, switch how a label treats "&", and measure
' wrapped text with the native DrawText.
Imports System.Runtime.InteropServices
Imports OpenNETCF.GDIPlus

Module ExtendedGraphicsMethods

    Private Declare Function GetWindowLong Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal index As Integer) As Integer
    Private Declare Sub SetWindowLong Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal index As Integer, ByVal value As Integer)
    Private Declare Function DrawText Lib "coredll.dll" (ByVal hdc As IntPtr, ByVal lpstr As String, ByVal nCount As Integer, ByRef lpRect As RECT, ByVal wFormat As Integer) As Integer
    Private Declare Function DeleteObject Lib "coredll.dll" (ByVal objectHandle As IntPtr) As Boolean
    Private Declare Function SelectObject Lib "coredll.dll" (ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr

    Private Const GWL_STYLE As Int32 = -16
    Private Const SS_NOPREFIX As Int32 = &H80

    ''' <summary>
    ''' The fields follow the Win32 RECT order left, top, right, bottom, so the structure can be
    ''' passed ByRef to DrawText. It is built from a Rectangle's edges, not its size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure RECT
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32

        Public Sub New(ByVal r As Rectangle)
            Me.Left = r.Left
            Me.Right = r.Right
            Me.Top = r.Top
            Me.Bottom = r.Bottom
        End Sub
    End Structure

    Private Const DT_CALCRECT As Int32 = &H400
    Private Const DT_WORDBREAK As Int32 = &H10
    ' Removes extra pixels added on to width of string by DT_CALCRECT
    Private Const DT_EDITCONTROL As Int32 = &H2000

#Region "GDI Plus"
    Private gdipInput As GdiplusStartupInput = Nothing
    Private gdipOutput As GdiplusStartupOutput = Nothing
    Private gdipToken As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' On failure the fields are cleared. ShutdownGDIPlus then does nothing, since it acts only on
    ''' a non-zero token.
    ''' </summary>
    Public Sub InitGDIPlus()
        Try
            gdipInput = New GdiplusStartupInput()
            gdipOutput = New GdiplusStartupOutput()
            NativeMethods.GdiplusStartup(gdipToken, gdipInput, gdipOutput)
        Catch ex As Exception
            gdipInput = Nothing
            gdipOutput = Nothing
            gdipToken = IntPtr.Zero
        End Try
    End Sub

    Public Sub ShutdownGDIPlus()
        If (gdipToken <> IntPtr.Zero) Then
            Try
                NativeMethods.GdiplusShutdown(gdipToken)
            Finally
                gdipInput = Nothing
                gdipOutput = Nothing
                gdipToken = IntPtr.Zero
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stretches the whole source onto the whole destination. For example, a 200×100 source drawn
    ''' into a 50×50 destination is squeezed, not cropped.
    ''' </summary>
    Public Sub ScaleBitmap(destBmp As Bitmap, srcBmp As Bitmap)
        Using g As Graphics = Graphics.FromImage(destBmp)
            g.DrawImage(srcBmp, New Rectangle(0, 0, destBmp.Width, destBmp.Height), New Rectangle(0, 0, srcBmp.Width, srcBmp.Height), GraphicsUnit.Pixel)
        End Using
    End Sub

    ''' <summary>
    ''' True clears SS_NOPREFIX, so "&amp;" marks the next character as a mnemonic. False sets it,
    ''' so "&amp;" shows literally.
    ''' </summary>
    Public Sub UseMnemonic(ByVal lbl As Label, ByVal value As Boolean)
        If (lbl IsNot Nothing) Then
            Dim hWnd As IntPtr = lbl.Handle
            Dim curStyle As Int32 = GetWindowLong(hWnd, GWL_STYLE)
            If (value = True) Then
                curStyle = curStyle And Not SS_NOPREFIX
            Else
                curStyle = curStyle Or SS_NOPREFIX
            End If
            SetWindowLong(hWnd, GWL_STYLE, curStyle)
        End If
    End Sub

    ''' <summary>
    ''' With DT_CALCRECT, DrawText draws nothing and only resizes the RECT to fit the text wrapped
    ''' at tRect's width. The result is that width and height, plus 6 pixels of height in text-box
    ''' mode. The old font is selected back before DeleteObject so the HFONT is not deleted while in
    ''' use, and the HDC is released before the Graphics is used again.
    ''' </summary>
    Public Function MeasureString(ByVal g As Graphics, text As String, tRect As Rectangle, tFnt As Font, Optional ByVal textBoxControl As Boolean = False) As Size
        Dim hdc As IntPtr = g.GetHdc()
        Dim hFnt As IntPtr = tFnt.ToHfont()
        Dim rectStruct As New RECT(tRect)
        Dim fmtFlags As Int32 = DT_CALCRECT Or DT_WORDBREAK
        Dim hOld As IntPtr = SelectObject(hdc, hFnt)
        If (textBoxControl = True) Then
            fmtFlags = fmtFlags Or DT_EDITCONTROL
        End If
        DrawText(hdc, text, text.Length, rectStruct, fmtFlags)
        SelectObject(hdc, hOld)
        DeleteObject(hFnt)
        g.ReleaseHdc(hdc)
        Return New Size(rectStruct.Right - rectStruct.Left, rectStruct.Bottom - rectStruct.Top + CInt(IIf(textBoxControl, 6, 0)))
    End Function

End Module
