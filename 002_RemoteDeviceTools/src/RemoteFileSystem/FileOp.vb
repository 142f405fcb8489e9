Imports System.IO
Imports System.Text
Imports System.Globalization

Namespace RemoteFileSystem
''' <summary>
''' Wraps System.IO file and folder operations so that the methods returning ErrObj report each
''' outcome as an ErrCodes value instead of letting exceptions escape, mapping each caught exception
''' type to a fixed code. Copy writes to a ".tmp" file beside the target and then hands it to Rename
''' for the final name. Move chains Copy with Delete. GetDirInfo and GetDirInfoString throw
''' ErrObjException instead and are used as a pair: GetDirInfo collects folder and file entries, and
''' GetDirInfoString turns them into tab-separated text lines. GetDirInfo uses the shared Retry
''' field across all calls to allow one re-listing when the folder changes underneath it.
''' </summary>
Public Class FileOp

    ''' <summary>
    ''' Shared by every call to GetDirInfo: True allows one re-listing after an entry vanishes.
    ''' GetDirInfo sets it False for the nested call and sets it True again in a Finally block or
    ''' before throwing DirHasChanged.
    ''' </summary>
    Shared Retry As Boolean = True

    ''' <summary>
    ''' Files and Directories choose which entry kinds GetDirInfo lists. Size, Attributes and
    ''' LastChange choose columns in GetDirInfoString, and since each exceeds 16 they also make
    ''' GetDirInfo refresh every entry. The gf names are aliases for the same bits; gfAll sets only
    ''' the three column bits, so GetDirInfo then lists both kinds.
    ''' </summary>
    <Flags()> _
    Enum GetDirFlags
        Files = 1
        Directories = 2
        Size = 128
        Attributes = 256
        LastChange = 512
        gfFiles = Files
        gfDirectories = Directories
        gfFileAttributes = Attributes
        ''' <summary>
        ''' Shares the Attributes bit, so requesting it yields the full attribute integer, not only
        ''' the read-only flag.
        ''' </summary>
        gfFileAttrReadOnly = Attributes
        gfCreationTime = LastChange
        gfAll = Size Or Attributes Or LastChange
    End Enum

    ''' <summary>
    ''' Copies Source to Target through a temporary file and returns NoError or the code for the
    ''' failure. If Target has no extension it is taken as a folder and the source file name is
    ''' appended, e.g. Target "D:\out" with source "C:\in\a.txt" becomes "D:\out\a.txt". Overwrite
    ''' False refuses an existing target with FileExists; Overwrite True deletes it just before the
    ''' rename.
    ''' </summary>
    Public Shared Function Copy(ByVal Source As String, ByVal Target As String, ByVal Overwrite As Boolean) As ErrObj
        Try

            Dim sourceFile As FileInfo
            If File.Exists(Source) Then
                'quelle existiert -> fortsetzen
                sourceFile = New FileInfo(Source)
            Else

                ' Source is missing: an existing parent folder means only the file is absent
                ' (FileNotFound), otherwise the folder itself is missing (PathNotFound). Exists,
                ' Delete and Rename use the same test.
                Dim fi As New FileInfo(Source)
                If fi.Directory.Exists Then
                    Return New ErrObj(ErrCodes.FileNotFound)
                Else
                    Return New ErrObj(ErrCodes.PathNotFound)
                End If
            End If
            ' A dot anywhere in the last segment counts as an extension, so a folder target such
            ' as "D:\out.v2" is treated as a file name.
            If (System.IO.Path.HasExtension(Target) = False) Then
                If (Target.EndsWith("\") = False) Then
                    Target += "\"
                End If
                Target += sourceFile.Name
            End If


            'Quelldatei existiert, wenn überschreiben nicht erlaubt
            If Overwrite = False AndAlso File.Exists(Target) Then
                'ziel existiert und darf nicht überschrieben werden -> abbrechen
                Return New ErrObj(ErrCodes.FileExists)
            End If

            'cop Datei kopieren
            'Ziel hat bereits die cop Datei erzeugt -> zielordner ermitteln, um absoluten rename Pfad zu erzeugen
            Dim tmpTarget As String = Path.GetFileName(Target) & ".tmp"
            ' The copy lands next to the final target with ".tmp" appended, e.g.
            ' "D:\out\a.txt.tmp", so an existing target is not touched until the copy has
            ' finished.
            Dim targetdir As String = Path.GetDirectoryName(Target)
            If (targetdir.EndsWith("\") = False) Then
                targetdir += "\"
            End If
            Dim targetpath As String = targetdir & tmpTarget


            ' True overwrites any existing file of that .tmp name.
            sourceFile.CopyTo(targetpath, True)

            ' Rename refuses to replace an existing file, so with Overwrite the old target must be
            ' deleted first; between this delete and the rename no file exists under the target
            ' name.
            If Overwrite AndAlso File.Exists(Target) Then
                File.Delete(Target)
            End If

            ' Rename keeps the .tmp file's folder and gives it the target's file name; its ErrObj
            ' becomes the result of Copy.
            Return Rename(targetpath, Path.GetFileName(Target))

        Catch ex1 As System.UnauthorizedAccessException
            ' Access denial with Overwrite on an existing read-only target is reported as
            ' WriteProtect. If the inspection itself throws, that error is dropped and
            ' UnauthorizedAccess is returned.
            Try
                Dim fiTarget As New FileInfo(Target)
                If Overwrite AndAlso fiTarget.Exists AndAlso (fiTarget.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Return New ErrObj(ErrCodes.WriteProtect)
                End If
            Catch

            End Try
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.IOException
            ' A general I/O failure is also refined to WriteProtect when overwriting a read-only
            ' target; every other case, including a failed inspection, maps to EAFehler.
            If Overwrite Then
                'versuchen file auf Schreibschutz zu pürfen
                Try
                    Dim fiTarget As New FileInfo(Target)
                    If fiTarget.Exists AndAlso (fiTarget.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                        Return New ErrObj(ErrCodes.WriteProtect)
                    Else
                        Return New ErrObj(ErrCodes.EAFehler)
                    End If
                Catch
                    Return New ErrObj(ErrCodes.EAFehler)
                End Try
            Else
                Return New ErrObj(ErrCodes.EAFehler)
            End If

        Catch ex7 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            ' Any exception not matched above keeps its message in the ErrObj under
            ' UnspecifiedError.
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves by copying without overwrite and then deleting Source, so an existing target yields
    ''' FileExists and Source is kept. If the delete fails, the copy remains at the target and the
    ''' delete's ErrObj is returned with a German prefix added to its message. A Copy error is
    ''' returned unchanged, and no delete is tried.
    ''' </summary>
    Public Shared Function Move(ByVal Source As String, ByVal Target As String) As ErrObj
        Dim err As ErrObj = Copy(Source, Target, False)
        If err.Err = ErrCodes.NoError Then
            err = Delete(Source)
            If err.Err <> ErrCodes.NoError Then
                err.ErrMsg = "Fehler beim Löschen der Quelldatei! " & err.ErrMsg
                Return err
            End If
            Return err
        Else
            Return err
        End If
    End Function

    ''' <summary>
    ''' Renames a file within its own folder. NewName must be a bare name containing a dot and no
    ''' backslash, so "b.txt" is accepted while "sub\b.txt" or "readme" return InvalidParameter. An
    ''' existing file of the new name returns FileExists with a German message rather than being
    ''' replaced.
    ''' </summary>
    Public Shared Function Rename(ByVal Source As String, ByVal NewName As String) As ErrObj
        ' Declared outside the Try so the catch blocks can inspect the target. While it is still
        ' Nothing, building a FileInfo from it throws inside the inner Try, and the result falls
        ' back to UnauthorizedAccess.
        Dim newPath As String = Nothing
        Try

            If NewName.IndexOf("\") <> -1 OrElse NewName.IndexOf(".") = -1 Then
                Return New ErrObj(ErrCodes.InvalidParameter)
            End If

            ' The new path reuses Source's folder, e.g. Source "C:\d\a.txt.tmp" with NewName
            ' "a.txt" gives "C:\d\a.txt".
            newPath = Path.GetDirectoryName(Source)
            If newPath.EndsWith("\") = False Then
                newPath += "\"
            End If
            newPath += NewName

            Dim oldFile As FileInfo

            If File.Exists(Source) Then
                'quelle existiert -> fortsetzen
                oldFile = New FileInfo(Source)
            Else
                Dim fi As New FileInfo(Source)
                If fi.Directory.Exists Then
                    Return New ErrObj(ErrCodes.FileNotFound)
                Else
                    Return New ErrObj(ErrCodes.PathNotFound)
                End If
            End If

            'ziel checken
            If File.Exists(newPath) Then
                'datei wird bei umbenennen überschrieben?
                Return New ErrObj(ErrCodes.FileExists, "Die Datei konnte nicht umbenannt werden, weil bereits eine gleichnamige Datei existiert!")
            End If

            oldFile.MoveTo(newPath)
            Return New ErrObj(ErrCodes.NoError)
        Catch ex1 As System.UnauthorizedAccessException
            ' Access denial is refined to WriteProtect only when a read-only file already sits at
            ' the new path.
            Try
                Dim fiTarget As New FileInfo(newPath)
                If fiTarget.Exists AndAlso (fiTarget.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then 'datei existiert und ist schreibgeschützt
                    Return New ErrObj(ErrCodes.WriteProtect)

                End If
            Catch
            End Try
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.FileNotFoundException
            Return New ErrObj(ErrCodes.FileNotFound)
        Catch ex7 As System.IO.IOException
            Return New ErrObj(ErrCodes.EAFehler)
        Catch ex8 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports NoError for an existing file, FileNotFound when only the file is absent, and
    ''' PathNotFound when its folder is missing. A path naming an existing directory is not a file,
    ''' so it yields FileNotFound if its parent exists.
    ''' </summary>
    Public Shared Function Exists(ByVal FilePath As String) As ErrObj
        Try

            If File.Exists(FilePath) Then
                Return New ErrObj(ErrCodes.NoError)
            Else

                Dim fi As New FileInfo(FilePath)
                If fi.Directory.Exists Then
                    Return New ErrObj(ErrCodes.FileNotFound)
                Else
                    Return New ErrObj(ErrCodes.PathNotFound)
                End If

            End If


        Catch ex1 As System.UnauthorizedAccessException
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.FileNotFoundException
            Return New ErrObj(ErrCodes.FileNotFound)
        Catch ex7 As System.IO.IOException
            Return New ErrObj(ErrCodes.EAFehler)
        Catch ex8 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an existing file. A missing one is reported as FileNotFound or PathNotFound by the
    ''' same parent-folder test as Exists, without throwing.
    ''' </summary>
    Public Shared Function Delete(ByVal FilePath As String) As ErrObj
        Try

            If File.Exists(FilePath) Then
                File.Delete(FilePath)
                Return New ErrObj(ErrCodes.NoError)
            Else
                'file existiert nicht oder verzeichniss nicht vorhanden?

                Dim fi As New FileInfo(FilePath)
                If fi.Directory.Exists Then
                    Return New ErrObj(ErrCodes.FileNotFound)
                Else
                    Return New ErrObj(ErrCodes.PathNotFound)
                End If

            End If


        Catch ex1 As System.UnauthorizedAccessException
            'datei existiert, zugriff verweigert konnte vorhanden sein, schreibschutz kein schreibzugriff
            Try
                ' A read-only file makes File.Delete deny access, and that case is reported as
                ' WriteProtect; any other denial or failed inspection is reported as
                ' UnauthorizedAccess.
                Dim fi As New FileInfo(FilePath)
                If fi.Exists AndAlso (fi.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Return New ErrObj(ErrCodes.WriteProtect)
                End If

            Catch

            End Try
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.FileNotFoundException
            Return New ErrObj(ErrCodes.FileNotFound)
        Catch ex7 As System.IO.IOException
            Return New ErrObj(ErrCodes.EAFehler)
        Catch ex8 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates NewDir under an existing ParentDirectory and also returns NoError when it already
    ''' exists. In VB a Nothing string compares equal to "", so Nothing for either argument also
    ''' returns InvalidParameter.
    ''' </summary>
    Public Shared Function CreateDirectory(ByVal ParentDirectory As String, ByVal NewDir As String) As ErrObj
        Try

            If ParentDirectory = "" Or NewDir = "" Then
                Return New ErrObj(ErrCodes.InvalidParameter)
            End If

            'newdir kann /aaa /aaa/ sein, führende slashes entfernen, nachlaufende würden keinen Erfolg bringen und exeption Fehler Datei existiert schon, auch ordner
            NewDir = NewDir.Trim("\"c)
            ' Backslashes are trimmed from both ends, e.g. "\aaa\" becomes "aaa", so a name made
            ' only of backslashes ends up empty and is rejected.
            If NewDir = "" Then
                Return New ErrObj(ErrCodes.InvalidParameter)
            End If

            Dim parentDIR As New IO.DirectoryInfo(ParentDirectory)
            If parentDIR.Exists = False Then
                Return New ErrObj(ErrCodes.PathNotFound)
            End If

            ' Inner backslashes are kept, so NewDir "a\b" checks and creates a nested path in one
            ' step.
            Dim newDirPath As String = ParentDirectory & "\" & NewDir
            Dim newDirInfo As New IO.DirectoryInfo(newDirPath)
            ' An existing folder is treated as success, so repeated calls give the same result.
            If newDirInfo.Exists Then
                Return New ErrObj(ErrCodes.NoError)
            End If

            parentDIR.CreateSubdirectory(NewDir)

            Return New ErrObj(ErrCodes.NoError)
        Catch ex1 As System.UnauthorizedAccessException
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.FileNotFoundException
            Return New ErrObj(ErrCodes.FileNotFound)
        Catch ex7 As System.IO.IOException
            Return New ErrObj(ErrCodes.EAFehler)
        Catch ex8 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the folder at Path. Without Recursive, a folder holding any file or subfolder
    ''' returns DirNotEmpty before any delete is tried; with Recursive its whole contents are
    ''' removed.
    ''' </summary>
    Public Shared Function DeleteDirectory(ByVal Path As String, ByVal Recursive As Boolean) As ErrObj
        Try
            Dim di As New DirectoryInfo(Path)
            If Not di.Exists Then
                Return New ErrObj(ErrCodes.PathNotFound)
            End If

            If Recursive = False And di.GetFileSystemInfos.Length > 0 Then
                Return New ErrObj(ErrCodes.DirNotEmpty)
            End If

            di.Delete(Recursive)
            Return New ErrObj(ErrCodes.NoError)
        Catch ex1 As System.UnauthorizedAccessException
            Return New ErrObj(ErrCodes.UnauthorizedAccess)
        Catch ex2 As System.ArgumentException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex3 As System.ArgumentNullException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex4 As System.IO.PathTooLongException
            Return New ErrObj(ErrCodes.PathTooLong)
        Catch ex5 As System.IO.DirectoryNotFoundException
            Return New ErrObj(ErrCodes.PathNotFound)
        Catch ex6 As System.IO.FileNotFoundException
            Return New ErrObj(ErrCodes.FileNotFound)
        Catch ex7 As System.IO.IOException
            Return New ErrObj(ErrCodes.EAFehler)
        Catch ex8 As System.NotSupportedException
            Return New ErrObj(ErrCodes.InvalidParameter)
        Catch ex As Exception
            Return New ErrObj(ErrCodes.UnspecifiedError, ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Lists the entries of DirPath, folders first and then files, and throws ErrObjException
    ''' instead of returning an ErrObj. Filter goes to files if it contains a dot and to folders
    ''' otherwise, while the other kind keeps its match-all pattern: "*.txt" lists all folders and
    ''' only .txt files, and "bin*" lists folders starting with bin and all files.
    ''' </summary>
    Public Shared Function GetDirInfo(ByVal DirPath As String, ByVal Filter As String, ByVal Flags As GetDirFlags) As IO.FileSystemInfo()

        Dim directoryPattern As String = "*"
        Dim filePattern As String = "*.*"

        'flags prüfen, wenn keine Directory oder File gesetzt sind beide auf true setzen
        If (Flags And GetDirFlags.Directories) = 0 AndAlso (Flags And GetDirFlags.Files) = 0 Then
            Flags = GetDirFlags.Directories Or GetDirFlags.Files
        End If

        'filter auswerten
        If Not IsNothing(Filter) AndAlso Filter <> "" Then
            If Filter.IndexOf(".") <> -1 Then
                ' filename
                filePattern = Filter
            Else
                directoryPattern = Filter
            End If

        End If

        'directory objekt bauen
        Dim targetDir As IO.DirectoryInfo
        Try
            targetDir = New IO.DirectoryInfo(DirPath)
        Catch ex1 As System.ArgumentException
            Throw New ErrObjException(New ErrObj(ErrCodes.InvalidParameter))
        Catch ex2 As System.IO.PathTooLongException
            Throw New ErrObjException(New ErrObj(ErrCodes.PathTooLong))
        End Try

        'prüfen ob dir existiert

        If Not targetDir.Exists Then
            Throw New ErrObjException(New ErrObj(ErrCodes.PathNotFound))
        End If

        'infos abholen

        Dim fsis As IO.FileSystemInfo() = New IO.FileSystemInfo() {}

        ' The enum result converts to Boolean here, and any non-zero value counts as True.
        If (Flags And GetDirFlags.Directories) Then
            Dim dirs As IO.DirectoryInfo()
            Try
                dirs = targetDir.GetDirectories(directoryPattern)
            Catch ex1 As System.ArgumentException
                Throw New ErrObjException(New ErrObj(ErrCodes.InvalidParameter))
            Catch ex2 As System.Exception
                Throw New ErrObjException(New ErrObj(ErrCodes.UnspecifiedError, ex2.Message))
            End Try
            ' ReDim to Length - 1 sizes fsis to exactly the folder count; with no folders it stays
            ' an empty array.
            ReDim fsis(dirs.Length - 1)
            dirs.CopyTo(fsis, 0)
        End If

        If (Flags And GetDirFlags.Files) Then
            Dim files As IO.FileInfo()
            Try
                files = targetDir.GetFiles(filePattern)
            Catch ex As System.ArgumentException
                Throw New ErrObjException(New ErrObj(ErrCodes.InvalidParameter))
            Catch ex2 As System.Exception
                Throw New ErrObjException(New ErrObj(ErrCodes.UnspecifiedError, ex2.Message))
            End Try
            ' Files follow the folders: 2 folders and 3 files give indices 0 and 1 for the folders
            ' and 2 to 4 for the files.
            Dim oldlen As Integer = fsis.Length
            ReDim Preserve fsis(fsis.Length + files.Length - 1)
            files.CopyTo(fsis, oldlen)
        End If

        ' Files and Directories together total 3, so only Size, Attributes or LastChange push
        ' Flags above 16. That triggers the refresh, which loads current data for
        ' GetDirInfoString.
        If Flags > 16 Then
            'alle flags die eine abfrage am filesystem erfordern müssen
            For Each i As IO.FileSystemInfo In fsis
                i.Refresh() 'Auf Schnappschuss bestehen? -> fehler!
                ' An entry that vanished after listing, while the folder still exists, triggers
                ' one fresh listing. A second vanish inside that listing, with Retry False, throws
                ' DirHasChanged.
                If i.Exists = False Then 'Datei wurde in liste aufgenommen, kann aber in Zwischenzeit gelöscht worden sein
                    If targetDir.Exists = False Then
                        Throw New ErrObjException(New ErrObj(ErrCodes.PathNotFound)) ' zielverzeichnis nicht mehr vorhanden -> throw error
                    End If

                    'Retry Logik
                    If Retry Then 'hier wird snapshopp festigkeit ahngenommen oder gefordert
                        Retry = False
                        fsis = Nothing
                        Try
                            ' The nested call receives Flags already widened by the default above.
                            ' Finally sets Retry True again whether the call returns or throws.
                            Return GetDirInfo(DirPath, Filter, Flags)
                        Finally
                            Retry = True
                        End Try

                    Else
                        Retry = True
                        Throw New ErrObjException(New ErrObj(ErrCodes.DirHasChanged))
                    End If
                End If
            Next
        End If


        Return fsis

    End Function

    ''' <summary>
    ''' Turns the entries into one CRLF-terminated line each, with four tab-separated columns: name,
    ''' size, attributes as an integer, and last write time formatted with the de-DE culture.
    ''' Columns not selected by Flags stay empty but keep their tabs, so every line has three tabs;
    ''' a read-only archived file with Size and Attributes only gives "a.txt", tab, "120", tab,
    ''' "33", tab.
    ''' </summary>
    Public Shared Function GetDirInfoString(ByVal FSIArr As IO.FileSystemInfo(), ByVal Flags As GetDirFlags) As String
        Try
            Dim sb As New System.Text.StringBuilder
            Dim ci As New CultureInfo("de-DE") 'Bereitstellung des deutschen datumsformates, währe als vielleicht als parameter cool um länderspezifisch darauf zugreiffen zu könnnen
            For Each fsi As IO.FileSystemInfo In FSIArr
                sb.Append(fsi.Name)
                sb.Append(vbTab)
                ' Folders always leave size and time empty; only Attributes is honoured for them,
                ' e.g. 16 when only the Directory attribute is set.
                If TypeOf fsi Is IO.DirectoryInfo Then
                    Dim di As IO.DirectoryInfo = DirectCast(fsi, IO.DirectoryInfo)
                    sb.Append(vbTab) 'es gibt keine grösse für directorys
                    If (Flags And GetDirFlags.Attributes) Then
                        sb.Append(CInt(di.Attributes).ToString())
                    End If
                    sb.Append(vbTab) 'es gibt kein datum für directorys //evt kann für exchange server, letztmaliges einlesen als ersatz dienen
                ElseIf TypeOf fsi Is IO.FileInfo Then
                    Dim fi As IO.FileInfo = DirectCast(fsi, IO.FileInfo)
                    If (Flags And GetDirFlags.Size) Then
                        sb.Append(fi.Length.ToString())
                    End If
                    sb.Append(vbTab)  'grösse done
                    If (Flags And GetDirFlags.Attributes) Then
                        sb.Append(CInt(fi.Attributes).ToString())
                    End If
                    sb.Append(vbTab) 'attribute done
                    If (Flags And GetDirFlags.LastChange) Then
                        sb.Append(fi.LastWriteTime.ToString(ci))
                    End If

                End If
                sb.Append(vbCrLf)
            Next

            Return sb.ToString
        Catch ex As Exception
            ' Any failure, such as a Nothing array or a file that vanished before its size is
            ' read, is rethrown as ErrObjException with UnspecifiedError.
            Throw New ErrObjException(New ErrObj(ErrCodes.UnspecifiedError, "Fehler beim auslesen des Dateisystems (GetDirInfoString) " & ex.Message))
        End Try

    End Function


End Class


End Namespace
