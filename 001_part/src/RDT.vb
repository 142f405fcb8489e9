' Runs remote file operations on a network share, either as a command-line tool or from manual
' test routines. main reads the raw command line through GetCommandLine. When the line is empty it
' only shows the versions of the assembly that defines Network and of this executable. Otherwise
' it stamps startTime, passes the line to ParseCmdLine and stores the returned ErrObj under the
' RDT registry key as RetVal and ErrMsg. ParseCmdLine first authenticates on the share via
' GetStatus, then splits the line on semicolons and hands the first token to a FileOp call. The
' test routines record one line per result into the shared StringBuilder sb through WL;
' TestComponent and WorstCases then write it to \result.txt, and TestRDT replays dir command lines
' through ParseCmdLine.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Runtime.InteropServices.Marshal
Imports RemoteDeviceTools
Imports RemoteDeviceTools.RemoteFileSystem
Imports RemoteDeviceTools.Networking

Public Class RDT
    ''' <summary>
    ''' Registry path given to Network.GetAuthFromRegistry in GetStatus to obtain the authentication
    ''' for the share. WriteErrObj2Reg opens the same path below HKEY_CURRENT_USER, without the HKCU
    ''' prefix, to store the result.
    ''' </summary>
    Private Const RegistryKey As String = "HKCU\Software\IxveVik\GEHAMOBILE\RDT"

    ''' <summary>
    ''' Holt die aktuelle Kommandozeile
    ''' Diese Funktion gibt es in der .Net Framework nicht
    ''' </summary>
    Private Declare Function GetCommandLine Lib "coredll.dll" () As IntPtr

    ''' <summary>
    ''' Set by main to the current time immediately before the command line is parsed.
    ''' </summary>
    Public Shared startTime As Date

    ''' <summary>
    ''' Die Zielfunktion für die Registryzugriffe
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "coredll.dll" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal options As Integer, ByVal samDesired As Integer, ByRef phKey As Integer) As Integer
    ''' <summary>
    ''' Every path in WriteErrObj2Reg that opened the key releases the handle through this, whether
    ''' or not the writes succeeded.
    ''' </summary>
    Private Declare Function RegCloseKey Lib "coredll.dll" (ByVal hKey As Integer) As Integer
    ''' <summary>
    ''' cbData must give the byte length of pData; WriteErrObj2Reg passes 4 for the DWORD and the
    ''' UTF-16 byte count including the terminating null for the string.
    ''' </summary>
    Private Declare Function RegSetValueEx Lib "coredll.dll" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal reserved As Integer, ByVal dwType As Integer, ByVal pData() As Byte, ByVal cbData As Integer) As Integer

    ''' <summary>
    ''' Predefined root key handle of the Win32 registry API; RegOpenKeyEx resolves SubKey relative
    ''' to it.
    ''' </summary>
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    ''' <summary>
    ''' Registry value type codes from the Win32 API: REG_SZ for the null-terminated ErrMsg text,
    ''' REG_DWORD for the 4-byte RetVal.
    ''' </summary>
    Private Const REG_SZ As Integer = 1
    Private Const REG_DWORD As Integer = 4
    ''' <summary>
    ''' Report buffer shared by all test routines. It is never cleared, so running several tests in
    ''' one process accumulates their lines, and each result.txt written contains everything
    ''' appended so far.
    ''' </summary>
    Public Shared sb As New StringBuilder
    ''' <summary>
    ''' Records only EO.Err, not EO.ErrMsg. For example, WL("x.txt", "löschen", EO) with Err 0
    ''' appends "Test: löschen von x.txt Ergebnis: ", a tab, "0", a tab and CRLF.
    ''' </summary>
    Public Shared Sub WL(ByVal Testobjekt As String, ByVal TestBeschreibung As String, ByVal EO As ErrObj)
        sb.Append("Test: " & TestBeschreibung & " von " & Testobjekt & " Ergebnis: " & vbTab & EO.Err & vbTab & vbCrLf)
    End Sub

    ''' <summary>
    ''' Runs a fixed sequence of directory, copy, delete, move, rename and exists calls in which
    ''' later steps rely on files and folders left by earlier ones, so the order must be kept. It
    ''' expects the local files \x.txt, \y.txt, \s.bin and \w.bin at the start.
    ''' </summary>
    Public Shared Sub TestComponent()
        Dim testbeschreibung As String
        ' Built with the share host, an account and a password. GetStatus is called here and again
        ' between test groups, and only this first result goes into the report.
        Dim status As NetworkStatus = New NetworkStatus("filehost.example", "demoaccount", "PASSWORD_PLACEHOLDER")
        sb.Append("Status: " & status.GetStatus.Err & vbCrLf)

        ' Bare file names used only as labels in the report; the paths handed to FileOp are
        ' written out in full at each call.
        Dim x As String = "x.txt"
        Dim y As String = "y.txt"
        Dim s As String = "s.bin"
        Dim w As String = "w.bin"

        Dim lokal, temp, unc, uncOrdner1 As String
        lokal = "\"
        temp = "\temp"
        unc = "\\filehost.example\SGNetShare"
        uncOrdner1 = "\\filehost.example\SGNetShare\Ordner1"

        testbeschreibung = "Testbeschreibung"
        ' ***********************************************************
        ' 1. Create Directory
        sb.Append(" Normalbetrieb, korekte Parameter, Netzwerk funktioniert" & vbCrLf)

        ' CreateDirectory takes the parent path and the new name separately. Ordner1 and Ordner2
        ' are the source and target of the network-to-network copies later.
        testbeschreibung = "neuen Ordner anlegen"
        WL("Ordner1", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner1"))
        WL("Ordner2", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner2"))
        ' Repeats Ordner1 to record how CreateDirectory reports a folder that already exists.
        testbeschreibung = "neuen Ordner nochmal anlegen"
        WL("Ordner1", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner1"))

        testbeschreibung = "neuen Ordner mit Unterverzeichnis"
        ' The name may contain backslashes; the second call reuses the Ordner3 created by the
        ' first and adds only Sub2.
        WL("Ordner3 mit Sub1", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner3\Sub1"))
        WL("Ordner3 (existiert) mit Sub2 (existiert nicht)", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner3\Sub2"))

        testbeschreibung = "neuen Ordner mit mehreren Unterverzeichnis"
        ' Four nested levels in one call; the deletions below work on this chain.
        WL("Ordner4 mit Sub1-4", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner4\Sub1\Sub2\Sub3\Sub4"))

        ' ***********************************************************
        ' RemoveDirectoy
        testbeschreibung = "leeren Ordner löschen"
        ' Sub1 and Sub2 of Ordner3 are empty, so this pair compares the non-recursive and
        ' recursive flag on an empty folder.
        WL("Sub1 in Ordner3 - nicht rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner3\Sub1", False))
        WL("Sub2 in Ordner3 - rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner3\Sub2", True))

        testbeschreibung = "Ordner mit Unterverzeichnis löschen"
        ' Sub3 still contains Sub4, which is the case tried non-recursively here; the recursive
        ' call on Sub1 targets the whole chain below Ordner4.
        WL("Sub3 in Ordner4 - nicht rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4\Sub1\Sub2\Sub3", False))
        WL("Sub1 in Ordner4 - rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4\Sub1", True))

        testbeschreibung = "für nächsten Test Datei in Ordner kopieren"
        ' Puts x.txt into Ordner4 so the next pair deletes a folder holding a normal file; Ordner4
        ' is then created again for the read-only case.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare\Ordner4", False))

        testbeschreibung = "Ordner mit normaler Datei löschen"
        WL("Ordner4 - nicht rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4", False))
        WL("Ordner4 - rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4", True))

        testbeschreibung = "für nächsten Test nochmal Ordner4 anlegen"
        WL("Ordner4", testbeschreibung, RemoteFileSystem.FileOp.CreateDirectory("\\filehost.example\SGNetShare\", "Ordner4"))
        testbeschreibung = "für nächsten Test schreibgeschützte Datei in Ordner kopieren"
        ' w.bin is the file the test descriptions treat as read-only; copying it into the fresh
        ' Ordner4 sets up deleting a folder that holds such a file.
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare\Ordner4", False))

        testbeschreibung = "Ordner mit schreibgeschützter Datei löschen"
        WL("Ordner4 - nicht rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4", False))
        WL("Ordner4 - rekursiv", testbeschreibung, RemoteFileSystem.FileOp.DeleteDirectory("\\filehost.example\SGNetShare\Ordner4", True))

        ' Checks the connection again between test groups; the result is discarded.
        status.GetStatus()

        ' ***********************************************************
        ' Copy Overwrite false
        testbeschreibung = "normales Kopieren nach Ordner1"
        ' Fills Ordner1 with all four files; the network-to-network and network-to-device copies
        ' and the later moves read from there.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare\Ordner1", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare\Ordner1", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\s.bin", "\\filehost.example\SGNetShare\Ordner1", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare\Ordner1", False))

        testbeschreibung = "normales Kopieren"
        ' This round and the next one are identical, so the second meets the files the first
        ' created and records Copy's result for an existing target without overwrite.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\s.bin", "\\filehost.example\SGNetShare", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare", False))

        testbeschreibung = "normales Kopieren, Datei bereits vorhanden"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\s.bin", "\\filehost.example\SGNetShare", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare", False))

        ' *****************************************************
        ' COPY Overwrite true
        testbeschreibung = "normales Kopieren, Datei bereits vorhanden, mit Überschreiben"
        ' The same copies with overwrite set; the read-only w.bin already at the target is part of
        ' what this round records.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare", True))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare", True))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\s.bin", "\\filehost.example\SGNetShare", True))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare", True))

        testbeschreibung = "normales Kopieren von Ordner1 nach Ordner2"
        ' Network-to-network copies read the Ordner1 files placed above, in three rounds: plain,
        ' onto existing files, then with overwrite.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\\filehost.example\SGNetShare\Ordner2", False))

        testbeschreibung = "normales Kopieren von Ordner1 nach Ordner2, Datei bereits vorhanden"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\\filehost.example\SGNetShare\Ordner2", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\\filehost.example\SGNetShare\Ordner2", False))

        testbeschreibung = "normales Kopieren von Ordner1 nach Ordner2, Datei bereits vorhanden, mit Überschreiben"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\\filehost.example\SGNetShare\Ordner2", True))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\\filehost.example\SGNetShare\Ordner2", True))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\\filehost.example\SGNetShare\Ordner2", True))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\\filehost.example\SGNetShare\Ordner2", True))

        testbeschreibung = "normales Kopieren von Ordner1 nach PDA"
        ' Network-to-device copies into the local \temp folder follow the same three rounds.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\temp", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\temp", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\temp", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\temp", False))

        testbeschreibung = "normales Kopieren von Ordner1 nach PDA, Datei bereits vorhanden"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\temp", False))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\temp", False))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\temp", False))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\temp", False))

        testbeschreibung = "normales Kopieren von Ordner1 nach PDA, Datei bereits vorhanden, mit Überschreiben"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\x.txt", "\temp", True))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\y.txt", "\temp", True))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\s.bin", "\temp", True))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Copy("\\filehost.example\SGNetShare\Ordner1\w.bin", "\temp", True))

        testbeschreibung = "kopieren mit Umbenennen"
        ' The target is a full file name rather than a folder, which is the copy-with-rename case;
        ' it is repeated plain, onto the existing z.txt, and with overwrite.
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare\z.txt", False))
        testbeschreibung = "kopieren mit Umbenennen - Datei vorhanden"
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare\z.txt", False))
        testbeschreibung = "kopieren mit Umbenennen - Datei vorhanden, mit Überschreiben "
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare\z.txt", True))

        status.GetStatus()

        testbeschreibung = "löschen"
        ' Removes the four files from the share root so the moves below have a free target.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Delete("\\filehost.example\SGNetShare\x.txt"))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Delete("\\filehost.example\SGNetShare\y.txt"))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Delete("\\filehost.example\SGNetShare\s.bin"))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Delete("\\filehost.example\SGNetShare\w.bin"))

        ' MoveFile
        testbeschreibung = "verschieben - von PDA auf Netzwerk"
        ' The files travel from the device to the share root, then into Ordner1, then back to the
        ' device root; each round takes its source from where the previous round put it.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Move("\x.txt", "\\filehost.example\SGNetShare"))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Move("\y.txt", "\\filehost.example\SGNetShare"))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Move("\s.bin", "\\filehost.example\SGNetShare"))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Move("\w.bin", "\\filehost.example\SGNetShare"))

        testbeschreibung = "verschieben - auf Netzwerk"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\x.txt", "\\filehost.example\SGNetShare\Ordner1"))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\y.txt", "\\filehost.example\SGNetShare\Ordner1"))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\s.bin", "\\filehost.example\SGNetShare\Ordner1"))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\w.bin", "\\filehost.example\SGNetShare\Ordner1"))


        testbeschreibung = "verschieben - von Netzwerk auf PDA"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\Ordner1\x.txt", "\"))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\Ordner1\y.txt", "\"))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\Ordner1\s.bin", "\"))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Move("\\filehost.example\SGNetShare\Ordner1\w.bin", "\"))

        ' These copies are not recorded; they put the four files back at the share root for the
        ' rename step.
        FileOp.Copy("\x.txt", "\\filehost.example\SGNetShare", True)
        FileOp.Copy("\y.txt", "\\filehost.example\SGNetShare", True)
        FileOp.Copy("\s.bin", "\\filehost.example\SGNetShare", True)
        FileOp.Copy("\w.bin", "\\filehost.example\SGNetShare", True)

        ' RenameFile
        testbeschreibung = "Dateien umbenennen"
        ' Rename takes the full old path and only the new file name; newx.txt is what the second
        ' Exists check looks for.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Rename("\\filehost.example\SGNetShare\x.txt", "newx.txt"))
        WL(y, testbeschreibung, RemoteFileSystem.FileOp.Rename("\\filehost.example\SGNetShare\y.txt", "newy.txt"))
        WL(s, testbeschreibung, RemoteFileSystem.FileOp.Rename("\\filehost.example\SGNetShare\s.bin", "news.bin"))
        WL(w, testbeschreibung, RemoteFileSystem.FileOp.Rename("\\filehost.example\SGNetShare\w.bin", "neww.bin"))

        ' Exists
        testbeschreibung = "Exists, Datei nicht vorhanden"
        ' x.txt was renamed above, so the first check covers a missing file and the second covers
        ' the renamed newx.txt.
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Exists("\\filehost.example\SGNetShare\x.txt"))
        testbeschreibung = "Exists, Datei vorhanden"
        WL(x, testbeschreibung, RemoteFileSystem.FileOp.Exists("\\filehost.example\SGNetShare\newx.txt"))
        ' FileMode.Create replaces any earlier \result.txt; this writer uses StreamWriter's UTF-8
        ' default, while WorstCases writes UTF-16.
        Dim FS As FileStream = New FileStream("\result.txt", FileMode.Create)
        Dim SW As StreamWriter = New StreamWriter(FS)
        SW.Write(sb.ToString)
        ' Closing the StreamWriter also closes the underlying FileStream.
        SW.Close()

    End Sub

    ''' <summary>
    ''' Lists the share root with GetDirInfo and formats each list with GetDirInfoString using the
    ''' same flags, appending the text to sb; unlike the other tests it writes no file. An
    ''' ErrObjException from either call skips the remaining listings, and its code and message are
    ''' appended instead.
    ''' </summary>
    Public Shared Sub TestGetDir()

        Dim EO As ErrObj
        ' ************************************************
        ' Get Directories alle Verzeichnisse ermitteln
        Dim status As New NetworkStatus("filehost.example", "demoaccount", "PASSWORD_PLACEHOLDER")
        ' The status result is not checked before the listings start.
        EO = status.GetStatus()

        Dim sLocalDir As String = "\\filehost.example\SGNetShare\"
        Dim sDirInfo As String
        Dim DirList() As System.IO.FileSystemInfo
        Try
            ' An empty filter string is passed for the unfiltered listings; the flags select
            ' directories or files, and GetDirInfoString receives the same flags as GetDirInfo.
            DirList = FileOp.GetDirInfo(sLocalDir, "", FileOp.GetDirFlags.gfDirectories)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfDirectories)
            sb.Append("alle Verzeichnisse ermitteln " & vbCrLf & sDirInfo & vbCrLf)

            ' bestimmte Verzeichnisse ermitteln
            DirList = FileOp.GetDirInfo(sLocalDir, "Ord*", FileOp.GetDirFlags.gfDirectories)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfDirectories)

            sb.Append("bestimmte Verzeichnisse ermitteln " & vbCrLf & sDirInfo & vbCrLf)


            ' Alle Dateien ermitteln
            DirList = FileOp.GetDirInfo(sLocalDir, "", FileOp.GetDirFlags.gfFiles)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfFiles)
            sb.Append("alle Dateien ermitteln " & vbCrLf & sDirInfo & vbCrLf)

            DirList = FileOp.GetDirInfo(sLocalDir, "*.txt", FileOp.GetDirFlags.gfFiles)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfFiles)
            sb.Append("alle Dateien eines Typs ermitteln " & vbCrLf & sDirInfo & vbCrLf)


            ' bestimmte Dateien ermitteln
            DirList = FileOp.GetDirInfo(sLocalDir, "new*.*", FileOp.GetDirFlags.gfFiles)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfFiles)

            sb.Append("alle Dateien, die mit einer bestimmten Buchstabenkombination anfangen ermitteln (Filter: new*.*)" & vbCrLf & sDirInfo & vbCrLf)


            ' bestimmte Dateien ermitteln
            DirList = FileOp.GetDirInfo(sLocalDir, "new*.*", FileOp.GetDirFlags.gfFiles Or FileOp.GetDirFlags.gfFileAttributes Or FileOp.GetDirFlags.gfFileAttrReadOnly Or FileOp.GetDirFlags.gfCreationTime)
            sDirInfo = FileOp.GetDirInfoString(DirList, FileOp.GetDirFlags.gfFiles Or FileOp.GetDirFlags.gfFileAttributes Or FileOp.GetDirFlags.gfFileAttrReadOnly Or FileOp.GetDirFlags.gfCreationTime)

            sb.Append("bestimmte Dateien (Filter: new*.*) +  Zusatzinfos" & vbCrLf & sDirInfo & vbCrLf)

        Catch ex As ErrObjException
            sb.Append("Test abgebrochen wegen Fehler: " & ex.errObj.Err & "  " & ex.errObj.ErrMsg)
        End Try

        sDirInfo = sb.ToString

    End Sub
    ''' <summary>
    ''' Interactive test. Each MsgBox pauses so the tester can deactivate and later activate AP as
    ''' the messages request while a copy or move runs. After reconnecting, the partial file on the
    ''' share is deleted. The cases are an interrupted copy in both directions, an interrupted
    ''' overwrite and an interrupted move.
    ''' </summary>
    Public Shared Sub WorstCases()

        Dim EO As ErrObj
        Dim status As New NetworkStatus("filehost.example", "demoaccount", "PASSWORD_PLACEHOLDER")
        EO = status.GetStatus()
        ' x carries the leading backslash, so it serves as the local source path and, appended to
        ' the share path without a separator, as the remote file path.
        Dim x As String = "\x.txt"

        ' ********************************************************************
        ' Kopieren unterbrechen
        MsgBox("Kopieren starten")
        ' The copy starts only once the message box is dismissed, so the connection can be cut
        ' while it runs.
        WL(x, "Kopieren unterbrechen: AP deakt.", FileOp.Copy(x, "\\filehost.example\SGNetShare\", False))
        MsgBox("und zurück ")
        ' Copies back from the share into \temp with overwrite, the reverse direction of the same
        ' interruption.
        WL(x, "Kopieren unterbrechen: AP deakt.", FileOp.Copy("\\filehost.example\SGNetShare\x.txt", "\temp", True))
        MsgBox("Jetzt AP aktivieren")

        ' Re-checks the connection after AP is active again and before the cleanup delete.
        EO = status.GetStatus

        WL(x, "Löschen der nicht vollständigen Datei", FileOp.Delete("\\filehost.example\SGNetShare" & x))

        ' ********************************************************************
        ' Kopieren mit Überschreiben unterbrechen
        MsgBox("Testvorbereitung: Die Datei wird kopiert")
        ' Preparation: this copy is not recorded and makes sure the target exists, so the next
        ' copy interrupts an overwrite.
        EO = FileOp.Copy(x, "\\filehost.example\SGNetShare\", True)

        MsgBox("Kopieren starten")
        WL(x, "Kopieren mit Überschreiben unterbrechen: AP deakt.", FileOp.Copy(x, "\\filehost.example\SGNetShare\", True))
        MsgBox("Jetzt AP aktivieren")
        EO = status.GetStatus()
        WL(x, "Löschen der nicht vollständigen Datei", FileOp.Delete("\\filehost.example\SGNetShare" & x))

        ' ********************************************************************
        ' Verschieben unterbrechen
        MsgBox("Verschieben starten")
        ' Moves the local x.txt; whatever reached the share is deleted afterwards.
        WL(x, "Verschieben unterbrechen: AP deakt.", FileOp.Move(x, "\\filehost.example\SGNetShare\"))
        MsgBox("Jetzt AP aktivieren")
        EO = status.GetStatus()
        WL(x, "Löschen der nicht vollständigen Datei", FileOp.Delete("\\filehost.example\SGNetShare" & x))

        Dim FS As FileStream = New FileStream("\result.txt", FileMode.Create)
        ' Encoding.Unicode writes UTF-16 little-endian.
        Dim SW As StreamWriter = New StreamWriter(FS, System.Text.Encoding.Unicode)

        SW.Write(sb.ToString)
        SW.Close()
    End Sub
    ''' <summary>
    ''' Feeds dir command lines through ParseCmdLine, so each call first runs the registry-based
    ''' status check and then writes its listing to the named file under \temp. The returned ErrObj
    ''' of each call is discarded.
    ''' </summary>
    Public Shared Function TestRDT()
        ' Verschiedene Dir-Abfragen mit verschiedenen Filtern und Flags

        Dim sServerPath As String
        Dim testname As String

        sServerPath = "\\filehost.example\SGNetShare\viel"

        ' Only the second assignment is in effect, so the first group's output files are named
        ' with B; C is used for the second group.
        testname = "A"
        testname = "B"

        '    // show that the default is for the name to remain empty (". = path only)
        '    // or redundant if there is more than one file returned.
        ParseCmdLine("dir;" & sServerPath & ";*.txt;;\temp\dir" & testname & "1.txt")

        '    // show the flags are being processed properly
        ParseCmdLine("dir;" & sServerPath & ";*.txt;f;\temp\dir" & testname & "2a.txt")
        ParseCmdLine("dir;" & sServerPath & ";*.txt;d;\temp\dir" & testname & "2b.txt")

        '    // verify modifiers work (D and S adn show all)
        ParseCmdLine("dir;" & sServerPath & ";*.txt;fs;\temp\dir" & testname & "3a.txt")

        ' The flag letters are tested independently, so order does not matter. For example, "fsa"
        ' sets gfFiles, gfFileAttributes and gfAll together.
        ParseCmdLine("dir;" & sServerPath & ";*.txt;fsa;\temp\dir" & testname & "4a.txt")

        ParseCmdLine("dir;" & sServerPath & ";*.txt;fsac;\temp\dir" & testname & "5a.txt")

        ' These flag sets lack f, leaving the selection to s, a and c alone.
        ParseCmdLine("dir;" & sServerPath & ";*.txt;sac;\temp\dir" & testname & "6.txt")
        ParseCmdLine("dir;" & sServerPath & ";*.txt;fac;\temp\dir" & testname & "7a.txt")
        ParseCmdLine("dir;" & sServerPath & ";*.txt;fsc;\temp\dir" & testname & "8a.txt")

        ParseCmdLine("dir;" & sServerPath & ";*.txt;sa;\temp\dir" & testname & "9.txt")

        testname = "C"
        sServerPath = "\\filehost.example\SGNetShare"
        ' Second group: entries beginning with O at the share root, with the same flag
        ' combinations applied to d instead of f.
        ParseCmdLine("dir;" & sServerPath & ";O*;;\temp\dir" & testname & "1.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;f;\temp\dir" & testname & "2a.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;d;\temp\dir" & testname & "2b.txt")

        '    '   // verify modifiers work (D and S adn show all)
        ParseCmdLine("dir;" & sServerPath & ";O*;ds;\temp\dir" & testname & "3b.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;dsa;\temp\dir" & testname & "4b.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;dsac;\temp\dir" & testname & "5b.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;sac;\temp\dir" & testname & "6.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;dac;\temp\dir" & testname & "7b.txt")
        ParseCmdLine("dir;" & sServerPath & ";O*;dsc;\temp\dir" & testname & "8b.txt")

        ParseCmdLine("dir;" & sServerPath & ";O*;sa;\temp\dir" & testname & "9.txt")

    End Function

    ''' <summary>
    ''' An empty command line only produces the version message and writes nothing to the registry.
    ''' Any other line runs one command and always ends in WriteErrObj2Reg, so its outcome is stored
    ''' under the RDT key.
    ''' </summary>
    Public Shared Sub main()

        Dim strCmd As String

        Dim pCmdLine As IntPtr = GetCommandLine()
        ' GetCommandLine returns a pointer to a UTF-16 string owned by the system; PtrToStringUni
        ' copies it into a managed string.
        strCmd = PtrToStringUni(pCmdLine)
        If (strCmd = "") Then
            ' wenn kein Parameter angegeben wird, alle typen und Versionen aus dem Assembly holen
            ' und anzeigen
            Dim net As Network = New Network()
            ' Takes the name and version of the assembly that defines Network, reported separately
            ' from this executable's own version.
            Dim typname As AssemblyName = net.GetType().Assembly.GetName()
            Dim myAsmName As AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
            MsgBox(typname.Name & vbCrLf & "    Version: " & typname.Version.ToString() & vbCrLf & _
            "RDT.exe " & vbCrLf & "    Version: " & myAsmName.Version.ToString())
        Else

            ' StartZeit holen und Parametrisierte Funktion aufrufen
            Dim EO As ErrObj
            RDT.startTime = Now()
            ' The whole line is passed as one string of the form command;arg1;arg2...
            EO = ParseCmdLine(strCmd)

            ' Rückgabewert in Registry eintragen
            WriteErrObj2Reg(EO)
        End If

    End Sub

    ''' <summary>
    ''' Parsed die Kommandozeile und ruft die richtige Copy-Move... Funktion auf
    ''' </summary>
    ''' <param name="CmdLine"></param>
    Private Shared Function ParseCmdLine(ByVal CmdLine As String) As ErrObj

        ' Netzwerkstatus prüfen
        Dim errStatus As ErrObj = GetStatus()
        ' Every command, including an unsupported one, first needs a successful authentication; a
        ' nonzero code is returned unchanged and nothing else runs.
        If Not errStatus.Err = 0 Then
            ParseCmdLine = errStatus
            Exit Function
        End If

        ' Wenn irgendwie eins der Trennzeichen am Rand steht, dann entfernen, damits paßt
        If CmdLine.StartsWith(";") Then CmdLine = CmdLine.Substring(1)
        ' Only one leading and one trailing semicolon are removed. For example, ";copy;a;b;"
        ' becomes "copy;a;b", but ";;copy" still leaves an empty first token.
        If CmdLine.EndsWith(";") Then CmdLine = CmdLine.Substring(0, CmdLine.Length - 1)

        ' Splits on every semicolon with no quoting, so paths cannot contain ';'. Only the command
        ' token is lower-cased; paths keep their case.
        Dim Works As String() = CmdLine.Split(";"c)
        Works(0) = Works(0).ToLower()

        ' Returns the authentication result computed above.
        If Works(0) = "status" Then ' Status wird sowieso immer gemacht bei cmdlineaufruf aber egal
            Return errStatus
        End If

        ' alles was nur als Quelle & Ziel vorhanden sein MUSS
        If Works.Length > 1 AndAlso Not Works(1) = "" Then
            ' exists, delete and rd need only a non-empty path in the second token; a missing or
            ' empty path falls through to the final invalid-parameter error.
            If Works(0) = "exists" Then
                Return FileOp.Exists(Works(1))
            ElseIf Works(0) = "delete" Then
                Return FileOp.Delete(Works(1))
            ElseIf Works(0) = "rd" Then
                Dim blnRecursive As Boolean
                ' Recursion is on only when the third token equals "true" in any case, as in
                ' "rd;\\srv\share\Ordner4;TRUE"; any other value, or none, means non-recursive.
                If Works.Length > 2 AndAlso Works(2).ToLower = "true" Then blnRecursive = True Else blnRecursive = False
                Return FileOp.DeleteDirectory(Works(1), blnRecursive)
            End If
        End If

        ' alles was als Quelle, und ziel vorhanden sein muß
        If Works.Length > 2 AndAlso Not Works(1) = "" AndAlso Not Works(2) = "" Then
            ' move, rename and md need two non-empty tokens; for md they are the parent path and
            ' the new folder name, as CreateDirectory expects.
            If Works(0) = "move" Then
                Return FileOp.Move(Works(1), Works(2))
            ElseIf Works(0) = "rename" Then
                Return FileOp.Rename(Works(1), Works(2))
            ElseIf Works(0) = "md" Then
                Return FileOp.CreateDirectory(Works(1), Works(2))
            End If
        End If

        ' copy braucht nen extra Token, deshalb wirds halt alleine verarbeitet
        If Works(0) = "copy" AndAlso Works.Length > 2 AndAlso Not Works(1) = "" AndAlso Not Works(2) = "" Then
            ' Overwrite follows the same rule as rd: only a fourth token equal to "true", ignoring
            ' case, enables it, so "copy;\x.txt;\\srv\share" copies without overwrite.
            Dim blnOverwrite As Boolean
            If Works.Length > 3 AndAlso Works(3).ToLower = "true" Then blnOverwrite = True Else blnOverwrite = False
            Return FileOp.Copy(Works(1), Works(2), blnOverwrite)
        ElseIf Works(0) = "dir" AndAlso Works.Length > 1 AndAlso Not Works(1) = "" Then
            ' dir braucht noch mehr tokens
            Dim dir, filter, outfile As String
            Dim flags As FileOp.GetDirFlags
            ' unbedingt
            dir = Works(1)
            ' optional
            If Works.Length > 2 Then filter = Works(2)

            ' convert the flags to the "real" int constant
            If Works.Length > 3 AndAlso Not Works(3) = "" Then
                Dim dirflag As String = Works(3)
                ' Each letter is searched case-sensitively anywhere in the field, and unknown
                ' letters are ignored. For example, "fsc" gives gfFiles Or gfFileAttributes Or
                ' gfCreationTime, while "F" adds nothing and leaves flags at zero.
                If dirflag.IndexOf("f") > -1 Then flags = flags Or FileOp.GetDirFlags.gfFiles
                If dirflag.IndexOf("d") > -1 Then flags = flags Or FileOp.GetDirFlags.gfDirectories
                If dirflag.IndexOf("s") > -1 Then flags = flags Or FileOp.GetDirFlags.gfFileAttributes
                If dirflag.IndexOf("a") > -1 Then flags = flags Or FileOp.GetDirFlags.gfAll
                If dirflag.IndexOf("c") > -1 Then flags = flags Or FileOp.GetDirFlags.gfCreationTime
                dirflag = Nothing
            Else
                ' An absent or empty flag field lists both files and directories.
                flags = FileOp.GetDirFlags.gfFiles Or FileOp.GetDirFlags.gfDirectories
            End If

            ' outfile defaultmäßig im Programmverzeichnis
            If Works.Length > 4 AndAlso Not Works(4) = "" Then
                outfile = Works(4)
            Else
                ' The default output is "\dir.txt" in the directory of the executing assembly's file.
                outfile = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\dir.txt"
            End If

            Dim DirList() As System.IO.FileSystemInfo
            ' execute the command
            Dim sDirInfos As String
            Try
                ' Both calls report failure by throwing ErrObjException; its ErrObj becomes the
                ' command result, and no output file is written.
                DirList = FileOp.GetDirInfo(dir, filter, flags)
                sDirInfos = FileOp.GetDirInfoString(DirList, flags)
            Catch ex As ErrObjException
                ParseCmdLine = ex.errObj
                Exit Function
            End Try
            ' output file
            Try
                ' FileMode.Create replaces an existing output file. On any failure the file is
                ' closed, the exception text is dropped and only the output path is reported, with
                ' code LocalFileSystem.
                Using FS As FileStream = New FileStream(outfile, FileMode.Create)
                    Dim SW As StreamWriter = New StreamWriter(FS)
                    SW.Write(sDirInfos)
                    SW.Close()
                End Using
            Catch ex As Exception
                ParseCmdLine = New ErrObj(ErrCodes.LocalFileSystem, "Fehler beim Schreiben der Ausgabedatei " & outfile)
                Exit Function
            End Try
            ' NoError is returned only after the listing has been written.
            ParseCmdLine = New ErrObj(ErrCodes.NoError)
        Else ' keine der Funktionen
            ' Reached for an unknown command, and also for a known command whose required tokens
            ' are missing or empty, such as "move;\a.txt" with no target.
            ParseCmdLine = New ErrObj(ErrCodes.RDT_InvalidParam, "Funktion von RDT.exe nicht unterstützt oder unvollständige Parameterliste")
        End If
    End Function


    ''' <summary>
    ''' Netzwerkstatus zum Share ermitteln über Objekt Network
    ''' </summary>
    Private Shared Function GetStatus() As ErrObj
        ' Authenticates on the share using what GetAuthFromRegistry returns for RegistryKey. An
        ' ArgumentException becomes InvalidParameter without a message, any other exception
        ' becomes InternalError with its message, and an authentication failure comes back as the
        ' returned ErrObj.
        Try
            Dim auth As Network.Authentification = Network.GetAuthFromRegistry(RegistryKey)
            Return Network.AuthentificateOnShare(auth)
        Catch ex1 As ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex2 As Exception
            Return New ErrObj(ErrCodes.InternalError, ex2.Message)
        End Try
    End Function

    ''' <summary>
    ''' Schreibt das ErrObj in die Registry
    ''' </summary>
    ''' <param name="EO"></param>
    Private Shared Sub WriteErrObj2Reg(ByVal EO As ErrObj)
        ' Stores the result as RetVal, the DWORD error code, and ErrMsg, null-terminated UTF-16
        ' text. ErrMsg is written only after RetVal succeeded, and a failure at any step shows a
        ' message box instead of throwing.
        Dim hKey As Integer
        Dim lretval As Integer
        Dim SubKey As String

        '   Schlüssel öffnen
        SubKey = "\Software\IxveVik\GEHAMOBILE\RDT"
        ' The key is opened, not created, so it must already exist below HKEY_CURRENT_USER.
        lretval = RegOpenKeyEx(HKEY_CURRENT_USER, SubKey, 0, 0, hKey)

        ' No handle was obtained on failure, so the method returns without calling RegCloseKey.
        If (lretval <> 0) Then
            MsgBox("Der Registry-Schlüssel konnte nicht geöffnet werden: " & vbCrLf & SubKey, vbCritical + vbOKOnly, "Fehler")
            Exit Sub
        End If

        '   RetVal

        lretval = RegSetValueEx(hKey, "RetVal", 0, REG_DWORD, BitConverter.GetBytes(CInt(EO.Err)), 4)

        ' RetVal comes from BitConverter in machine byte order, matching REG_DWORD on
        ' little-endian devices; for example, Err 5 is stored as the bytes 05 00 00 00.
        If (lretval = 0) Then
            '   ErrMsg
            lretval = RegSetValueEx(hKey, "ErrMsg", 0, REG_SZ, System.Text.Encoding.Unicode.GetBytes(EO.ErrMsg & ControlChars.NullChar), System.Text.Encoding.Unicode.GetByteCount(EO.ErrMsg & ControlChars.NullChar))

            ' The ErrMsg size is its UTF-16 byte count with the terminating null; for example,
            ' "Fehler" gives 14 bytes.
            If (lretval = 0) Then
                ' Both writes succeeded; the handle is released here.
                lretval = RegCloseKey(hKey)
            Else
                ' The handle is also closed on each failure path, after the message box.
                MsgBox("Fehler beim Schreiben in die Registry: " & vbCrLf & "ErrMsg" & " = " & EO.ErrMsg, vbCritical, "Fehler")
                RegCloseKey(hKey)
            End If
        Else
            MsgBox("Fehler beim Schreiben in die Registry: " & vbCrLf & "RetVal" & " = " & EO.Err, vbCritical, "Fehler")
            RegCloseKey(hKey)
        End If

    End Sub

End Class
