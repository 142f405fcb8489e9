' Names VPN connection states; values skip numbers and Undefined is -1.
Namespace Networking.VPN
Public Enum VpnConnectionStatus
    Undefined = -1
    NotConnected = 1
    GPRS_UMTS_Connected = 2
    VpnConnected = 5
End Enum
End Namespace
