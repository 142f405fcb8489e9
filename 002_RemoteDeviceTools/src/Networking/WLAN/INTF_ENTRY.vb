' Mirrors the interface record exchanged with WZCQueryInterface and WZCSetInterface, holding the
' adapter name and pairs of byte counts and unmanaged pointers that the query fills.
' NetworkAdapterName must be set before a query so the call knows which adapter to use. AddConfig
' rebuilds the preferred-network buffer with one more entry, or a replaced one. CleanUpPtrs
' releases every buffer once the caller is done.
Imports RemoteDeviceTools.Helper
Imports System.Runtime.InteropServices

Namespace Networking.WLAN

    ''' <summary>
    ''' The fields define the memory layout handed to the WZC calls, so reordering, removing or
    ''' resizing one shifts every field after it.
    ''' </summary>
    Friend Structure INTF_ENTRY
        Private wszGuid As IntPtr
        Private wszDescr As IntPtr
        Dim ulMediaState As Integer
        Dim ulMediaType As Integer
        Dim ulPhysicalMediaType As Integer
        Dim nInfraMode As Integer
        Dim nAuthMode As Integer
        Dim nWepStatus As Integer
        Dim dwCtlFlags As UInteger
        Dim dwCapabilities As UInteger
        ''' <summary>
        ''' Each cb_ field holds the byte length of the buffer at the ptr_ field that follows it.
        ''' </summary>
        Dim cb_rdSSID As Integer
        Dim ptr_rdSSID As IntPtr
        Dim cb_rdBSSID As Integer
        Dim ptr_rdBSSID As IntPtr
        Dim cb_rdBSSIDList As Integer
        Dim ptr_rdBSSIDList As IntPtr
        Dim cb_rdStSSIDList As Integer
        Dim ptr_rdStSSIDList As IntPtr
        Dim cb_rdCtrlData As Integer
        Dim ptr_rdCtrlData As IntPtr
        Dim bInitialized As Integer

        Public Property NetworkAdapterName() As String
            Get
                Return Marshal.PtrToStringUni(Me.wszGuid)
            End Get
            Set(ByVal Value As String)
                ' Replaces the value of wszGuid with the given value
                Dim ptrTemp As IntPtr = Me.wszGuid
                ' The new string is allocated before the old pointer is freed. A zero pointer
                ' means no name was set yet, so nothing is freed.
                Me.wszGuid = MarshalHelper.String2IntPtr(Value)
                If ptrTemp.ToInt32 <> 0 Then
                    MarshalHelper.FreeMem(ptrTemp)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The list buffer is an 8-byte header followed by fixed 180-byte WZC_WLAN_CONFIG images.
        ''' Byte 0 of the header holds the entry count.
        ''' </summary>
        Friend Function AddConfig(ByVal Config As WLanNetworkAdapter.WZC_WLAN_CONFIG) As Boolean
            Dim NewBytes() As Byte
            If Me.ptr_rdStSSIDList.ToInt32 = 0 Then
                ' This is the first config to be added
                ReDim NewBytes(8 + WLanNetworkAdapter.WZC_WLAN_CONFIG.size - 1)
                Array.Copy(Config.Data, 0, NewBytes, 8, WLanNetworkAdapter.WZC_WLAN_CONFIG.size)
                NewBytes(0) = 1
            Else
                ReDim NewBytes(Me.cb_rdStSSIDList - 1)
                Marshal.Copy(Me.ptr_rdStSSIDList, NewBytes, 0, Me.cb_rdStSSIDList)

                ' Derives the entry count from the buffer length: 368 bytes gives (368 - 8) / 180
                ' = 2 entries.
                Dim ConfigCount As Integer = CInt((Me.cb_rdStSSIDList - 8) / WLanNetworkAdapter.WZC_WLAN_CONFIG.size)

                Dim TempConfig As New WLanNetworkAdapter.WZC_WLAN_CONFIG
                Dim TempBytes(WLanNetworkAdapter.WZC_WLAN_CONFIG.size - 1) As Byte
                Dim i As Integer
                Dim index As Integer
                Dim Replaced As Boolean
                For i = 0 To ConfigCount - 1
                    Array.Copy(NewBytes, 8 + i * WLanNetworkAdapter.WZC_WLAN_CONFIG.size, TempBytes, 0, WLanNetworkAdapter.WZC_WLAN_CONFIG.size)
                    TempConfig.Data = TempBytes
                    ' Entries are matched by SSID. A match is overwritten in place, so the buffer
                    ' size and the count stay the same.
                    If TempConfig.SSID = Config.SSID Then
                        index = 8 + i * WLanNetworkAdapter.WZC_WLAN_CONFIG.size
                        Replaced = True
                        Exit For
                    End If
                Next
                If Replaced Then
                    Array.Copy(Config.Data, 0, NewBytes, index, WLanNetworkAdapter.WZC_WLAN_CONFIG.size)
                Else
                    ' With no match the buffer grows by one 180-byte slot at its old end, and the
                    ' count is incremented and copied to byte 4 as well.
                    ReDim Preserve NewBytes(Me.cb_rdStSSIDList + WLanNetworkAdapter.WZC_WLAN_CONFIG.size - 1)
                    Array.Copy(Config.Data, 0, NewBytes, Me.cb_rdStSSIDList, WLanNetworkAdapter.WZC_WLAN_CONFIG.size)
                    NewBytes(0) = CByte(NewBytes(0) + 1)
                    NewBytes(4) = NewBytes(0)
                End If
            End If
            ' A new unmanaged copy replaces the old buffer, which is freed, and the byte count is
            ' updated to match the new length.
            Dim ptrTemp As IntPtr = MarshalHelper.ByteArr2IntPtr(NewBytes)
            MarshalHelper.FreeMem(Me.ptr_rdStSSIDList)
            Me.ptr_rdStSSIDList = ptrTemp
            Me.cb_rdStSSIDList = NewBytes.Length
        End Function

        Public Function CleanUpPtrs()
            ' Frees unmanaged memory created by Marshal-Methods
            MarshalHelper.FreeMem(Me.ptr_rdBSSID)
            MarshalHelper.FreeMem(Me.ptr_rdBSSIDList)
            MarshalHelper.FreeMem(Me.ptr_rdCtrlData)
            MarshalHelper.FreeMem(Me.ptr_rdSSID)
            MarshalHelper.FreeMem(Me.ptr_rdStSSIDList)
            MarshalHelper.FreeMem(Me.wszDescr)
            MarshalHelper.FreeMem(Me.wszGuid)
        End Function

    End Structure

End Namespace
