' Wraps a wireless network adapter, reading its access-point state and adding a WEP network to its
' preferred list through the WZC query and set calls. Each query fills an INTF_ENTRY whose adapter
' name is set first, and whose unmanaged buffers are released with CleanUpPtrs once the needed
' data has been copied out. CreateConnection packs a WirelessConfiguration into the 180-byte
' WZC_WLAN_CONFIG image, merges it into the preferred list through INTF_ENTRY.AddConfig and writes
' the list back. IsConnected relies on GetApMAC and treats any non-zero BSSID byte as a link.
Imports RemoteDeviceTools.Helper
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Networking.WLAN

    Public Class WLanNetworkAdapter
        Inherits NetworkAdapter

        Public Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        ''' <summary>
        ''' An empty array, as returned after a failed query, gives False, and so does an all-zero
        ''' address.
        ''' </summary>
        Public Function IsConnected() As Boolean
            Dim aData As Byte() = Me.GetApMAC
            Dim b As Byte
            For Each b In aData
                If b <> 0 Then Return True
            Next
            Return False
        End Function

        Public Function GetApMAC() As Byte()
            Dim Entry As INTF_ENTRY
            Dim Flags As INTFFlags
            Flags = 0
            Entry.NetworkAdapterName = Me.Name

            ' A non-zero return is treated as failure, and the length is forced to 0 so that
            ' nothing is copied from the pointer.
            Dim RetVal As Integer = WLanPInvokes.WZCQueryInterface(Nothing, INTFFlags.INTF_BSSID Or INTFFlags.INTF_LIST_SCAN, Entry, Flags)
            If RetVal <> 0 Then Entry.cb_rdBSSID = 0

            ' Sized from the byte count WZC reported. A failed query or cb_rdBSSID = 0 gives an
            ' empty array.
            Dim rgData(Entry.cb_rdBSSID - 1) As Byte

            If Entry.cb_rdBSSID > 0 Then Marshal.Copy(Entry.ptr_rdBSSID, rgData, 0, Entry.cb_rdBSSID)
            ' Frees the buffers WZC filled and the adapter name.
            Entry.CleanUpPtrs()
            Return rgData
        End Function

        Public Function CountAccessPoints() As Integer
            Dim Entry As INTF_ENTRY
            Dim Flags As INTFFlags
            Flags = 0
            Entry.NetworkAdapterName = Me.Name

            Dim RetVal As Integer = WLanPInvokes.WZCQueryInterface(Nothing, INTFFlags.INTF_BSSIDLIST Or INTFFlags.INTF_LIST_SCAN, Entry, Flags)
            ' Frees the buffers WZC filled and the adapter name; only the length is read below.
            Entry.CleanUpPtrs()

            ' Uses the same 8-byte header and 180-byte entries that AddConfig writes: a 548-byte
            ' list gives (548 - 8) / 180 = 3.
            Return CInt((Entry.cb_rdBSSIDList - 8) / WZC_WLAN_CONFIG.size)
        End Function

        Public Sub CreateConnection(ByVal Configuration As WirelessConfiguration)
            Dim Config As New WZC_WLAN_CONFIG
            Dim Entry As INTF_ENTRY
            Dim Flags As INTFFlags
            Dim RetVal As Integer

            Try
                Config.SSID = Configuration.SSID
                Config.AuthentificationMode = Configuration.AuthentificationMode
                ' Marks a key as present in the flags. The 40-bit length flag is added below only
                ' for 5-byte keys.
                Config.Flags = CtlFlags.WZCCTL_WEPK_PRESENT Or CtlFlags.WZCCTL_WEPK_XFORMAT
                Config.InfrastructureMode = Configuration.InfrastructureMode
            Catch ex As Exception
                Throw New Exception("'CreateConnection': Fehler beim Belegen der Datenstruktur WZC_WLAN_CONFIG!", ex)
            End Try

            ' Only 5- or 13-byte keys pass; any other length throws ArgumentException naming
            ' WEPKey. A WEPKey of Nothing fails here when Length is read.
            If Not (Configuration.WEPKey.Length = 5 Or Configuration.WEPKey.Length = 13) Then
                Throw New ArgumentException("Ungültige Länge des Schlüssels: " + Configuration.WEPKey.Length.ToString + " Byte! Es werden nur Schlüssellängen von 5 oder 13 Byte unterstützt! ", "WEPKey")
            Else
                If Configuration.WEPKey.Length = 5 Then
                    Config.Flags = Config.Flags Or CtlFlags.WZCCTL_WEPK_40BLEN
                End If
            End If
            ' KeyLength is set before KeyMaterial because the KeyMaterial getter sizes its result
            ' from KeyLength.
            Config.KeyLength = Configuration.WEPKey.Length

            Try
                Config.KeyMaterial = GenerateKey(Configuration.WEPKey)
                Config.MACAdr = MACAdr
                Config.Privacy = WEPStatus.Ndis802_11WEPEnabled
            Catch ex As Exception
                Throw New Exception("'CreateConnection': Fehler beim Belegen der Datenstruktur WZC_WLAN_CONFIG!", ex)
            End Try

            Flags = 0

            Try
                Entry.NetworkAdapterName = Me.Name
                ' The full interface is queried first so that the existing preferred list is kept
                ' and the new entry is merged into it rather than replacing it.
                RetVal = WLanPInvokes.WZCQueryInterface(Nothing, INTFFlags.INTF_ALL, Entry, Flags)
                If RetVal <> 0 Then
                    Throw New ErrObjException(New ErrObj(RetVal, "Wlan konfigurieren (QueryInterface)"))
                End If
                Entry.AddConfig(Config)
                ' Only the preferred list is written back, and the Finally block frees the entry's
                ' buffers whether the write succeeds or throws.
                RetVal = WLanPInvokes.WZCSetInterface(Nothing, INTFFlags.INTF_PREFLIST, Entry, Nothing)
                If RetVal <> 0 Then
                    Throw New ErrObjException(New ErrObj(RetVal, "WLan konfigurieren"))
                End If
            Catch ex As Exception
                Throw ex
            Finally
                Entry.CleanUpPtrs()
            End Try
        End Sub

        ''' <summary>
        ''' Each input byte is XORed with the key entry at index 7 * i mod 13. For example, byte 3
        ''' uses entry 21 mod 13 = 8. The result has the same length as the input.
        ''' </summary>
        Protected Function GenerateKey(ByVal InputByte() As Byte) As Byte()
            Dim OutputByte(InputByte.Length - 1) As Byte
            If IsNothing(InputByte) Then Return Nothing
            Dim xKey() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0} 'Define XOR-Key
            Dim i As Short
            For i = 0 To InputByte.Length - 1
                OutputByte(i) = InputByte(i) Xor xKey(7 * i Mod 13)
            Next i
            Return OutputByte
        End Function

        ''' <summary>
        ''' A 180-byte image of a single network entry. Each property reads or writes a field at a
        ''' fixed offset in the platform's byte order, and the constructor stores the total size in
        ''' the leading length field.
        ''' </summary>
        Friend Class WZC_WLAN_CONFIG
            Public Const size As Integer = 180
            Public Data(size - 1) As Byte

            Public Sub New()
                Length = size
            End Sub

            Protected Property Length() As Integer
                Get
                    Return BitConverter.ToInt32(Data, offLength)
                End Get
                Set(ByVal Value As Integer)
                    BitConverter.GetBytes(Value).CopyTo(Data, offLength)
                End Set
            End Property

            Public Property Flags() As CtlFlags
                Get
                    Return CType(BitConverter.ToInt32(Data, offFlags), CtlFlags)
                End Get
                Set(ByVal Value As CtlFlags)
                    BitConverter.GetBytes(CInt(Value)).CopyTo(Data, offFlags)
                End Set
            End Property

            Public Property MACAdr() As Byte()
                Get
                    Dim rgReturn(5) As Byte
                    Array.Copy(Me.Data, offMACAdr, rgReturn, 0, 6)
                    Return rgReturn
                End Get
                Set(ByVal Value As Byte())
                    ' Values longer than 8 bytes are cut to 8 so that the copy stays inside
                    ' offsets 8 to 15, before the SSID length at 16. The getter returns only the
                    ' first 6 bytes.
                    If Value.Length > 8 Then
                        ReDim Preserve Value(7)
                    End If
                    Value.CopyTo(Data, offMACAdr)
                End Set
            End Property

            Public Property SSID() As String
                Get
                    Dim ssidLength As Integer = BitConverter.ToInt32(Data, offSSIDlength)
                    Return Encoding.ASCII.GetString(Data, offSSID, ssidLength)
                End Get
                Set(ByVal Value As String)
                    ' The SSID is capped at 32 characters, so the ASCII bytes fill at most offsets
                    ' 20 to 51, ending just before Privacy at 52. Reads rely on the stored length,
                    ' so leftover bytes from a longer earlier SSID are ignored.
                    Dim ssidLength As Integer = Value.Length
                    If ssidLength > 32 Then
                        ssidLength = 32
                    End If

                    BitConverter.GetBytes(ssidLength).CopyTo(Data, offSSIDlength)
                    Encoding.ASCII.GetBytes(Value, 0, ssidLength, Me.Data, offSSID)
                End Set
            End Property

            Public Property Privacy() As WEPStatus
                Get
                    Return CType(BitConverter.ToInt32(Data, offPrivacy), WEPStatus)
                End Get
                Set(ByVal Value As WEPStatus)
                    BitConverter.GetBytes(CInt(Value)).CopyTo(Data, offPrivacy)
                End Set
            End Property

            Public Property InfrastructureMode() As InfraStructMode
                Get
                    Return CType(BitConverter.ToInt32(Data, offInfrastructureMode), InfraStructMode)
                End Get
                Set(ByVal Value As InfraStructMode)
                    BitConverter.GetBytes(CInt(Value)).CopyTo(Data, offInfrastructureMode)
                End Set
            End Property

            Public Property KeyLength() As Integer
                Get
                    Return BitConverter.ToInt32(Data, offKeyLength)
                End Get
                Set(ByVal Value As Integer)
                    BitConverter.GetBytes(Value).CopyTo(Data, offKeyLength)
                End Set
            End Property

            Public Property KeyMaterial() As Byte()
                Get
                    Dim keyLen As Integer = KeyLength
                    Dim rgReturn(keyLen - 1) As Byte

                    Array.Copy(Me.Data, offKeyMaterial, rgReturn, 0, keyLen)
                    Return rgReturn
                End Get
                Set(ByVal Value As Byte())
                    ' Key bytes beyond 26 are dropped so that the copy starting at 116 stays clear
                    ' of AuthentificationMode at 148.
                    If Value.Length > 26 Then
                        ReDim Preserve Value(25)
                    End If
                    Value.CopyTo(Data, offKeyMaterial)
                End Set
            End Property

            Public Property AuthentificationMode() As AuthMode
                Get
                    Return CType(BitConverter.ToInt32(Data, offAuthentificationMode), AuthMode)
                End Get
                Set(ByVal Value As AuthMode)
                    BitConverter.GetBytes(CInt(Value)).CopyTo(Data, offAuthentificationMode)
                End Set
            End Property

            ''' <summary>
            ''' These offsets place each field inside the 180-byte image, and changing one moves
            ''' where both its getter and its setter read and write.
            ''' </summary>
            Const offLength As Integer = 0
            Const offFlags As Integer = 4
            Const offMACAdr As Integer = 8
            Const offSSIDlength As Integer = 16
            Const offSSID As Integer = 20
            Const offPrivacy As Integer = 52
            Const offInfrastructureMode As Integer = 96
            Const offKeyLength As Integer = 112
            Const offKeyMaterial As Integer = 116
            Const offAuthentificationMode As Integer = 148
        End Class
    End Class

End Namespace
