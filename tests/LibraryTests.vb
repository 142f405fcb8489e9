Imports System.IO
Imports System.Threading
Imports RemoteDeviceTools
Imports RemoteDeviceTools.Networking
Imports RemoteDeviceTools.RemoteFileSystem

''' <summary>
''' RDT's own test routines, the library's share calls that RDT.exe does not make, and the rules
''' that FileOp and ErrObj follow.
''' </summary>
Public Class LibraryTests

    <Fact>
    Public Sub RdtTestRoutines_ReportOnTheirShareAndFiles()
        ' Collects only the root folders and files this test creates, so cleanup leaves anything
        ' that existed before.
        Dim made As New List(Of String)
        For Each folder As String In New String() {"/filehost.example", "/temp"}
            If Not Directory.Exists(folder) Then made.Add(folder)
        Next
        ' SGNetShare is not added to made; Finally removes it unconditionally.
        Directory.CreateDirectory("/filehost.example/SGNetShare")
        Directory.CreateDirectory("/temp")
        For Each name As String In New String() {"x.txt", "y.txt", "s.bin", "w.bin"}
            File.WriteAllText("/" & name, name)
            made.Add("/" & name)
        Next
        ' Finally resets this attribute to Normal before the file is deleted.
        File.SetAttributes("/w.bin", FileAttributes.ReadOnly)
        ' result.txt is written by TestComponent; listing it here makes cleanup remove it too.
        made.Add("/result.txt")
        Try
            ' sb is shared by both routines. It is cleared so that its content begins with this
            ' run's report and the slice taken below lines up.
            RDT.sb.Clear()
            RDT.TestComponent()
            Dim report As String = File.ReadAllText("/result.txt")
            ' TestGetDir appends its listing to sb after the report that TestComponent left there.
            RDT.TestGetDir()

            ' Each expected line is a test name followed by its result code between tabs: 145 for
            ' a non-recursive delete of a non-empty folder, 80 for a copy onto an existing file,
            ' and 2 for a missing file.
            For Each line As String In New String() {
                "Status: 0",
                "Test: neuen Ordner anlegen von Ordner1 Ergebnis: " & vbTab & "0" & vbTab,
                "Test: Ordner mit normaler Datei löschen von Ordner4 - nicht rekursiv Ergebnis: " & vbTab & "145" & vbTab,
                "Test: normales Kopieren, Datei bereits vorhanden von x.txt Ergebnis: " & vbTab & "80" & vbTab,
                "Test: Exists, Datei nicht vorhanden von x.txt Ergebnis: " & vbTab & "2" & vbTab,
                "Test: Exists, Datei vorhanden von x.txt Ergebnis: " & vbTab & "0" & vbTab}
                Assert.Contains(line, report)
            Next
            ' Relies on sb starting with exactly the report text, so whatever follows is
            ' TestGetDir's output.
            Dim listing As String = RDT.sb.ToString().Substring(report.Length)
            ' Cuts out the section between the two headings. Its first line is the heading itself,
            ' which Skip(1) drops below.
            Dim folders As String = listing.Substring(listing.IndexOf("bestimmte Verzeichnisse ermitteln"))
            folders = folders.Substring(0, folders.IndexOf("alle Dateien ermitteln"))
            ' Takes the first tab-separated column of each line and sorts it, so the order in
            ' which the folders are listed does not matter.
            Assert.Equal(New String() {"Ordner1", "Ordner2", "Ordner3"}, folders.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(l) l.Split(ControlChars.Tab)(0)).OrderBy(Function(n) n))
            ' The filtered listing shows the file name followed by three empty columns and CRLF.
            Assert.Contains("(Filter: new*.*)" & vbCrLf & "news.bin" & vbTab & vbTab & vbTab & vbCrLf, listing)
            Assert.DoesNotContain("Test abgebrochen", listing)
        Finally
            ' Removed even when its parent existed before the test, because only parents this test
            ' created are in made.
            Directory.Delete("/filehost.example/SGNetShare", True)
            For Each item As String In made
                ' Entries in made may be folders or files, so both kinds are checked.
                If Directory.Exists(item) Then Directory.Delete(item, True)
                If File.Exists(item) Then
                    ' Needed for the read-only w.bin before it can be deleted.
                    File.SetAttributes(item, FileAttributes.Normal)
                    File.Delete(item)
                End If
            Next
        End Try
    End Sub

    <Fact>
    Public Sub NetworkStatus_ChecksTheServerAndItsPaths()
        Using dev As New Device(False)
            Dim status As New NetworkStatus("tmp", "demo", "secret")
            Assert.Equal(ErrCodes.NoError, status.GetStatus().Err)
            Assert.Equal(ErrCodes.NoError, status.PathReachable("rdt-share-" & dev.Id).Err)
            ' A missing path on a reachable server gives BadNetName, while an unknown server gives
            ' BadNetPath.
            Assert.Equal(ErrCodes.BadNetName, status.PathReachable("\missing-" & dev.Id).Err)
            Assert.Equal(ErrCodes.BadNetPath, New NetworkStatus("nohost-" & dev.Id, "demo", "secret").GetStatus().Err)
        End Using
    End Sub

    <Fact>
    Public Sub WatchStatus_RaisesStatusChangedWhenTheShareGoesAway()
        Using dev As New Device(False)
            ' Substring(2) drops the two leading backslashes, leaving "tmp\rdt-share-ID" as the
            ' server plus path.
            Dim status As New NetworkStatus(dev.ShareUnc.Substring(2), "demo", "secret")
            ' A 50 ms poll interval keeps the waits below short.
            status.PollIntervall = 50
            Dim changes As New List(Of Integer())
            ' The handler can run on the watcher's thread, hence the lock around the list.
            AddHandler status.StatusChanged, Sub(last As ErrObj, current As ErrObj)
                                                 SyncLock changes
                                                     changes.Add(New Integer() {last.Err, current.Err})
                                                 End SyncLock
                                             End Sub
            status.StartWatchStatus()
            ' Lets several polls see the share present, so NoError is the last status before the
            ' share goes.
            Thread.Sleep(300)
            Directory.Delete(dev.Share)
            ' Waits up to 100 × 50 ms = 5 s for the first change.
            For i As Integer = 1 To 100
                If changes.Count > 0 Then Exit For
                Thread.Sleep(50)
            Next
            status.EndWatchStatus()
            ' Assert.Single fails on zero changes or on more than one; the single change must go
            ' from NoError to BadNetName.
            Assert.Equal(New Integer() {ErrCodes.NoError, ErrCodes.BadNetName}, Assert.Single(changes))

            ' Watching starts again after it ended.
            Directory.CreateDirectory(dev.Share)
            ' Checks that StartWatchStatus works again after EndWatchStatus.
            status.StartWatchStatus()
            status.EndWatchStatus()
        End Using
    End Sub

    <Fact>
    Public Sub Authentificate_OnServerAndShare_InBothForms()
        Using dev As New Device()
            ' Reads the stub's key, whose Path value the Device constructor set to this test's
            ' share.
            Dim auth As Network.Authentification = Network.GetAuthFromRegistry(Device.RdtKey)
            Assert.Equal(New String() {"tmp", dev.ShareUnc, "demo", "demo"}, New String() {auth.Servername, auth.Path, auth.Username, auth.Password})

            Assert.Equal(ErrCodes.NoError, Network.AuthentificateOnServer(auth).Err)
            ' The string form takes the username, password and server, in that order.
            Assert.Equal(ErrCodes.NoError, Network.AuthentificateOnServer("demo", "demo", "tmp").Err)
            Assert.Equal(ErrCodes.NoError, Network.AuthentificateOnShare(auth).Err)
            ' The share form takes the share path without its leading backslashes.
            Assert.Equal(ErrCodes.NoError, Network.AuthentificateOnShare("demo", "demo", dev.ShareUnc.Substring(2)).Err)
            Directory.Delete(dev.Share)
            ' Once the folder is gone, share authentication reports BadNetName.
            Assert.Equal(ErrCodes.BadNetName, Network.AuthentificateOnShare(auth).Err)
        End Using
    End Sub

    <Fact>
    Public Sub GetAuthFromRegistry_FailsWhenAValueIsMissing()
        Using dev As New Device()
            ' Removing any single value should make the call throw instead of returning partial
            ' credentials.
            File.Delete(dev.Key("Pwd"))
            Dim ex As ErrObjException = Assert.Throws(Of ErrObjException)(Function() Network.GetAuthFromRegistry(Device.RdtKey))
            ' The library reports UnspecifiedError here, while RDT.exe reports the same case as
            ' InternalError.
            Assert.Equal(ErrCodes.UnspecifiedError, ex.errObj.Err)
            Assert.StartsWith("Es konnten nicht alle Anmeldeinformationen", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub FileOp_ErrorPaths()
        Using dev As New Device(False)
            Dim share As String = dev.ShareUnc
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "a")
            File.WriteAllText(Path.Combine(dev.Share, "b.txt"), "b")
            Directory.CreateDirectory(Path.Combine(dev.Share, "full", "sub"))

            ' An existing target without overwrite.
            Assert.Equal(ErrCodes.FileExists, FileOp.Copy(share & "\a.txt", share & "\b.txt", False).Err)
            Assert.Equal(ErrCodes.FileExists, FileOp.Move(share & "\a.txt", share & "\b.txt").Err)
            Assert.Equal(ErrCodes.FileExists, FileOp.Rename(share & "\a.txt", "b.txt").Err)
            ' None of the three refused operations may have changed the target's content.
            Assert.Equal("b", File.ReadAllText(Path.Combine(dev.Share, "b.txt")))

            ' A missing file beside a missing folder.
            For Each op As Func(Of String, ErrObj) In New Func(Of String, ErrObj)() {
                    AddressOf FileOp.Exists, AddressOf FileOp.Delete,
                    Function(p) FileOp.Copy(p, share, True), Function(p) FileOp.Rename(p, "c.txt")}
                ' For every operation, a missing file in an existing folder gives FileNotFound.
                ' Copy's target is the share folder with overwrite on, so only the source decides
                ' the result.
                Assert.Equal(ErrCodes.FileNotFound, op(share & "\c.txt").Err)
                ' A missing folder on the way to the file gives PathNotFound instead.
                Assert.Equal(ErrCodes.PathNotFound, op(share & "\none\c.txt").Err)
            Next

            ' rd of a non-empty folder, and of a missing one.
            Assert.Equal(ErrCodes.DirNotEmpty, FileOp.DeleteDirectory(share & "\full", False).Err)
            ' A refused non-recursive delete leaves the whole tree in place.
            Assert.True(Directory.Exists(Path.Combine(dev.Share, "full", "sub")))
            ' Asking for a recursive delete does not turn a missing folder into success.
            Assert.Equal(ErrCodes.PathNotFound, FileOp.DeleteDirectory(share & "\none", True).Err)

            ' rename to a name with a backslash or without a dot.
            Assert.Equal(ErrCodes.InvalidParameter, FileOp.Rename(share & "\a.txt", "sub\c.txt").Err)
            Assert.Equal(ErrCodes.InvalidParameter, FileOp.Rename(share & "\a.txt", "c").Err)

            ' md with an empty name, and below a missing parent.
            Assert.Equal(ErrCodes.InvalidParameter, FileOp.CreateDirectory(share, "").Err)
            ' "\\" is refused just like an empty name.
            Assert.Equal(ErrCodes.InvalidParameter, FileOp.CreateDirectory(share, "\\").Err)
            ' Parents are not created: a name below a missing parent gives PathNotFound.
            Assert.Equal(ErrCodes.PathNotFound, FileOp.CreateDirectory(share & "\none", "x").Err)
            ' Creating a folder that already exists is not an error.
            Assert.Equal(ErrCodes.NoError, FileOp.CreateDirectory(share, "full\sub").Err)
            ' Only a.txt and b.txt remain, so none of the failed calls left a file behind.
            Assert.Equal(New String() {"a.txt", "b.txt"}, Directory.GetFiles(dev.Share).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetDirInfo_FilterAndFlagRules()
        Using dev As New Device(False)
            Dim share As String = dev.ShareUnc
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "abc")
            File.WriteAllText(Path.Combine(dev.Share, "Ob.bin"), "b")
            Directory.CreateDirectory(Path.Combine(dev.Share, "Ordner1"))
            Directory.CreateDirectory(Path.Combine(dev.Share, "x.dir"))
            ' Folders sort before files because False orders before True. Names then sort
            ' ordinally, so capitals come first: Ordner1, x.dir, Ob.bin, a.txt.
            Dim names As Func(Of String, FileOp.GetDirFlags, String) =
                Function(filter, flags) String.Join(",", FileOp.GetDirInfo(share, filter, flags).OrderBy(Function(i) TypeOf i Is FileInfo).ThenBy(Function(i) i.Name, StringComparer.Ordinal).Select(Function(i) i.Name))

            ' No file or folder flag lists both.
            Assert.Equal("Ordner1,x.dir,Ob.bin,a.txt", names(Nothing, FileOp.GetDirFlags.Size))
            ' A filter with a dot selects files and leaves the folders unfiltered.
            Assert.Equal("Ordner1,x.dir,a.txt", names("*.txt", 0))
            ' A filter without a dot selects folders and leaves the files unfiltered.
            Assert.Equal("Ordner1,Ob.bin,a.txt", names("O*", 0))
            ' An empty filter with the Files flag lists only the files.
            Assert.Equal("Ob.bin,a.txt", names("", FileOp.GetDirFlags.Files))
            ' With the Directories flag, "O*" keeps Ordner1 and filters out x.dir.
            Assert.Equal("Ordner1", names("O*", FileOp.GetDirFlags.Directories))

            Dim list As IO.FileSystemInfo() = FileOp.GetDirInfo(share, "a*.txt", FileOp.GetDirFlags.Files)
            ' The Size flag fills the second column with the byte count, 3 for "abc". The other
            ' columns stay empty and the line ends in CRLF.
            Assert.Equal("a.txt" & vbTab & "3" & vbTab & vbTab & vbCrLf, FileOp.GetDirInfoString(list, FileOp.GetDirFlags.Size))
            ' Without Size the size column stays empty as well.
            Assert.Equal("a.txt" & vbTab & vbTab & vbTab & vbCrLf, FileOp.GetDirInfoString(list, FileOp.GetDirFlags.Files))

            ' A missing folder throws ErrObjException instead of returning an empty array.
            Dim ex As ErrObjException = Assert.Throws(Of ErrObjException)(Function() FileOp.GetDirInfo(share & "\none", "", 0))
            Assert.Equal(ErrCodes.PathNotFound, ex.errObj.Err)
        End Using
    End Sub

    <Fact>
    Public Sub ErrObj_MessageByCode()
        ' A known code maps to a fixed German message.
        Assert.Equal("Das angegebene Verzeichnis ist nicht leer", New ErrObj(ErrCodes.DirNotEmpty).ErrMsg)
        ' ConnectionUnavail has no text of its own, so it falls back to the unknown-code message
        ' carrying the number 1201.
        Assert.Equal("Unbekannter Fehlercode: 1201", New ErrObj(ErrCodes.ConnectionUnavail).ErrMsg)
        ' NoError's message is a timestamp of the form day.month.year hour:minute:second.
        Assert.Matches("^\d{2}\.\d{2}\.\d{4} \d{2}:\d{2}:\d{2}$", New ErrObj(ErrCodes.NoError).ErrMsg)
        ' A message passed to the constructor replaces the looked-up one.
        Assert.Equal("eigene", New ErrObj(ErrCodes.DirNotEmpty, "eigene").ErrMsg)
    End Sub
End Class
