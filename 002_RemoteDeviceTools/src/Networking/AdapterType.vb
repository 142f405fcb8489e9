' Names network adapter kinds by fixed numeric codes.
Namespace Networking
Friend Enum AdapterType
    Other = 1
    Ethernet = 6
    TokenRing = 9
    FDDI = 15
    PPP = 23
    Loopback = 24
    SLIP = 28
End Enum
End Namespace
