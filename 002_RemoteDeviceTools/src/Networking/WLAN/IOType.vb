Namespace Networking.WLAN
''' <summary>
''' A Flags enum, so values combine with Or.
''' </summary>
<Flags()> Friend Enum CtlFlags
    WZCCTL_WEPK_PRESENT = 1     '' WEP key is added at the beginning of list
    WZCCTL_WEPK_XFORMAT = 2     '' (deprecated!) Obsolete flag, used only together with WZC_WEPK_PRESENT flag
    WZCCTL_VOLATILE = 4   ''  This object should not be stored permanently
    '' needed only when this object is stored in registry, ignored when understored in registry
    WZCCTL_POLICY = 8       ''  Reserved
    WZCCTL_ONEX_ENABLED = 16    '' Indicates if 802.1x is to be performed
    ''' <summary>
    ''' Set for a 40-bit WEP key, clear for a 104-bit key.
    ''' </summary>
    WZCCTL_WEPK_40BLEN = &H8000           '' Wep key 40 bits lent must be true, else 104
End Enum

''' <summary>
''' Bits 0 to 15 are flags, 16 to 19 capabilities, and 20 to 31 select OIDs.
''' </summary>
<Flags()> Friend Enum INTFFlags
    ''' <summary>
    ''' In VB &amp;HFFFFFFFF is the Integer -1, so every bit is set.
    ''' </summary>
    INTF_ALL = &HFFFFFFFF
    INTF_ALL_FLAGS = &HFFFF             '' Flags

    ''' <summary>
    ''' The low three bits inside the flag area.
    ''' </summary>
    INTF_CM_MASK = &H7                  '' Flags

    INTF_ENABLED = &H00008000
    INTF_FALLBACK = &H00004000
    INTF_OIDSSUPP = &H00002000
    INTF_VOLATILE = &H00001000
    INTF_POLICY = &H00000800

    '' Capability rather than flags. For convinience, they happen to 
    '' be variables. However, they cannot be set by invokers, but only
    '' returned by query as read-only
    ''
    INTF_DESCR = &H00010000
    INTF_NDISMEDIA = &H00020000
    INTF_PREFLIST = &H00040000
    INTF_CAPABILITIES = &H00080000

    '' A bitmask to identify individual OIDs
    ''
    INTF_ALL_OIDS = &HFFF00000               '' OIDs mask        

    INTF_HANDLE = &H100000      ''  06/07 New variable for returning the handle
    INTF_INFRAMODE = &H200000      ''  06/07 New variable for infrastructure mode
    INTF_AUTHMODE = &H400000      ''  07/07 New variable for authentication capabilities
    INTF_WEPSTATUS = &H800000      ''  08/07 New variable for WEP status

    '' OID variables
    ''
    INTF_SSID = &H1000000
    INTF_BSSID = &H2000000
    INTF_BSSIDLIST = &H4000000
    INTF_LIST_SCAN = &H8000000

    '' These two flags are used in context of other OIDs for Get/Set
    ''
    INTF_ADDWEPKEY = &H10000000  ''  01/07 new variable
    INTF_REMWEPKEY = &H20000000  ''  01/07 new variable
    INTF_LDDEFWKEY = &H40000000  ''  0104/07 new variable, load default wep key
End Enum

''' <summary>
''' Pairs share a value because the WEP and Encryption1 names are aliases. ToString returns only one
''' name for each pair.
''' </summary>
Friend Enum WEPStatus
    Ndis802_11WEPEnabled = 0
    Ndis802_11Encryption1Enabled = 0
    Ndis802_11WEPDisabled = 1
    Ndis802_11EncryptionDisabled = 1
    Ndis802_11WEPKeyAbsent = 2
    Ndis802_11Encryption1KeyAbsent = 2
    Ndis802_11WEPNotSupported = 3
    Ndis802_11EncryptionNotSupported = 3
    Ndis802_11Encryption2Enabled = 4
    Ndis802_11Encryption2KeyAbsent = 5
    Ndis802_11Encryption3Enabled = 6
    Ndis802_11Encryption3KeyAbsent = 7
End Enum

Public Enum InfraStructMode
    AdHoc = 0
    Infrastructure = 1
    AutoUnknown = 2
End Enum

Public Enum AuthMode
    Ndis802_11AuthModeOpen = 0
    Ndis802_11AuthModeShared = 1
    Ndis802_11AuthModeAutoSwitch = 2
    Ndis802_11AuthModeWPA = 3
    Ndis802_11AuthModeWPAPSK = 4
    Ndis802_11AuthModeWPANone = 5
    ''' <summary>
    ''' Marks the end of the range, not a mode to set.
    ''' </summary>
    Ndis802_11AuthModeMax = 6
End Enum
End Namespace
