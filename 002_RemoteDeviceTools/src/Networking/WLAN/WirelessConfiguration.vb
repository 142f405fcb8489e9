' Holds the SSID, WEP key, authentication mode and infrastructure mode that
' WLanNetworkAdapter.CreateConnection turns into a preferred-network entry.
Namespace Networking.WLAN
    Public Class WirelessConfiguration
        Public SSID As String
        Public WEPKey() As Byte
        Public AuthentificationMode As AuthMode
        Public InfrastructureMode As InfraStructMode

        ''' <summary>
        ''' Leaves WEPKey as Nothing, but CreateConnection reads the key length, so a key must be
        ''' assigned before calling it.
        ''' </summary>
        Public Sub New(ByVal SSID As String)
            Me.SSID = SSID
        End Sub

        Public Sub New(ByVal SSID As String, ByVal WEPKey() As Byte, ByVal AuthentificationMode As AuthMode, ByVal InfrastructureMode As InfraStructMode)
            Me.SSID = SSID
            Me.WEPKey = WEPKey
            Me.AuthentificationMode = AuthentificationMode
            Me.InfrastructureMode = InfrastructureMode
        End Sub
    End Class
End Namespace
