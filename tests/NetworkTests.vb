Imports System.IO
Imports RemoteDeviceTools
Imports RemoteDeviceTools.Networking
Imports RemoteDeviceTools.Networking.VPN
Imports RemoteDeviceTools.Networking.WLAN

''' <summary>
''' Network adapters, wireless, RAS/VPN status and VPN entries, each on a device folder the test
''' makes.
''' </summary>
Public Class NetworkTests
    ''' <summary>
    ''' Type codes that Device.AddAdapter writes into each adapter's Type file.
    ''' </summary>
    Const Ethernet As Integer = 6, PPP As Integer = 23

    Private Shared Function Adapter(ByVal name As String) As NetworkAdapter
        Return Network.GetAdapter().Single(Function(a) a.Name = name)
    End Function

    Private Shared Function ReadDevice(ByVal dev As Device, ByVal ParamArray parts As String()) As String
        ' Path.Combine(parts) builds the relative path, which is then joined below the device
        ' folder.
        Return File.ReadAllText(Path.Combine(dev.Dir, Path.Combine(parts)))
    End Function

    <Fact>
    Public Sub GetAdapter_ReadsEachAdapterAndItsType()
        Using dev As New Device(False)
            ' CELL1 and VPN1 are told apart by the RAS entries added below. SYNC1 has no RAS entry
            ' here but is still expected to be ActiveSync.
            dev.AddAdapter("CELL1", PPP, "203.0.113.7")
            dev.AddAdapter("ETH1", Ethernet, "192.0.2.10")
            dev.AddAdapter("SYNC1", PPP, "192.168.55.101")
            dev.AddAdapter("VPN1", PPP, "198.51.100.5")
            dev.AddAdapter("WLAN1", Ethernet, "192.0.2.20", "00:1B:2C:3D:4E:5F")
            dev.AddRas("Office", "VPN1", "vpn")
            dev.AddRas("Phone", "CELL1", "modem")

            Dim adapters As NetworkAdapter() = Network.GetAdapter()
            ' Adapters are expected in name order, which is also the order they were added in.
            Assert.Equal(New String() {"CELL1", "ETH1", "SYNC1", "VPN1", "WLAN1"}, adapters.Select(Function(a) a.Name).ToArray())
            ' ETH1 has no RAS entry and no wireless data, and it is expected to be UnknownType.
            Assert.Equal(New NetworkType() {NetworkType.CellularPhone, NetworkType.UnknownType, NetworkType.ActiveSync, NetworkType.VPN, NetworkType.Wlan},
                         adapters.Select(Function(a) a.Networktype).ToArray())
            ' Each Is* helper is expected to be true only for the adapter of its own type.
            Assert.Equal(New Boolean() {True, False, False, False, False}, adapters.Select(Function(a) a.IsCellularPhone()).ToArray())
            Assert.Equal(New Boolean() {False, False, True, False, False}, adapters.Select(Function(a) a.IsActiveSync()).ToArray())
            Assert.Equal(New Boolean() {False, False, False, True, False}, adapters.Select(Function(a) a.IsVPN()).ToArray())
            Assert.Equal(New Boolean() {False, False, False, False, True}, adapters.Select(Function(a) a.IsWLan()).ToArray())

            ' ETH1 was the second adapter created, so its MAC ends in 2 and its Index is expected
            ' to be 2 as well.
            Dim eth As NetworkAdapter = adapters(1)
            Assert.Equal("ETH1 adapter", eth.AdapterDescription)
            Assert.Equal(New Byte() {0, &HA, &HB, &HC, &HD, 2}, eth.MACAdr)
            ' Each byte is written in hex without a leading zero and is followed by a space.
            Assert.Equal("0 A B C D 2 ", eth.MACAdrString)
            Assert.Equal(2, eth.Index)
            ' Device writes Dhcp as 1 only for adapters given a BSSID, so ETH1 has DHCP off and
            ' WLAN1 (index 4) has it on.
            Assert.False(eth.DHCPEnabled)
            Assert.True(adapters(4).DHCPEnabled)
            Assert.Equal("192.0.2.10", eth.CurrentIpAdr.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub GetNetworkType_ChecksActiveSyncThenWirelessThenRas()
        Using dev As New Device(False)
            ' Each adapter is also a RAS VPN device, so only the earlier checks can tell them apart.
            dev.AddAdapter("SYNC1", PPP, "192.168.55.101")
            ' This adapter has the same address as SYNC1 but the Ethernet type, and it is expected
            ' as VPN. So the address alone does not make an adapter ActiveSync.
            dev.AddAdapter("SYNC2", Ethernet, "192.168.55.101")
            dev.AddAdapter("WLAN1", Ethernet, "192.0.2.20", "00:1B:2C:3D:4E:5F")
            dev.AddRas("A", "SYNC1", "vpn")
            dev.AddRas("B", "SYNC2", "vpn")
            dev.AddRas("C", "WLAN1", "vpn")
            ' A modem whose adapter name stands in the device type field.
            dev.AddAdapter("GPRS1", PPP, "203.0.113.7")
            ' DeviceName and DeviceType are swapped here compared with the other entries.
            dev.AddRas("D", "modem", "GPRS1")

            ' The order is GPRS1, SYNC1, SYNC2, WLAN1. WLAN1 is wireless and SYNC1 is ActiveSync
            ' even though both also have vpn entries.
            Assert.Equal(New NetworkType() {NetworkType.CellularPhone, NetworkType.ActiveSync, NetworkType.VPN, NetworkType.Wlan},
                         Network.GetAdapter().Select(Function(a) a.Networktype).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetConnectedAdapter_ListsTheAdaptersWithAnAddress()
        Using dev As New Device(False)
            dev.AddAdapter("ETH1", Ethernet, "192.0.2.10")
            ' This adapter gets no IpAddress file at all.
            dev.AddAdapter("ETH2", Ethernet, Nothing)
            dev.AddAdapter("ETH3", Ethernet, "0.0.0.0")
            dev.AddAdapter("WLAN1", Ethernet, "192.0.2.20", "00:1B:2C:3D:4E:5F")
            Assert.Equal(New String() {"ETH1", "WLAN1"}, Network.GetConnectedAdapter().Select(Function(a) a.Name).ToArray())

            Directory.Delete(Path.Combine(dev.Dir, "Adapters", "ETH1"), True)
            Directory.Delete(Path.Combine(dev.Dir, "Adapters", "WLAN1"), True)
            ' With no adapter holding an address, the result is an empty array rather than
            ' Nothing.
            Assert.Empty(Network.GetConnectedAdapter())
        End Using
    End Sub

    <Fact>
    Public Sub Wlan_StatusAccessPointAndVisibleNetworks()
        Using dev As New Device(False)
            dev.AddAdapter("ETH1", Ethernet, "192.0.2.10")
            ' With no wireless adapter present, the status is DeviceInactive.
            Assert.Equal(WlanConnectionStatus.DeviceInactive, Network.GetWlanStatus())

            ' This adapter has no address and a zeroed BSSID. It is expected to be found as
            ' wireless but not connected, which makes the status DeviceActive.
            dev.AddAdapter("WLAN1", Ethernet, Nothing, "00:00:00:00:00:00", "HomeNet" & vbLf)
            Dim wlan As WLanNetworkAdapter = Assert.Single(Network.GetWLanAdapter())
            Assert.Equal("WLAN1", wlan.Name)
            Assert.False(wlan.IsConnected())
            Assert.Equal(WlanConnectionStatus.DeviceActive, Network.GetWlanStatus())

            File.WriteAllText(Path.Combine(dev.Dir, "Adapters", "WLAN1", "BSSID"), "00:1B:2C:3D:4E:5F")
            File.WriteAllText(Path.Combine(dev.Dir, "Adapters", "WLAN1", "AccessPoints"), "HomeNet" & vbLf & "OfficeNet" & vbLf & "Cafe" & vbLf)
            ' The same wlan object sees the rewritten files, so its state is read from the device
            ' on each call and not when GetWLanAdapter ran.
            Assert.True(wlan.IsConnected())
            Assert.Equal(New Byte() {0, &H1B, &H2C, &H3D, &H4E, &H5F}, wlan.GetApMAC())
            ' Three newline-terminated names in AccessPoints count as three access points.
            Assert.Equal(3, wlan.CountAccessPoints())
            ' A connected wireless adapter moves the status up to WlanFound.
            Assert.Equal(WlanConnectionStatus.WlanFound, Network.GetWlanStatus())

            ' Once the wireless service no longer knows the adapter, its query fails: no access point.
            File.Delete(Path.Combine(dev.Dir, "Adapters", "WLAN1", "BSSID"))
            Assert.False(wlan.IsConnected())
            ' Answers an empty array, not Nothing.
            Assert.Empty(wlan.GetApMAC())
        End Using
    End Sub

    <Fact>
    Public Sub WlanCreateConnection_AddsOrReplacesTheNetworkInThePreferredList()
        Using dev As New Device(False)
            dev.AddAdapter("WLAN1", Ethernet, "192.0.2.20", "00:1B:2C:3D:4E:5F")
            Dim wlan As WLanNetworkAdapter = Network.GetWLanAdapter()(0)
            Dim list As String = Path.Combine(dev.Dir, "Adapters", "WLAN1", "PreferredList")

            ' A 5-byte key with open authentication in infrastructure mode.
            wlan.CreateConnection(New WirelessConfiguration("HomeNet", New Byte() {1, 2, 3, 4, 5}, AuthMode.Ndis802_11AuthModeOpen, InfraStructMode.Infrastructure))
            Dim bytes As Byte() = File.ReadAllBytes(list)
            ' The file holds an 8-byte header, whose first byte is the entry count, followed by
            ' one 180-byte entry: 8 + 180 = 188.
            Assert.Equal(188, bytes.Length)
            Assert.Equal(1, bytes(0))
            ' The entry starts at byte 8. Entry offset 16 holds the SSID length and offset 20
            ' holds the SSID bytes.
            Assert.Equal("HomeNet", Text.Encoding.ASCII.GetString(bytes, 8 + 20, BitConverter.ToInt32(bytes, 8 + 16)))
            ' Entry offset 112 holds the key length and offset 116 holds the key bytes.
            Assert.Equal(5, BitConverter.ToInt32(bytes, 8 + 112))
            Assert.Equal(New Byte() {1, 2, 3, 4, 5}, bytes.Skip(8 + 116).Take(5).ToArray())
            ' WEP key present, 40 bits long.
            Assert.Equal(&H8003, BitConverter.ToInt32(bytes, 8 + 4))
            ' Entry offset 8 carries the adapter's MAC. WLAN1 was the only adapter, so its MAC
            ' ends in 1.
            Assert.Equal(New Byte() {0, &HA, &HB, &HC, &HD, 1}, bytes.Skip(8 + 8).Take(6).ToArray())

            ' New Byte(12) has 13 elements, a 104-bit key. OfficeNet is a new SSID and is appended
            ' as a second entry.
            wlan.CreateConnection(New WirelessConfiguration("OfficeNet", New Byte(12) {}, AuthMode.Ndis802_11AuthModeShared, InfraStructMode.Infrastructure))
            ' This SSID is already in the first entry, so the entry is rewritten in place rather
            ' than a third one added.
            wlan.CreateConnection(New WirelessConfiguration("HomeNet", New Byte(12) {}, AuthMode.Ndis802_11AuthModeShared, InfraStructMode.AdHoc))
            bytes = File.ReadAllBytes(list)
            ' Two entries make 8 + 2 × 180 = 368 bytes.
            Assert.Equal(8 + 2 * 180, bytes.Length)
            Assert.Equal(2, bytes(0))
            ' HomeNet was replaced in place: its key is now 104 bits long and it is ad hoc.
            Assert.Equal("HomeNet", Text.Encoding.ASCII.GetString(bytes, 8 + 20, 7))
            Assert.Equal(13, BitConverter.ToInt32(bytes, 8 + 112))
            ' The Int32 fields at entry offsets 96 and 148 change with the shared auth mode and
            ' the ad-hoc mode.
            Assert.Equal(0, BitConverter.ToInt32(bytes, 8 + 96))
            Assert.Equal(1, BitConverter.ToInt32(bytes, 8 + 148))
            ' The second entry starts at 8 + 180 = 188, so its SSID begins at 188 + 20.
            Assert.Equal("OfficeNet", Text.Encoding.ASCII.GetString(bytes, 188 + 20, 9))

            ' New Byte(6) is a 7-byte key, and the call is expected to throw ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() wlan.CreateConnection(New WirelessConfiguration("Cafe", New Byte(6) {}, AuthMode.Ndis802_11AuthModeOpen, InfraStructMode.Infrastructure)))
            ' The refused call leaves the file at its two entries.
            Assert.Equal(8 + 2 * 180, File.ReadAllBytes(list).Length)
        End Using
    End Sub

    <Fact>
    Public Sub TurnWlanOffAndOn_ByDeviceTypeAndByName()
        Using dev As New Device(False)
            dev.AddAdapter("ETH1", Ethernet, "192.0.2.10")
            ' The name matters: turning WLAN off for MDA3 is expected to act on this adapter.
            dev.AddAdapter("TIACXWLN1", Ethernet, "192.0.2.20", "00:1B:2C:3D:4E:5F")
            Dim power As String = Path.Combine(dev.Dir, "Adapters", "TIACXWLN1", "Power")

            Assert.Equal(ErrCodes.NoError, Network.TurnOffWlan(Network.DeviceType.MDA3).Err)
            ' The Power file is expected to read "4" after turning off and "0" after turning on.
            Assert.Equal("4", File.ReadAllText(power))
            ' A powered-off adapter is no longer listed, so the wireless status falls to
            ' DeviceInactive.
            Assert.Equal(New String() {"ETH1"}, Network.GetAdapter().Select(Function(a) a.Name).ToArray())
            Assert.Equal(WlanConnectionStatus.DeviceInactive, Network.GetWlanStatus())

            Assert.Equal(ErrCodes.NoError, Network.TurnOnWlan("TIACXWLN1").Err)
            Assert.Equal("0", File.ReadAllText(power))
            Assert.Equal(WlanConnectionStatus.WlanFound, Network.GetWlanStatus())

            ' The name form and the device-type form can be mixed. After turning the adapter back
            ' on, both adapters are listed again.
            Assert.Equal(ErrCodes.NoError, Network.TurnOffWlan("TIACXWLN1").Err)
            Assert.Equal(ErrCodes.NoError, Network.TurnOnWlan(Network.DeviceType.MDA3).Err)
            Assert.Equal(2, Network.GetAdapter().Length)

            ' For SymbolMC50 the call is expected to answer InvalidParameter rather than throw,
            ' while an empty adapter name throws ArgumentException.
            Assert.Equal(ErrCodes.InvalidParameter, Network.TurnOnWlan(Network.DeviceType.SymbolMC50).Err)
            Assert.Throws(Of ArgumentException)(Function() Network.TurnOffWlan(""))
        End Using
    End Sub

    <Fact>
    Public Sub GetVpnStatus_FromTheConnectedRasConnections()
        Using dev As New Device(False)
            ' With no RAS entries at all, the status is NotConnected.
            Assert.Equal(VpnConnectionStatus.NotConnected, Network.GetVpnStatus())
            ' An entry in state 1 does not count as connected.
            dev.AddRas("Dialing", "VPN1", "vpn", 1)
            Assert.Equal(VpnConnectionStatus.NotConnected, Network.GetVpnStatus())
            dev.AddRas("Phone", "CELL1", "modem")
            ' A connected modem entry on its own gives GPRS_UMTS_Connected.
            Assert.Equal(VpnConnectionStatus.GPRS_UMTS_Connected, Network.GetVpnStatus())
            dev.AddRas("Office", "VPN1", "vpn")
            ' Once a connected vpn entry is added as well, VpnConnected takes precedence.
            Assert.Equal(VpnConnectionStatus.VpnConnected, Network.GetVpnStatus())
        End Using
    End Sub

    <Fact>
    Public Sub VpnConfiguration_CreateSelectAndDeleteEntries()
        Using dev As New Device(False)
            ' The password contains XML special characters and both kinds of quotes, and it must
            ' be stored unchanged.
            Dim office As New VpnConfiguration With {.Name = "Office", .Server = "vpn.example", .Username = "demo", .Password = "a&b<c>""d'", .Domain = "CORP"}
            Dim home As New VpnConfiguration With {.Name = "Home", .Server = "home.example", .Username = "me", .Password = "pw", .Domain = "", .DnsAdr = "192.0.2.53"}

            Assert.False(VpnConfiguration.ConfigurationExists("Office"))
            office.CreateConnection()
            ' Both the instance form and the shared form of each call are exercised.
            VpnConfiguration.CreateConnection(home)
            Assert.True(VpnConfiguration.ConfigurationExists("Office"))
            ' The server is stored in the file named Phone.
            Assert.Equal("vpn.example", ReadDevice(dev, "CM_VPNEntries", "Office", "Phone"))
            Assert.Equal("a&b<c>""d'", ReadDevice(dev, "CM_VPNEntries", "Office", "Password"))
            ' Office sets no DnsAdr, so it gets no DnsAddr file. Home sets one and also gets
            ' SpecificNameServers set to 1.
            Assert.False(File.Exists(Path.Combine(dev.Dir, "CM_VPNEntries", "Office", "DnsAddr")))
            Assert.Equal("192.0.2.53", ReadDevice(dev, "CM_VPNEntries", "Home", "DnsAddr"))
            Assert.Equal("1", ReadDevice(dev, "CM_VPNEntries", "Home", "SpecificNameServers"))

            ' Selecting one entry enables it and disables every other entry.
            office.SelectConnection()
            Assert.Equal("1", ReadDevice(dev, "CM_VPNEntries", "Office", "Enabled"))
            Assert.Equal("0", ReadDevice(dev, "CM_VPNEntries", "Home", "Enabled"))
            VpnConfiguration.SelectConnection("Home")
            Assert.Equal("0", ReadDevice(dev, "CM_VPNEntries", "Office", "Enabled"))
            Assert.Equal("1", ReadDevice(dev, "CM_VPNEntries", "Home", "Enabled"))
            ' An unknown entry name throws ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() VpnConfiguration.SelectConnection("Missing"))

            office.DeleteConnection()
            Assert.False(VpnConfiguration.ConfigurationExists("Office"))
            VpnConfiguration.DeleteConnection("Home")
            ' After both deletions the entries folder remains but is empty.
            Assert.Empty(Directory.GetDirectories(Path.Combine(dev.Dir, "CM_VPNEntries")))
        End Using
    End Sub
End Class
