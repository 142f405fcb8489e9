Imports RemoteDeviceTools.Networking

''' <summary>
''' Lists the device's network adapters with their type and address, then the WLAN and VPN status.
''' </summary>
Module Program
    Sub Main()
        For Each adapter As NetworkAdapter In Network.GetAdapter()
            Console.WriteLine("{0,-12} {1,-14} {2}", adapter.Name, adapter.Networktype, adapter.CurrentIpAdr)
        Next
        Console.WriteLine("WLAN: " & Network.GetWlanStatus().ToString())
        Console.WriteLine("VPN:  " & Network.GetVpnStatus().ToString())
    End Sub
End Module
