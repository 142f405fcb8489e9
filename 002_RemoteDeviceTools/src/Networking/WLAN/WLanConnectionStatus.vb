' Names WLAN connection states as sparse codes, with Undefined as -1.
Namespace Networking.WLAN
Public Enum WlanConnectionStatus
    Undefined = -1
    DeviceInactive = 1
    DeviceActive = 2
    WlanFound = 4
    NetworkConnected = 10
End Enum
End Namespace
