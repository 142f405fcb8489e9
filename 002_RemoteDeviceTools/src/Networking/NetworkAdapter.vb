' Wraps one fixed-size adapter record copied out of the GetAdaptersInfo buffer and decodes its
' fields at fixed byte offsets. The constructor caches the current IP address and then the network
' type, so those two are computed once. The other properties re-read the byte array on each
' access. Classification tries three checks in order: an ActiveSync test on address and adapter
' type, a wireless query through the WZC API, and a RAS connection lookup.
Namespace Networking

Public Class NetworkAdapter

    ''' <summary>
    ''' Friend so that Network.GetWLanAdapter can hand the same bytes to WLanNetworkAdapter.
    ''' </summary>
    Protected Friend Data() As Byte
    Protected NwType As NetworkType

    Protected Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Protected Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Protected Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8

    ''' <summary>
    ''' Offsets follow from the sizes: name at 8, description at 8+256+4 = 268, MAC at 268+128+4+4 =
    ''' 404, index at 412, type at 416 and DHCP flag at 420.
    ''' </summary>
    Protected Const NameOffset As Integer = 8
    Protected Const DescriptionOffset As Integer = NameOffset + MAX_ADAPTER_NAME_LENGTH + 4
    Protected Const MACAdrOffset As Integer = DescriptionOffset + MAX_ADAPTER_DESCRIPTION_LENGTH + 4 + 4
    Protected Const IndexOffset As Integer = MACAdrOffset + MAX_ADAPTER_ADDRESS_LENGTH
    Protected Const TypeOffset As Integer = IndexOffset + 4
    Protected Const DHCPEnabledOffset As Integer = TypeOffset + 4
    Protected IpAdr As System.Net.IPAddress
    ''' <summary>
    ''' Not derived from the constants above. This slot holds a 32-bit pointer that GetIpAdr
    ''' follows.
    ''' </summary>
    Protected Const CurrentIpAdrOffset As Integer = 424

    ''' <summary>
    ''' Order matters. GetNetworkType reads CurrentIpAdr, which returns IpAdr, so the address must
    ''' be cached first; otherwise the ActiveSync check would hit Nothing and throw.
    ''' </summary>
    Public Sub New(ByVal Data() As Byte)
        Me.Data = Data
        IpAdr = GetIpAdr()
        NwType = GetNetworkType()
    End Sub
    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public ReadOnly Property Networktype() As NetworkType
        Get
            Return NwType
        End Get
    End Property

    ''' <summary>
    ''' Exceptions from the first two checks are remembered. If RAS then yields UnknownType, the
    ''' result is ErrorOccured, which separates a failed probe from an unknown adapter. A RAS result
    ''' of ErrorOccured is returned directly.
    ''' </summary>
    Protected Function GetNetworkType() As NetworkType
        Dim UnknownNwType As Boolean = False
        Try
            If CurrentIpAdr.ToString = System.Net.IPAddress.Parse("192.168.55.101").ToString AndAlso Type = AdapterType.PPP Then
                Return NetworkType.ActiveSync
            End If
        Catch ex As Exception
            UnknownNwType = True
        End Try

        Try
            If IsWireless() Then
                Return NetworkType.Wlan
            End If
        Catch ex As Exception
            UnknownNwType = True
        End Try

        Dim RasNwType As NetworkType = VPN.RAS_Api.GetRasNetworkType(Me)
        If RasNwType <> NetworkType.UnknownType Then
            Return RasNwType
        ElseIf UnknownNwType = True Then
            Return NetworkType.ErrorOccured
        Else
            Return NetworkType.UnknownType
        End If
    End Function

    Public Function IsWLan() As Boolean
        If Networktype = NetworkType.Wlan Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsVPN() As Boolean
        If Networktype = NetworkType.VPN Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsActiveSync() As Boolean
        If Networktype = NetworkType.ActiveSync Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsCellularPhone() As Boolean
        If Networktype = NetworkType.CellularPhone Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The adapter counts as wireless when WZCQueryInterface returns 0 for its name. The Finally
    ''' block releases the entry's pointers and the WZC object even when the query throws. The
    ''' rethrown exception keeps the original as its inner exception.
    ''' </summary>
    Friend Function IsWireless() As Boolean
        Dim Entry As WLAN.INTF_ENTRY
        Dim OutFlagSet As WLAN.INTFFlags
        Dim retVal As Integer

        Try
            Entry.NetworkAdapterName = Me.Name
            retVal = WLAN.WLanPInvokes.WZCQueryInterface(Nothing, 0, Entry, OutFlagSet)
        Catch ex As Exception
            Throw New Exception("Fehler beim Überprüfen, ob Adapter Wireless ist! ... ", ex)
        Finally
            Entry.CleanUpPtrs()
            WLAN.WLanPInvokes.WZCDeleteIntfObj(Entry)
        End Try

        If retVal = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property Name() As String
        Get
            Dim s As String
            Dim pos As Integer

            ' Decodes all 256 name bytes as ASCII and keeps the text before the first NUL.
            s = System.Text.Encoding.ASCII.GetString(Data, NameOffset, MAX_ADAPTER_NAME_LENGTH)
            pos = s.IndexOf(ControlChars.NullChar)
            Return s.Substring(0, pos)
        End Get
    End Property

    Public ReadOnly Property AdapterDescription() As String
        Get
            Dim s As String
            Dim pos As Integer

            ' Reads 132 bytes (128 plus 4) from offset 268 and cuts at the first NUL.
            s = System.Text.Encoding.ASCII.GetString(Data, DescriptionOffset, MAX_ADAPTER_DESCRIPTION_LENGTH + 4)
            pos = s.IndexOf(ControlChars.NullChar)
            Return s.Substring(0, pos)
        End Get
    End Property


    Public ReadOnly Property MACAdr() As Byte()
        Get
            Dim b(5) As Byte
            ' Returns only the first 6 of the 8 address bytes.
            Array.Copy(Data, MACAdrOffset, b, 0, 6)
            Return b
        End Get
    End Property

    Public ReadOnly Property MACAdrString() As String
        Get
            Dim i As Byte
            Dim Adr() As Byte = MACAdr
            Dim erg As String
            For i = 0 To Adr.Length - 1
                ' Each byte becomes unpadded uppercase hex followed by a space, e.g. bytes 00 1A
                ' give "0 1A " with a trailing space.
                erg &= Adr(i).ToString("X") & " "
            Next
            Return erg
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return BitConverter.ToInt32(Data, IndexOffset)
        End Get
    End Property

    Friend ReadOnly Property Type() As AdapterType
        Get
            ' The Int32 is converted to AdapterType; GetNetworkType compares it with PPP.
            Return BitConverter.ToInt32(Data, TypeOffset)
        End Get
    End Property

    Public ReadOnly Property DHCPEnabled() As Boolean
        Get
            ' Reads one byte at 420, and any nonzero value means True.
            Return BitConverter.ToBoolean(Data, DHCPEnabledOffset)
        End Get
    End Property

    ''' <summary>
    ''' Follows the pointer at offset 424. Zero gives 0.0.0.0. Otherwise 16 ASCII bytes starting 4
    ''' bytes past the pointer are read, cut at the first NUL and parsed. Any failure yields
    ''' Nothing, which GetConnectedAdapter skips like a missing address.
    ''' </summary>
    Protected Function GetIpAdr() As System.Net.IPAddress
        Try
            Dim ipAdrPtr As IntPtr
            ipAdrPtr = New IntPtr(BitConverter.ToInt32(Data, CurrentIpAdrOffset))
            If ipAdrPtr.ToInt32 = 0 Then
                Return New System.Net.IPAddress(0L)
            End If
            Dim b(15) As Byte
            ipAdrPtr = New IntPtr(ipAdrPtr.ToInt32 + 4)
            System.Runtime.InteropServices.Marshal.Copy(ipAdrPtr, b, 0, 16)

            Dim ip As String = System.Text.Encoding.ASCII.GetString(b, 0, 16)
            Dim pos As Integer = ip.IndexOf(ControlChars.NullChar)
            If pos <> -1 Then
                ip = ip.Substring(0, pos)
            End If

            Return System.Net.IPAddress.Parse(ip)
        Catch ex As FormatException
            Return Nothing
        Catch ex As ArgumentNullException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property CurrentIpAdr() As System.Net.IPAddress
        Get
            Return IpAdr
        End Get
    End Property
End Class
End Namespace
