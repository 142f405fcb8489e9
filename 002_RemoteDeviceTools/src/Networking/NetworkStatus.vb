' Checks a server login with the stored credentials, and on request polls it on a background
' thread, raising StatusChanged when the error code differs from the last reading. Polling and
' LastStatus are shared between the caller and the poll thread, and the event is raised on the
' poll thread.
Namespace Networking
Public Class NetworkStatus
    Public Event StatusChanged(ByVal LastStatus As ErrObj, ByVal CurrentStatus As ErrObj)
    Dim Servername As String
    Dim Username As String
    Dim Password As String
    ''' <summary>
    ''' A thread can start only once, so each StartWatchStatus builds a new one. It is a background
    ''' thread, so it does not keep the application running.
    ''' </summary>
    Dim PollThread As Threading.Thread
    Dim LastStatus As ErrObj
    Dim Polling As Boolean = False

    Dim Intervall As Integer
    Public Property PollIntervall() As Integer
        Get
            Return Me.Intervall
        End Get
        Set(ByVal value As Integer)
            Intervall = value
        End Set
    End Property

    Public Sub New(ByVal servername As String, ByVal username As String, ByVal password As String)
        Me.Servername = servername
        Me.Username = username
        Me.Password = password
    End Sub

    Public Function GetStatus() As ErrObj
        Return Network.AuthentificateOnServer(Me.Username, Me.Password, Me.Servername)
    End Function

    Public Function PathReachable(ByVal NetworkPath As String) As ErrObj
        If Not NetworkPath.StartsWith("\") Then
            NetworkPath = "\" & NetworkPath
        End If
        ' For example, server "srv" and path "data" give "srv\data".
        NetworkPath = Me.Servername & NetworkPath
        Return Network.AuthentificateOnShare(Me.Username, Me.Password, NetworkPath)
    End Function

    Public Sub StartWatchStatus()
        If Polling = False Then
            Polling = True
            LastStatus = GetStatus()
            PollThread = New Threading.Thread(AddressOf PollStatus)
            PollThread.IsBackground = True
            PollThread.Start()
        End If
    End Sub

    Private Sub PollStatus()
        Do While Polling
            Dim tmpStatus As ErrObj = GetStatus()
            ' Checked again after the possibly slow GetStatus, so no event follows EndWatchStatus.
            If Not Polling Then Exit Do
            ' Only codes are compared, so a changed message alone raises nothing.
            If tmpStatus.Err <> LastStatus.Err Then
                RaiseEvent StatusChanged(LastStatus, tmpStatus)
            End If
            LastStatus = tmpStatus
            ' With the default interval of 0, the loop polls without pausing.
            Threading.Thread.Sleep(Me.Intervall)
        Loop
    End Sub

    Public Sub EndWatchStatus()
        Polling = False
        ' Gives a sleeping loop time to wake, see the cleared flag and exit.
        Threading.Thread.Sleep(Me.Intervall + 100)
    End Sub

End Class
End Namespace
