' Switches the WLAN radio on or off through the power manager, lists network adapters from the raw
' GetAdaptersInfo buffer and filters them into wireless and connected sets, and reports WLAN and
' RAS connection status. It also logs on to network shares, using credentials that can be read
' from the registry through a provisioning-XML query. Every adapter query starts from GetAdapter,
' whose fixed-size records become NetworkAdapter objects. GetWLanAdapter and GetConnectedAdapter
' filter that array, and GetWlanStatus looks only at the first wireless entry. Share logon builds
' a NETRESOURCE, calls WNetAddConnection3, frees the structure's unmanaged strings and returns the
' result code wrapped in an ErrObj.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports RemoteDeviceTools.Networking.WLAN
Imports RemoteDeviceTools.Helper
Imports System.Xml

Namespace Networking

Public Class Network
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure Authentification
        Public Path As String
        Public Servername As String
        Public Username As String
        Public Password As String
    End Structure

    ''' <summary>
    ''' Passed unchanged as the device-flags argument of SetDevicePower by both TurnOnWlan and
    ''' TurnOffWlan.
    ''' </summary>
    Private Const POWER_NAME As Integer = 1

    ''' <summary>
    ''' The power device states that may be passed to a call to SetDevicePower().
    ''' </summary>
    Friend Enum DevicePowerState
        ''' <summary>
        ''' Keep the current device power state.
        ''' </summary>
        Unspecified = -1
        ''' <summary>
        ''' Full on: full power, full functionality.
        ''' </summary>
        D0
        ''' <summary>
        ''' Low power, device state is retained.
        ''' </summary>
        D1
        ''' <summary>
        ''' Standby state: the device may lose some functionality.
        ''' </summary>
        D2
        ''' <summary>
        ''' Sleep state: the device may lose some functionality.
        ''' </summary>
        D3
        ''' <summary>
        ''' Off state: device memory and register content are not retained.
        ''' </summary>
        D4
    End Enum

    ''' <summary>
    ''' Each member selects a fixed adapter driver name in GetWlanDeviceName, so a new member needs
    ''' a matching Case there.
    ''' </summary>
    Public Enum DeviceType
        MDA3
        SymbolMC50
        DellAximX30
    End Enum

    ''' <summary>
    ''' Sets a device's power state.
    ''' </summary>
    ''' <param name="pvDevice">Device name to be modified.</param>
    ''' <param name="dwDeviceFlags">Device power name.</param>
    ''' <param name="DeviceState">Device power state.</param>
    ''' <returns>A zero value indicates success. A nonzero value indicates the following error: ERROR_INVALID_PARAMETER (87) - One of the parameters is invalid.</returns>
    <DllImport("coredll", EntryPoint:="SetDevicePower")> _
    Private Shared Function SetDevicePower(ByVal pvDevice As String, ByVal dwDeviceFlags As Integer, ByVal DeviceState As DevicePowerState) As Integer
    End Function

    ''' <summary>
    ''' A value with no Case leaves DeviceName as Nothing. Because VB compares Nothing as equal to
    ''' an empty string, the string overloads of TurnOnWlan and TurnOffWlan then throw
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function GetWlanDeviceName(ByVal DT As DeviceType) As String
        Dim DeviceName As String
        Select Case DT
            Case DeviceType.MDA3
                DeviceName = "TIACXWLN1"
            Case DeviceType.SymbolMC50
                DeviceName = "NETWLAN1"
            Case DeviceType.DellAximX30
                DeviceName = "WLAGS46B1"
        End Select
        Return DeviceName
    End Function

    Public Shared Function TurnOnWlan(ByVal DT As DeviceType) As ErrObj
        Return TurnOnWlan(GetWlanDeviceName(DT))
    End Function

    ''' <summary>
    ''' Requests full power (D0). The power-manager name is the fixed braced GUID prefix, a
    ''' backslash and the adapter name, e.g. "{98C5250D-...}\NETWLAN1". An empty or Nothing name
    ''' throws before any native call; otherwise the SetDevicePower code (0 on success) goes back
    ''' inside the ErrObj.
    ''' </summary>
    Public Shared Function TurnOnWlan(ByVal DeviceName As String) As ErrObj
        Dim retval As Integer
        If DeviceName <> "" Then
            Dim PowerDeviceName As String = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}\" & DeviceName
            retval = SetDevicePower(PowerDeviceName, POWER_NAME, DevicePowerState.D0)
        Else
            Throw New ArgumentException("Es wurde kein Name für den WlanAdapter angegeben!")
        End If
        Return New ErrObj(retval)
    End Function

    Public Shared Function TurnOffWlan(ByVal DT As DeviceType) As ErrObj
        Return TurnOffWlan(GetWlanDeviceName(DT))
    End Function

    ''' <summary>
    ''' Mirrors TurnOnWlan but requests D4. Failures surface only through the returned ErrObj code,
    ''' never as an exception.
    ''' </summary>
    Public Shared Function TurnOffWlan(ByVal DeviceName As String) As ErrObj
        Dim retval As Integer
        If DeviceName <> "" Then
            Dim PowerDeviceName As String = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}\" & DeviceName
            retval = SetDevicePower(PowerDeviceName, POWER_NAME, DevicePowerState.D4)
        Else
            Throw New ArgumentException("Es wurde kein Name für den WlanAdapter angegeben!")
        End If
        Return New ErrObj(retval)
    End Function

    ''' <summary>
    ''' The first GetAdaptersInfo call passes no buffer, so only the required size is written to
    ''' buffersize. The second call fills a buffer of exactly that size. Only the second result is
    ''' checked, and a nonzero code becomes an ErrObjException.
    ''' </summary>
    Public Shared Function GetAdapter() As NetworkAdapter()
        Dim Erg As Integer
        Dim buffersize As Integer
        Dim Data() As Byte


        Erg = NetworkPInvokes.GetAdaptersInfo(Nothing, buffersize)
        ReDim Data(buffersize - 1)
        Erg = NetworkPInvokes.GetAdaptersInfo(Data, buffersize)
        If Erg <> 0 Then
            Throw New ErrObjException(New ErrObj(Erg, "Netzwerkinformationen auslesen"))
        End If

        ' The buffer is read as consecutive 640-byte records. For example, 1280 bytes give
        ' CInt(2.0) - 1 = upper bound 1, so two adapters, each copied into its own array.
        Dim AdapterArr(CInt(buffersize / 640) - 1) As NetworkAdapter
        Dim ByteArr() As Byte
        If AdapterArr.Length > 0 Then
            For i As Integer = 0 To AdapterArr.Length - 1
                ReDim ByteArr(639)
                Array.Copy(Data, (i * 640), ByteArr, 0, 640)
                AdapterArr(i) = New NetworkAdapter(ByteArr)
            Next
        End If
        Return AdapterArr
    End Function

    ''' <summary>
    ''' Keeps only adapters whose IsWireless query returns True; a query that throws counts as not
    ''' wireless. Each hit is rebuilt as a WLanNetworkAdapter from the same raw record bytes.
    ''' </summary>
    Public Shared Function GetWLanAdapter() As RemoteDeviceTools.Networking.WLAN.WLanNetworkAdapter()
        Dim AdapterArr() As NetworkAdapter = GetAdapter()
        Dim WLanAdapterArr(AdapterArr.Length - 1) As WLan.WLanNetworkAdapter
        Dim erg As Boolean
        Dim o As Integer = 0

        For Each Adapter As NetworkAdapter In AdapterArr
            Try
                erg = Adapter.IsWireless
            Catch
                erg = False
            End Try

            If erg Then
                WLanAdapterArr(o) = New WLan.WLanNetworkAdapter(Adapter.Data)
                o = o + 1
            End If

        Next
        ' With no hits o is 0, so the bound -1 yields an empty array rather than Nothing.
        ReDim Preserve WLanAdapterArr(o - 1)
        Return WLanAdapterArr
    End Function

    Public Shared Function GetConnectedAdapter() As NetworkAdapter()
        Dim AdapterArr() As NetworkAdapter = GetAdapter()
        Dim ConAdapterArr(AdapterArr.Length - 1) As NetworkAdapter
        Dim o As Integer = 0
        Dim CurrentIp As System.Net.IPAddress
        For Each Adapter As NetworkAdapter In AdapterArr
            CurrentIp = Adapter.CurrentIpAdr

            If IsNothing(CurrentIp) OrElse CurrentIp.ToString = "0.0.0.0" Then
                Continue For
            Else
                ConAdapterArr(o) = Adapter
                o = o + 1
            End If
        Next

        ReDim Preserve ConAdapterArr(o - 1)

        Return ConAdapterArr
    End Function

    ''' <summary>
    ''' Only the first wireless adapter decides the result: none gives DeviceInactive, a connected
    ''' one gives WlanFound, and anything else gives DeviceActive.
    ''' </summary>
    Public Shared Function GetWlanStatus() As RemoteDeviceTools.Networking.WLAN.WlanConnectionStatus
        Dim WlanAdapter() As WLanNetworkAdapter = GetWLanAdapter()

        If IsNothing(WlanAdapter) OrElse WlanAdapter.Length < 1 Then
            Return WlanConnectionStatus.DeviceInactive

        ElseIf WlanAdapter(0).IsConnected Then
            Return WlanConnectionStatus.WlanFound

        Else
            Return WlanConnectionStatus.DeviceActive
        End If
    End Function

    Public Shared Function GetVpnStatus() As Networking.VPN.VpnConnectionStatus
        Return Networking.VPN.RAS_Api.GetRasConnectionStatus
    End Function

    ''' <summary>
    ''' For example, "srv" becomes "srv\IPC$" here and then "\\srv\IPC$" in AuthentificateOnShare.
    ''' </summary>
    Public Shared Function AuthentificateOnServer(ByVal Username As String, ByVal Password As String, ByVal Servername As String) As ErrObj
        Return AuthentificateOnShare(Username, Password, Servername & "\IPC$")
    End Function

    ''' <summary>
    ''' Passes an owner handle of -1 and flags 0. The native result code comes back inside an ErrObj
    ''' and is never thrown.
    ''' </summary>
    Public Shared Function AuthentificateOnShare(ByVal Username As String, ByVal Password As String, ByVal NetworkFolderPath As String) As ErrObj
        Dim NetRes As New NetworkPInvokes.NETRESOURCE
        NetRes.Init()

        ' Accepts the path with or without leading backslashes, e.g. "srv\share" becomes
        ' "\\srv\share".
        If Not NetworkFolderPath.StartsWith("\\") Then
            NetworkFolderPath = "\\" & NetworkFolderPath
        End If

        NetRes.RemotePath = NetworkFolderPath
        Dim erg As Integer

        ' Must run before CleanUp, because RemotePath points at unmanaged memory allocated by its
        ' setter and the native call reads it through the structure.
        erg = NetworkPInvokes.WNetAddConnection3(New IntPtr(-1), NetRes, Password, Username, 0)

        NetRes.CleanUp()

        Return New ErrObj(erg)
    End Function

    Public Shared Function AuthentificateOnShare(ByVal PA As Authentification) As ErrObj
        Return AuthentificateOnShare(PA.Username, PA.Password, PA.Path)
    End Function

    Public Shared Function AuthentificateOnServer(ByVal PA As Authentification) As ErrObj
        Return AuthentificateOnServer(PA.Username, PA.Password, PA.Servername)
    End Function

    ''' <summary>
    ''' Builds a provisioning query for Server, Path, Username and Pwd under the given key, sends it
    ''' through DeviceConfigurationHelper.ProcessQueryXML and scans the reply. Any failure in
    ''' building, processing or parsing is rethrown as an ErrObjException with UnspecifiedError and
    ''' the original message appended. A name absent from the reply leaves its field Nothing.
    ''' </summary>
    Public Shared Function GetAuthFromRegistry(ByVal RegistryKey As String) As Authentification
        Dim pServer As String
        Dim pUsername As String
        Dim pPath As String
        Dim pPwd As String

        Try
            'Authentifizierungsdaten aus der Registry lesen
            Dim xmlDoc As XmlDocument


            xmlDoc = New XmlDocument()

            ' Create the form of WAP2.0 XML.
            Dim docNode As XmlNode = xmlDoc.AppendChild(xmlDoc.CreateElement("wap-provisioningdoc"))
            ' The outer Registry characteristic holds a nested characteristic typed with
            ' RegistryKey. The reply parsing below relies on this same nesting.
            Dim parmNodeReg As XmlNode = docNode.AppendChild(xmlDoc.CreateElement("characteristic"))
            parmNodeReg.Attributes.Append(xmlDoc.CreateAttribute("type")).Value = "Registry"

            ' Base node for the list.
            Dim parmNodeDrv As XmlNode = parmNodeReg.AppendChild(xmlDoc.CreateElement("characteristic"))
            parmNodeDrv.Attributes.Append(xmlDoc.CreateAttribute("type")).Value = RegistryKey

            ' Each parm-query asks for one value by name. The parsing loop reads the answer from a
            ' value attribute on the matching reply element.
            Dim parmNodeServer As XmlNode = parmNodeDrv.AppendChild(xmlDoc.CreateElement("parm-query"))
            parmNodeServer.Attributes.Append(xmlDoc.CreateAttribute("name")).Value = "Server"
            parmNodeServer = Nothing

            Dim parmNodePath As XmlNode = parmNodeDrv.AppendChild(xmlDoc.CreateElement("parm-query"))
            parmNodePath.Attributes.Append(xmlDoc.CreateAttribute("name")).Value = "Path"
            parmNodePath = Nothing

            Dim parmNodeUsername As XmlNode = parmNodeDrv.AppendChild(xmlDoc.CreateElement("parm-query"))
            parmNodeUsername.Attributes.Append(xmlDoc.CreateAttribute("name")).Value = "Username"
            parmNodeUsername = Nothing

            Dim parmNodePwd As XmlNode = parmNodeDrv.AppendChild(xmlDoc.CreateElement("parm-query"))
            parmNodePwd.Attributes.Append(xmlDoc.CreateAttribute("name")).Value = "Pwd"
            parmNodePwd = Nothing


            parmNodeDrv = Nothing
            parmNodeReg = Nothing
            docNode = Nothing

            Dim QueryXML As String = xmlDoc.OuterXml

            ' Make API call to obtain info.
            Dim RetXML As String = DeviceConfigurationHelper.ProcessQueryXML(QueryXML)
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RetXML)

            'Alle Pärchen auslesen
            Dim xn As XmlNode
            ' DocumentElement.FirstChild.FirstChild is the nested key characteristic. A child node
            ' lacking a name or value attribute raises NullReferenceException, which lands in the
            ' Catch.
            For Each xn In xmlDoc.DocumentElement.FirstChild.FirstChild.ChildNodes
                If xn.Attributes.GetNamedItem("name").Value = "Server" Then
                    pServer = xn.Attributes.GetNamedItem("value").Value
                ElseIf xn.Attributes.GetNamedItem("name").Value = "Username" Then
                    pUsername = xn.Attributes.GetNamedItem("value").Value
                ElseIf xn.Attributes.GetNamedItem("name").Value = "Path" Then
                    pPath = xn.Attributes.GetNamedItem("value").Value
                ElseIf xn.Attributes.GetNamedItem("name").Value = "Pwd" Then
                    pPwd = xn.Attributes.GetNamedItem("value").Value
                End If
            Next
        Catch ex As Exception
            Throw New ErrObjException(New ErrObj(ErrCodes.UnspecifiedError, "Es konnten nicht alle Anmeldeinformationen aus der Registry gelesen werden!" & vbNewLine & "(" & ex.Message & ")"))
        End Try

        ' Reached only when the query and parsing succeeded, since every exception above is
        ' rethrown.
        Dim PA As Authentification
        PA.Username = pUsername
        PA.Password = pPwd
        PA.Path = pPath
        PA.Servername = pServer

        Return PA
    End Function

End Class
End Namespace
