Imports System.Runtime.InteropServices

Namespace Networking.VPN

Friend Class RASPInvokes


    ''' <summary>
    ''' BufferSize carries the buffer size in bytes on the way in and the byte count on the way out.
    ''' ConnectionCount receives the number of entries.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="RasEnumConnections")> _
    Public Shared Function RasEnumConnections(ByVal RasConnBuffer As IntPtr, ByRef BufferSize As Integer, ByRef ConnectionCount As Integer) As Int32
    End Function

    <DllImport("coredll.dll", EntryPoint:="RasGetConnectStatus")> _
    Public Shared Function RasGetConnectStatus(ByVal hConn As Integer, ByVal RASCONNSTATUSData As IntPtr) As Integer
    End Function

End Class
End Namespace
