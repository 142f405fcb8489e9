' Declares the native calls for adapter enumeration and network-share logon, plus the NETRESOURCE
' structure passed by reference to WNetAddConnection3. The structure holds its path strings as
' unmanaged pointers. Its property setters allocate that memory and CleanUp frees it, so a caller
' sets RemotePath, makes the native call and then calls CleanUp, as Network.AuthentificateOnShare
' does.
Imports System.Runtime.InteropServices
Namespace Networking
Friend Class NetworkPInvokes

    'Functions for Networkadapter
    <DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo")> _
    Public Shared Function GetAdaptersInfo(ByVal ipDataBuffer() As Byte, ByRef Size As Int32) As Int32
    End Function

    'Authentificate to Server / NetworkDevice
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure NETRESOURCE
        ''' <summary>
        ''' Field order and types must match the native layout, because the structure is marshalled
        ''' sequentially by reference.
        ''' </summary>
        Private dwScope As Integer
        Private dwType As Integer
        Private dwDisplayType As Integer
        Private dwUsage As Integer
        Private lpLocalName As IntPtr
        Private lpRemoteName As IntPtr
        Private lpComment As IntPtr
        Private lpProvider As IntPtr

        ''' <summary>
        ''' Describes a global, connectable disk resource and clears all four pointers. Network
        ''' calls this on a fresh instance before setting RemotePath.
        ''' </summary>
        Public Sub Init()
            Me.dwScope = RESOURCE_GLOBALNET
            Me.dwType = RESOURCETYPE_DISK
            Me.dwDisplayType = 2
            Me.dwUsage = RESOURCEUSAGE_CONNECTABLE
            Me.lpProvider = IntPtr.Zero
            Me.lpComment = IntPtr.Zero
            Me.lpLocalName = IntPtr.Zero
            Me.lpRemoteName = IntPtr.Zero
        End Sub
        Public Property LocalPath() As String
            Get
                ' Reads the stored pointer back as a UTF-16 string.
                Return Marshal.PtrToStringUni(lpLocalName)
            End Get
            Set(ByVal value As String)
                ' Each assignment allocates new unmanaged memory and replaces the pointer. Only
                ' CleanUp releases it.
                lpLocalName = Helper.MarshalHelper.String2IntPtr(value)
            End Set
        End Property
        Public Property RemotePath() As String
            Get
                Return Marshal.PtrToStringUni(lpRemoteName)
            End Get
            Set(ByVal value As String)
                lpRemoteName = Helper.MarshalHelper.String2IntPtr(value)
            End Set
        End Property

        Public Sub CleanUp()
            Helper.MarshalHelper.FreeMem(lpLocalName)
            Helper.MarshalHelper.FreeMem(lpRemoteName)

        End Sub

    End Structure
    Public Const CONNECT_UPDATE_PROFILE As Integer = &H1
    Public Const RESOURCETYPE_DISK As Integer = &H1
    Public Const RESOURCE_GLOBALNET As Integer = &H2
    Public Const RESOURCEDISPLAYTYPE_SHARE As Integer = &H3
    Public Const RESOURCEUSAGE_CONNECTABLE As Integer = &H1

    <DllImport("coredll", EntryPoint:="WNetDisconnectDialog")> _
    Public Shared Function WNetDisconnectDialog(ByVal hWnd As Integer, ByVal dwType As Integer) As Integer
    End Function

    <DllImport("coredll", EntryPoint:="WNetCancelConnection2")> _
    Public Shared Function WNetCancelConnection2(ByVal lpName As String, ByVal dwFlags As Integer, ByVal bForce As Boolean) As Integer
    End Function

    <DllImport("coredll", EntryPoint:="WNetAddConnection3")> _
    Public Shared Function WNetAddConnection3(ByVal hwndOwner As IntPtr, ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    End Function

End Class
End Namespace
