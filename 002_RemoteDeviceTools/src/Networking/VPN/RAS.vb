' Lists active RAS connections and classifies them, both to tag an adapter as VPN or cellular and
' to report overall VPN status. RasConnList fills a five-entry native buffer through
' RasEnumConnections and keeps only the bytes returned. GetRasConnArrays slices those bytes into
' 52-byte RASCONN records, and each record fetches its own 304-byte RASCONNSTATUS by handle.
' RAS_Api then matches device names and types against the adapter name or the strings "vpn" and
' "modem".
Imports RemoteDeviceTools.Networking.VPN

Namespace Networking.VPN

    Friend Class RasConnList

        Private data() As Byte
        Private Sub New(ByVal EnumConnectionsBuffer() As Byte)
            data = EnumConnectionsBuffer
        End Sub

        Public Shared Function GetRasConnList() As RasConnList
            Dim res As Integer
            Dim Connections As Integer = 5
            Dim buffersize As Integer
            Dim ptr As IntPtr
            ' Makes room for five 52-byte entries, 260 bytes in all. The first byte is set to 52,
            ' the entry size, before the buffer is copied to unmanaged memory.
            Dim erg() As Byte = New Byte(Connections * RASCONN.Size - 1) {}
            erg(0) = RASCONN.Size
            ptr = Helper.MarshalHelper.ByteArr2IntPtr(erg)
            buffersize = Connections * RASCONN.Size
            Try
                ' On return buffersize holds the number of bytes written, and only those are
                ' copied back over erg.
                res = RASPInvokes.RasEnumConnections(ptr, buffersize, Connections)
                If buffersize > 0 Then
                    System.Runtime.InteropServices.Marshal.Copy(ptr, erg, 0, buffersize)
                End If
            Catch ex As System.Exception
                Throw ex
            Finally
                Helper.MarshalHelper.FreeMem(ptr)
            End Try
            ' Trims the array to the returned count, e.g. two connections give 104 bytes. Zero
            ' gives an empty array and so no entries.
            ReDim Preserve erg(buffersize - 1)
            Return New RasConnList(erg)
        End Function

        Public Function GetRasConnArrays() As RASCONN()
            Dim Array_count As Short
            ' Counts whole records, e.g. 104 / 52 = 2; the count is held in a Short.
            Array_count = data.Length / RASCONN.Size

            Dim Result(Array_count - 1) As RASCONN

            If Array_count > 0 Then
                Dim i As Short
                Dim b() As Byte

                For i = 0 To Array_count - 1
                    ReDim b(RASCONN.Size - 1)
                    Array.Copy(data, i * RASCONN.Size, b, 0, RASCONN.Size)
                    Result(i) = New RASCONN(b)
                Next
            End If

            Return Result
        End Function

    End Class

    Friend Class RASCONN
        Public Const Size As Integer = 52

        Private data() As Byte
        Public Sub New(ByVal RasConnData() As Byte)
            data = RasConnData
        End Sub

        ''' <summary>
        ''' The handle is read as a 32-bit value at offset 4 and passed by GetRasConnStatus to
        ''' RasGetConnectStatus.
        ''' </summary>
        Public ReadOnly Property hConn() As Integer
            Get
                Return BitConverter.ToInt32(data, 4)
            End Get
        End Property

        Public ReadOnly Property EntryName() As String
            Get
                ' Decodes 42 bytes at offset 8 as 21 UTF-16 characters, with no trimming at NUL.
                Return System.Text.Encoding.Unicode.GetString(data, 8, 42)
            End Get
        End Property

        ''' <summary>
        ''' Writes the size 304 as a 4-byte integer at the start of the buffer, lets
        ''' RasGetConnectStatus fill it in unmanaged memory and copies all 304 bytes back. A thrown
        ''' exception returns Nothing, which RAS_Api skips. The Finally block frees the unmanaged
        ''' copy in every case.
        ''' </summary>
        Public Function GetRasConnStatus() As RASCONNSTATUS
            Dim res As Integer
            Dim ptr As IntPtr
            Dim StatusData(RASCONNSTATUS.Size - 1) As Byte
            BitConverter.GetBytes(RASCONNSTATUS.Size).CopyTo(StatusData, 0)
            ptr = Helper.MarshalHelper.ByteArr2IntPtr(StatusData)
            Try
                res = RASPInvokes.RasGetConnectStatus(hConn, ptr)
                System.Runtime.InteropServices.Marshal.Copy(ptr, StatusData, 0, RASCONNSTATUS.Size)
            Catch ex As System.Exception
                Return Nothing
            Finally
                Helper.MarshalHelper.FreeMem(ptr)
            End Try
            Return New RASCONNSTATUS(StatusData)
        End Function

    End Class

    ''' <summary>
    ''' A 304-byte status record. The state is at offset 4, followed by two UTF-16 strings: the
    ''' device type at offset 12 and the device name at 46.
    ''' </summary>
    Friend Class RASCONNSTATUS
        Public Const Size As Integer = 304

        Private data() As Byte

        Public Sub New(ByVal RasConnStatusData() As Byte)
            data = RasConnStatusData
        End Sub

        Public ReadOnly Property State() As Integer
            Get
                Return System.BitConverter.ToInt32(data, 4)
            End Get
        End Property

        Public ReadOnly Property DeviceName() As String
            Get
                Dim s As String
                Dim pos As Integer

                ' 258 bytes from offset 46 run exactly to the 304-byte end: 129 characters, cut at
                ' the first NUL.
                s = System.Text.Encoding.Unicode.GetString(data, 46, 258)
                pos = s.IndexOf(ControlChars.NullChar)
                s = s.Substring(0, pos)
                Return s
            End Get
        End Property

        Public ReadOnly Property DeviceType() As String
            Get
                Dim s As String
                Dim pos As Integer

                ' 34 bytes from offset 12, or 17 characters, ending where the device name starts
                ' at 46.
                s = System.Text.Encoding.Unicode.GetString(data, 12, 34)
                pos = s.IndexOf(ControlChars.NullChar)
                s = s.Substring(0, pos)
                Return s
            End Get
        End Property
    End Class


    Friend Class RAS_Api

        ''' <summary>
        ''' Returns on the first connection tied to this adapter. That happens when the status
        ''' DeviceName equals the adapter name and the type is "vpn" or "modem", or when the adapter
        ''' name equals DeviceType while DeviceName is "modem". A name match with any other type
        ''' keeps scanning. Any exception becomes ErrorOccured.
        ''' </summary>
        Public Shared Function GetRasNetworkType(ByVal Adapter As NetworkAdapter) As NetworkType
            Try

                Dim Connectionlist As RasConnList = RasConnList.GetRasConnList
                Dim ConnArr() As RASCONN = Connectionlist.GetRasConnArrays
                Dim Conn As RASCONN

                For Each Conn In ConnArr
                    Dim ConnStatus As RASCONNSTATUS = Conn.GetRasConnStatus

                    If Not IsNothing(ConnStatus) Then
                        If Adapter.Name = ConnStatus.DeviceName Then

                            If ConnStatus.DeviceType = "vpn" Then
                                Return NetworkType.VPN
                            ElseIf ConnStatus.DeviceType = "modem" Then
                                Return NetworkType.CellularPhone
                            End If

                        ElseIf Adapter.Name = ConnStatus.DeviceType And String.Compare(ConnStatus.DeviceName, "modem") = 0 Then
                            Return NetworkType.CellularPhone
                        End If
                    End If
                Next

                Return NetworkType.UnknownType
            Catch ex As System.Exception
                Return NetworkType.ErrorOccured
            End Try
        End Function

        ''' <summary>
        ''' Counts only connections whose state equals &amp;H2000 and checks both DeviceType and
        ''' DeviceName for "vpn" or "modem". A VPN anywhere in the list wins over a modem.
        ''' Enumeration errors are not caught here and reach the caller.
        ''' </summary>
        Public Shared Function GetRasConnectionStatus() As VpnConnectionStatus
            Dim VpnConState As Boolean = False
            Dim CellPhoneConState As Boolean = False

            Dim Connectionlist As RasConnList = RasConnList.GetRasConnList
            Dim ConnArr() As RASCONN = Connectionlist.GetRasConnArrays
            Dim Conn As RASCONN

            For Each Conn In ConnArr
                Dim ConnStatus As RASCONNSTATUS = Conn.GetRasConnStatus

                If Not IsNothing(ConnStatus) Then
                    If ConnStatus.State = &H2000 Then
                        If ConnStatus.DeviceType = "vpn" OrElse _
                           ConnStatus.DeviceName = "vpn" Then
                            VpnConState = True
                        ElseIf ConnStatus.DeviceType = "modem" OrElse _
                               ConnStatus.DeviceName = "modem" Then
                            CellPhoneConState = True
                        End If
                    End If
                End If
            Next


            If VpnConState Then
                Return VpnConnectionStatus.VpnConnected
            ElseIf CellPhoneConState Then
                Return VpnConnectionStatus.GPRS_UMTS_Connected
            Else
                Return VpnConnectionStatus.NotConnected
            End If

        End Function


    End Class
End Namespace
