' Declares the wireless configuration calls: WZCQueryInterface fills an INTF_ENTRY for a named
' adapter, and WZCSetInterface writes settings back. NetworkAdapter.IsWireless passes the adapter
' name to the query and always follows it with WZCDeleteIntfObj on the same entry.
Imports System.Runtime.InteropServices
Imports RemoteDeviceTools.Networking.WLAN

Namespace Networking.WLAN

Friend Class WLanPInvokes
    <DllImport("wzcsapi.dll", EntryPoint:="WZCQueryInterface")> _
    Public Shared Function WZCQueryInterface(ByVal pSrvAddr As String, ByVal dwInFlags As INTFFlags, _
        ByRef pIntf As INTF_ENTRY, ByRef pdwOutFlags As INTFFlags) As Integer
    End Function

    <DllImport("wzcsapi.dll", EntryPoint:="WZCDeleteIntfObj")> _
    Public Shared Function WZCDeleteIntfObj(ByRef pIntf As INTF_ENTRY) As Integer
    End Function

    <DllImport("wzcsapi.dll", EntryPoint:="WZCSetInterface", SetLastError:=True)> _
    Public Shared Function WZCSetInterface(ByVal pSrvAddr As String, ByVal dwInFlags As INTFFlags, _
                                           ByRef pIntf As INTF_ENTRY, ByVal pdwOutFlags As IntPtr) As Integer
    End Function

End Class
End Namespace
