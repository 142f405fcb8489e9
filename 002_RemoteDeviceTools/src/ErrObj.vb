''' <summary>
''' GetErrMsg gives each value German text. A value without a case of its own there gets the
''' unknown-code text.
''' </summary>
Public Enum ErrCodes
    NoError = 0
    FileNotFound = 2               ' The system cannot find the file specified.
    PathNotFound = 3               ' The system cannot find the path specified.
    TooManyOpenFiles = 4           ' The system cannot open the file.
    AccessDenied = 5               ' Access is denied.
    InvalidDrive = 15              ' The system cannot find the drive specified.
    NotSameDevice = 17             ' The system cannot move the file to a different disk drive.
    WriteProtect = 19              ' The media is write protected.
    BadUnit = 20                   ' The system cannot find the device specified.
    ReadFault = 30                 ' The system cannot read from the specified device.
    SharingViolation = 32          ' The process cannot access the file because it is being used by another process.
    DiskFull = 39                  ' The disk is full.
    BadNetPath = 53                ' The network path was not found.
    NetworkBusy = 54               ' The network is busy.
    DeviceNotExists = 55           ' The specified network resource or device is no longer available.
    UnexpNetError = 59             ' An unexpected network error has occurred.
    NetworkAccessDenied = 65       ' Network access is denied.
    BadNetName = 67                ' The network name cannot be found.
    FileExists = 80                ' The file already exists. 
    InvalidParameter = 87          ' The parameter is incorrect.
    NetWriteFault = 88             ' The system cannot write to the specified device.
    DirNotEmpty = 145              ' The directory is not empty.
    Disconnected = 240             ' The session was disconnected.
    UnauthorizedAccess = 700       ' No Access Rights
    PathTooLong = 701              ' The path is to long
    EAFehler = 702                 ' Input/Output-Error
    DirHasChanged = 703            ' The directory content has changed, the data has been discarded
    LocalFileSystem = 704          ' The local output file could not be written
    RDT_InvalidParam = 705         ' RDT.exe command not supported or its parameters incomplete
    InternalError = 706            ' Unexpected exception inside RDT.exe
    FunctionNotSupported = 708     ' Function is not supported
    UnspecifiedError = 709         ' Exception error (see stacktrace)
    ''' <summary>
    ''' ConnectionUnavail has no case in GetErrMsg, so its message is "Unbekannter Fehlercode:
    ''' 1201".
    ''' </summary>
    ConnectionUnavail = 1201       ' The network connection is not available.
    NoNetOrBadPath = 1203          ' No network is present or the specified path is bad.
    NoNetwork = 1222               ' The network is not present or not started.
    ConnectionInvalid = 1229       ' An unrecognized network connection was attempted.
    NetworkUnreachable = 1232      ' The network location cannot be reached.
    ConnectionAborted = 1236       ' The local system has aborted the network connection.
End Enum

''' <summary>
''' Pairs a code with a display message. CI is German, so the NoError timestamp uses German date and
''' time format.
''' </summary>
Public Class ErrObj
    ''' <summary>
    ''' Shared by all instances and used only for the NoError timestamp.
    ''' </summary>
    Shared CI As New Globalization.CultureInfo("de-DE")
    Public Err As ErrCodes
    Public ErrMsg As String

    ''' <summary>
    ''' Keeps the given message as is without a lookup by code, so Err and ErrMsg can disagree.
    ''' </summary>
    Public Sub New(ByVal err As ErrCodes, ByVal errMsg As String)
        Me.Err = err
        Me.ErrMsg = errMsg
    End Sub

    ''' <summary>
    ''' Fills the message from the code.
    ''' </summary>
    Public Sub New(ByVal err As ErrCodes)
        Me.Err = err
        Me.ErrMsg = GetErrMsg(err)
    End Sub

    Private Function GetErrMsg(ByVal err As ErrCodes) As String
        Select Case err
            ' NoError carries the current time, so two NoError objects rarely share a message.
            Case 0
                Return Now.ToString(CI)
            Case ErrCodes.AccessDenied
                Return "Zugriff verweigert"
            Case ErrCodes.BadNetName
                Return "Der Netzwerkname wurde nicht gefunden"
            Case ErrCodes.BadNetPath
                Return "Der Netzwerkpfad wurde nicht gefunden"
            Case ErrCodes.BadUnit
                Return "Das System kann das angegebene Gerät nicht finden"
            Case ErrCodes.DeviceNotExists
                Return "Die angegebene Netzwerkressource bzw. das angegebene Gerät ist nicht mehr verfügbar"
            Case ErrCodes.DirHasChanged
                Return "Der Inhalt des Verzeichnisses hat sich geändert. Die Daten worden verworfen."
            Case ErrCodes.DirNotEmpty
                Return "Das angegebene Verzeichnis ist nicht leer"
            Case ErrCodes.Disconnected
                Return "Die Sitzung wurde unterbrochen"
            Case ErrCodes.DiskFull
                Return "Der Datenträger ist voll"
            Case ErrCodes.EAFehler
                Return "Es trat ein Eingabe/Ausgabefehler auf"
            Case ErrCodes.FileExists
                Return "Die Datei ist bereits vorhanden"
            Case ErrCodes.FileNotFound
                Return "Das System kann die angegebene Datei nicht finden"
            Case ErrCodes.FunctionNotSupported
                Return "Diese Function wird nicht unterstützt"
            Case ErrCodes.InvalidDrive
                Return "Das System kann das angegebene Laufwerk nicht finden"
            Case ErrCodes.InvalidParameter
                Return "Falscher Parameter"
            Case ErrCodes.NetworkAccessDenied
                Return "Der Netzwerkzugriff wurde verweigert"
            Case ErrCodes.NetworkBusy
                Return "Das Netzwerk ist ausgelastet"
            Case ErrCodes.NetWriteFault
                Return "Es ist ein Schreibfehler im Netzwerk aufgetreten"
            Case ErrCodes.NotSameDevice
                Return "Das System kann die Datei nicht auf ein anderes Laufwerk verschieben"
            Case ErrCodes.PathNotFound
                Return "Das System kann den angegebenen Pfad nicht finden (Pfad ist nicht vorhanden oder es liegt ein Netzwerkfehler vor)"
            Case ErrCodes.PathTooLong
                Return "Der angegebene Pfad ist zu lang"
            Case ErrCodes.ReadFault
                Return "Das System kann nicht vom angegebenen Gerät lesen"
            Case ErrCodes.SharingViolation
                Return "Der Prozess kann nicht auf die Datei zugreifen, da sie von einem anderen Prozess verwendet wird"
            Case ErrCodes.TooManyOpenFiles
                Return "Das System kann die Datei nicht öffnen"
            Case ErrCodes.UnauthorizedAccess
                Return "Keine Zugriffsberechtigung"
            Case ErrCodes.UnexpNetError
                Return "Ein unerwarteter Netzwerkfehler ist aufgetreten"
            Case ErrCodes.UnspecifiedError
                Return "Es ist ein Ausnahmefehler aufgetreten"
            Case ErrCodes.WriteProtect
                Return "Das Medium ist schreibgeschützt"
            Case ErrCodes.NoNetOrBadPath
                Return "Keine Netzwerkverbindung oder ungültige Pfadangabe"
            Case ErrCodes.NoNetwork
                Return "Das Netzwerk ist nicht vorhanden"
            Case ErrCodes.ConnectionInvalid
                Return "Es wurde versucht, auf eine nicht vorhandene Netzwerkverbindung zuzugreifen"
            Case ErrCodes.NetworkUnreachable
                Return "Das Netzlaufwerk ist nicht erreichbar"
            Case ErrCodes.ConnectionAborted
                Return "Die Netzwerkverbindung wurde durch das lokale System getrennt"
            ' Any other value, including numbers outside the enum, gives its number, e.g. 1201
            ' gives "Unbekannter Fehlercode: 1201".
            Case Else
                Return "Unbekannter Fehlercode: " & CInt(err).ToString
        End Select
    End Function
End Class

''' <summary>
''' Exception carrying an ErrObj. Handlers read the code from errObj.Err.
''' </summary>
Public Class ErrObjException
    Inherits Exception
    Public errObj As ErrObj

    ''' <summary>
    ''' The base exception message stays unset. Message is overridden instead.
    ''' </summary>
    Public Sub New(ByVal EO As ErrObj)
        errObj = EO
    End Sub

    ''' <summary>
    ''' Reads errObj on every call, so a Nothing ErrObj makes this throw NullReferenceException.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return errObj.ErrMsg
        End Get
    End Property

    ''' <summary>
    ''' Returns only the message, so the output has no type name or stack trace.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Message
    End Function

End Class
