' Names kinds of network connection, plus UnknownType and ErrorOccured outcomes.
Namespace Networking
Public Enum NetworkType
    UnknownType = 0
    Wlan = 1
    ActiveSync = 2
    VPN = 3
    CellularPhone = 4
    ErrorOccured = 5
End Enum
End Namespace
