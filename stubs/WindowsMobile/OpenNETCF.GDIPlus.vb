' Stand-in for OpenNETCF's GDI+ start-up declarations (OpenNETCF.GDIPlus), which can't be had here:
' the two structures and the start and shut-down calls, handed on to the GDI+ that Mono's
' System.Drawing runs on (libgdiplus).
Imports System.Runtime.InteropServices

Namespace OpenNETCF.GDIPlus

    <StructLayout(LayoutKind.Sequential)>
    Public Class GdiplusStartupInput
        Public GdiplusVersion As UInteger = 1
        Public DebugEventCallback As IntPtr = IntPtr.Zero
        Public SuppressBackgroundThread As Integer = 0
        Public SuppressExternalCodecs As Integer = 0
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class GdiplusStartupOutput
        Public NotificationHook As IntPtr = IntPtr.Zero
        Public NotificationUnhook As IntPtr = IntPtr.Zero
    End Class

    Public Class NativeMethods
        <DllImport("gdiplus")>
        Public Shared Function GdiplusStartup(ByRef token As IntPtr, <[In]> ByVal input As GdiplusStartupInput, <Out> ByVal output As GdiplusStartupOutput) As Integer
        End Function

        <DllImport("gdiplus")>
        Public Shared Sub GdiplusShutdown(ByVal token As IntPtr)
        End Sub
    End Class
End Namespace
