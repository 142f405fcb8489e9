Imports System.IO
Imports RemoteDeviceTools

''' <summary>
''' RDT.exe's jobs, each started as its users start it: one command line, the result read from
''' RetVal and ErrMsg of the RDT key and from the files.
''' </summary>
Public Class RdtTests
    ''' <summary>
    ''' The day.month.year hour:minute:second form that RDT writes into ErrMsg on success.
    ''' </summary>
    Const Timestamp As String = "^\d{2}\.\d{2}\.\d{4} \d{2}:\d{2}:\d{2}$"

    <Fact>
    Public Sub NoArguments_ShowsTheVersionBoxAndWritesNothing()
        ' RDT.exe is started without waiting for it, because it blocks on its message box.
        Using dev As New Device(), p As Process = dev.StartRdt("")
            ' The message box is a window titled RDT; xdotool waits for it and presses OK.
            Using x As Process = Process.Start("xdotool", "search --sync --name ^RDT$ key Return")
                ' Killed after 30 s so that a missing window can't hang the test; the next
                ' assertion then reports the failure.
                If Not x.WaitForExit(30000) Then x.Kill()
            End Using
            Assert.True(p.WaitForExit(30000), "no message box was shown")
            Assert.Equal(0, p.ExitCode)
            ' Without a command, RDT writes neither RetVal nor ErrMsg.
            Assert.False(File.Exists(dev.Key("RetVal")))
            Assert.False(File.Exists(dev.Key("ErrMsg")))
        End Using
    End Sub

    <Fact>
    Public Sub Status_ChecksTheShare_AndItsFailureEndsEveryCommand()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "a")
            Assert.Equal(ErrCodes.NoError, dev.Rdt("status"))
            ' On success ErrMsg holds a timestamp instead of a message.
            Assert.Matches(Timestamp, dev.ReadKey("ErrMsg"))

            Directory.Delete(dev.Share, True)
            Assert.Equal(ErrCodes.BadNetName, dev.Rdt("status"))
            Assert.Equal("Der Netzwerkname wurde nicht gefunden", dev.ReadKey("ErrMsg"))
            ' exists on a local file that does exist, the Path value's own file, still fails with
            ' the share's code. So the share check runs before every command.
            Assert.Equal(ErrCodes.BadNetName, dev.Rdt("exists;" & dev.Local("Registry\HKCU\Software\IxveVik\GEHAMOBILE\RDT\Path")))
        End Using
    End Sub

    <Fact>
    Public Sub Exists_FindsAFileOnTheShare()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "a")
            Assert.Equal(ErrCodes.NoError, dev.Rdt("exists;" & dev.ShareUnc & "\a.txt"))
            ' A missing file on the share gives FileNotFound.
            Assert.Equal(ErrCodes.FileNotFound, dev.Rdt("exists;" & dev.ShareUnc & "\b.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheFile()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "a")
            Assert.Equal(ErrCodes.NoError, dev.Rdt("delete;" & dev.ShareUnc & "\a.txt"))
            Assert.False(File.Exists(Path.Combine(dev.Share, "a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Md_CreatesSeveralLevelsAtOnce()
        Using dev As New Device()
            ' The fields after the command are separated by ";": the folder, then the new name
            ' relative to it.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("md;" & dev.ShareUnc & ";Ordner3\Sub1\Sub2"))
            Assert.True(Directory.Exists(Path.Combine(dev.Share, "Ordner3", "Sub1", "Sub2")))
            ' A leading backslash on the new name is dropped.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("md;" & dev.ShareUnc & ";\Ordner4"))
            Assert.True(Directory.Exists(Path.Combine(dev.Share, "Ordner4")))
        End Using
    End Sub

    <Fact>
    Public Sub Rd_RemovesAnEmptyFolder_AndAFullOneWithTrue()
        Using dev As New Device()
            Directory.CreateDirectory(Path.Combine(dev.Share, "empty"))
            Directory.CreateDirectory(Path.Combine(dev.Share, "full", "sub"))
            ' Without a third field the delete is non-recursive.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("rd;" & dev.ShareUnc & "\empty"))
            ' TRUE deletes the folder together with its contents.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("rd;" & dev.ShareUnc & "\full;TRUE"))
            Assert.Empty(Directory.GetDirectories(dev.Share))
        End Using
    End Sub

    <Fact>
    Public Sub Copy_IntoAFolder_ToANewName_AndOverAnExistingFileWithTrue()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Dir, "x.txt"), "new")
            ' With a folder as the target, the file keeps its own name there.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("copy;" & dev.Local("x.txt") & ";" & dev.ShareUnc))
            ' With a file path as the target, the file is copied under that name.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("copy;" & dev.Local("x.txt") & ";" & dev.ShareUnc & "\z.txt"))
            File.WriteAllText(Path.Combine(dev.Share, "y.txt"), "old")
            ' The fourth field, true, allows overwriting the existing y.txt.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("copy;" & dev.Local("x.txt") & ";" & dev.ShareUnc & "\y.txt;true"))

            Assert.Equal("new", File.ReadAllText(Path.Combine(dev.Share, "x.txt")))
            Assert.Equal("new", File.ReadAllText(Path.Combine(dev.Share, "z.txt")))
            Assert.Equal("new", File.ReadAllText(Path.Combine(dev.Share, "y.txt")))
            ' No .tmp files may be left in the share after the copies.
            Assert.Empty(Directory.GetFiles(dev.Share, "*.tmp"))
        End Using
    End Sub

    <Fact>
    Public Sub Move_LeavesOnlyTheTarget()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Dir, "x.txt"), "x")
            Assert.Equal(ErrCodes.NoError, dev.Rdt("move;" & dev.Local("x.txt") & ";" & dev.ShareUnc))
            ' The source file is gone after the move.
            Assert.False(File.Exists(Path.Combine(dev.Dir, "x.txt")))
            Assert.Equal("x", File.ReadAllText(Path.Combine(dev.Share, "x.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Rename_GivesTheFileItsNewName()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "x.txt"), "x")
            Assert.Equal(ErrCodes.NoError, dev.Rdt("rename;" & dev.ShareUnc & "\x.txt;newx.txt"))
            ' Only the renamed file is left in the share.
            Assert.Equal(New String() {Path.Combine(dev.Share, "newx.txt")}, Directory.GetFiles(dev.Share))
        End Using
    End Sub

    <Fact>
    Public Sub Dir_WritesTheAskedColumns_AndDefaultsToTheProgramFolder()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "abc")
            Directory.CreateDirectory(Path.Combine(dev.Share, "Ordner1"))
            Dim outfile As String = Path.Combine(dev.Dir, "dir.txt")

            ' The fields are folder, filter, flag letters and output file. With "fa", the line is
            ' expected to carry the size, the attributes and a timestamp after the name.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("dir;" & dev.ShareUnc & ";*.txt;fa;" & dev.Local("dir.txt")))
            ' TrimEnd drops the trailing CRLF before the line is split at the tabs.
            Dim columns As String() = File.ReadAllText(outfile).TrimEnd().Split(ControlChars.Tab)
            ' The attributes column holds the attribute value as an integer.
            Assert.Equal(New String() {"a.txt", "3", CInt(File.GetAttributes(Path.Combine(dev.Share, "a.txt"))).ToString()}, columns.Take(3).ToArray())
            Assert.Matches(Timestamp, columns(3))

            ' Without an output file, RDT writes dir.txt into its own folder. The file is deleted
            ' first so that an old one isn't read.
            Dim defaultFile As String = Path.Combine(AppContext.BaseDirectory, "dir.txt")
            File.Delete(defaultFile)
            Assert.Equal(ErrCodes.NoError, dev.Rdt("dir;" & dev.ShareUnc))
            ' With no filter and no flags, folders are listed before files and every column is
            ' empty.
            Assert.Equal("Ordner1" & vbTab & vbTab & vbTab & vbCrLf & "a.txt" & vbTab & vbTab & vbTab & vbCrLf, File.ReadAllText(defaultFile))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandOrMissingArgument_IsAnInvalidParameter()
        Using dev As New Device()
            ' An unknown command, a copy without a target and a rename with an empty source each
            ' count as invalid parameters.
            For Each command As String In New String() {"format;" & dev.ShareUnc, "copy;" & dev.ShareUnc & "\a.txt", "rename;;b.txt"}
                Assert.Equal(ErrCodes.RDT_InvalidParam, dev.Rdt(command))
                ' All three cases give the same message.
                Assert.Equal("Funktion von RDT.exe nicht unterstützt oder unvollständige Parameterliste", dev.ReadKey("ErrMsg"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DirFlagLetters_SelectFoldersFilesAndColumns()
        Using dev As New Device()
            File.WriteAllText(Path.Combine(dev.Share, "a.txt"), "abc")
            Directory.CreateDirectory(Path.Combine(dev.Share, "Ordner1"))
            Dim outfile As String = Path.Combine(dev.Dir, "dir.txt")

            ' d lists only folders.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("dir;" & dev.ShareUnc & ";;d;" & dev.Local("dir.txt")))
            ' The filter field is empty (";;"), so only Ordner1 is listed, with empty columns.
            Assert.Equal("Ordner1" & vbTab & vbTab & vbTab & vbCrLf, File.ReadAllText(outfile))

            ' Capitals are ignored, so "Fs" lists both with only the attribute column.
            Assert.Equal(ErrCodes.NoError, dev.Rdt("dir;" & dev.ShareUnc & ";;Fs;" & dev.Local("dir.txt")))
            Dim lines As String() = File.ReadAllText(outfile).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            ' The third column holds 16 for the folder.
            Assert.Equal("Ordner1" & vbTab & vbTab & "16" & vbTab, lines(0))
            Assert.StartsWith("a.txt" & vbTab & vbTab, lines(1))
            ' a.txt's attribute column is filled, so its line is more than the name and empty
            ' columns.
            Assert.NotEqual("a.txt" & vbTab & vbTab & vbTab, lines(1))
        End Using
    End Sub

    <Fact>
    Public Sub MissingCredentialOrUnwritableListing_GiveTheirOwnCodes()
        Using dev As New Device()
            ' An output file in a missing folder gives LocalFileSystem, and the message names that
            ' path.
            Assert.Equal(ErrCodes.LocalFileSystem, dev.Rdt("dir;" & dev.ShareUnc & ";;;" & dev.Local("none\dir.txt")))
            Assert.Equal("Fehler beim Schreiben der Ausgabedatei " & dev.Local("none\dir.txt"), dev.ReadKey("ErrMsg"))

            File.Delete(dev.Key("Username"))
            ' A missing credential through RDT.exe gives InternalError, unlike the library's
            ' UnspecifiedError.
            Assert.Equal(ErrCodes.InternalError, dev.Rdt("status"))
            Assert.StartsWith("Es konnten nicht alle Anmeldeinformationen", dev.ReadKey("ErrMsg"))
        End Using
    End Sub
End Class
