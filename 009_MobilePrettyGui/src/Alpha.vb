' Blends a source bitmap onto a destination bitmap at one uniform opacity by calling the native
' AlphaBlend on device contexts taken from GDI+ Graphics objects. The enums name byte values for
' the fields of the four-byte BlendFunction structure, which is passed by value to the native
' call. Blend gets both HDCs, fills the structure, draws the whole source over the whole
' destination, and releases the HDCs before the Graphics objects are disposed.
Imports System.Runtime.InteropServices

Public Class Alpha
    Public Enum SourceConstantAlpha As Byte
        Transparent = 0
        Opaque = 255
    End Enum

    Public Enum BlendOperation As Byte
        AC_SRC_OVER = &H0
    End Enum

    Public Enum BlendFlags As Byte
        Zero = &H0
    End Enum

    Public Enum AlphaFormat As Byte
        AC_NONE = &H0
        AC_SRC_ALPHA = &H1
    End Enum

    Public Structure BlendFunction
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure 'BlendFunction

    ''' <summary>
    ''' alpha 0 leaves dest unchanged and 255 replaces it with src; 128 gives roughly an even mix of
    ''' the two.
    ''' </summary>
    Public Shared Sub Blend(ByVal dest As Bitmap, ByVal src As Bitmap, ByVal alpha As Byte)
        Using destGraphics As Graphics = Graphics.FromImage(dest)
            Using srcGraphics As Graphics = Graphics.FromImage(src)
                Dim destHDC As IntPtr = destGraphics.GetHdc()
                Dim srcHDC As IntPtr = srcGraphics.GetHdc()
                Dim bf As New BlendFunction()
                ' AlphaFormat 0 means any per-pixel alpha in src is ignored, so only
                ' SourceConstantAlpha sets the opacity.
                bf.AlphaFormat = 0
                bf.BlendFlags = 0
                bf.BlendOp = 0
                bf.SourceConstantAlpha = alpha
                ' Source and destination sizes may differ and the source is stretched, e.g. a
                ' 100x50 src is doubled in both directions onto a 200x100 dest.
                AlphaBlend(destHDC, 0, 0, dest.Width, dest.Height, srcHDC, 0, 0, src.Width, src.Height, bf)
                ' HDCs are released in reverse order of acquisition and must be released before
                ' the Using blocks dispose the Graphics objects.
                srcGraphics.ReleaseHdc(srcHDC)
                destGraphics.ReleaseHdc(destHDC)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' BlendFunction's field order must match the native layout, because its four bytes are passed
    ''' by value.
    ''' </summary>
    Private Declare Function AlphaBlend Lib "coredll.dll" _
        (ByVal hdcDest As IntPtr, _
         ByVal xDest As Integer, _
         ByVal yDest As Integer, _
         ByVal cxDest As Integer, _
         ByVal cyDest As Integer, _
         ByVal hdcSrc As IntPtr, _
         ByVal xSrc As Integer, _
         ByVal ySrc As Integer, _
         ByVal cxSrc As Integer, _
         ByVal cySrc As Integer, _
         ByVal bf As BlendFunction) As Integer
End Class
