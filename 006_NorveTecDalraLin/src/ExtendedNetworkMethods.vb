' Flushes the device's DNS resolver cache through the winsock WsControl call, passing the flush
' action and no request or response buffers.
Imports System.Runtime.InteropServices

Public Class ExtendedNetworkMethods

    Private Declare Function WsControl Lib "winsock.dll" (ByVal protocol As Integer, _
                                                          ByVal action As Integer, _
                                                          ByVal pRequestInfo As IntPtr, _
                                                          ByVal pcbRequestInfoLen As IntPtr, _
                                                          ByVal pResponseInfo As IntPtr, _
                                                          ByVal pcbResponseInfoLen As IntPtr) As Integer

    ''' <summary>
    ''' Action code that selects the resolver-cache flush; the call passes -1 as the protocol.
    ''' </summary>
    Private Const WSCNTL_AFD_FLUSH_RESOLVER_CACHE As Integer = 6

    Public Shared Sub FlushDNSResolverCache()
        Dim result As Integer = WsControl(-1, WSCNTL_AFD_FLUSH_RESOLVER_CACHE, _
                                          IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, _
                                          IntPtr.Zero)
    End Sub

End Class
