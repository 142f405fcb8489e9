Imports System.IO
Imports RemoteDeviceTools

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh device folder for one test, pointed at by DEVICE_DIR, with a share folder of its own,
''' and RDT.exe started as its users start it.
''' </summary>
Public Class Device
    Implements IDisposable

    ''' <summary>
    ''' Four folders above the test output folder; the stubs folder is looked up from here.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly RdtExe As String = Path.Combine(AppContext.BaseDirectory, "RDT.exe")
    ''' <summary>
    ''' Key turns this registry path into a folder below the device folder, with one file per value.
    ''' </summary>
    Public Const RdtKey As String = "HKCU\Software\IxveVik\GEHAMOBILE\RDT"

    ''' <summary>
    ''' The first eight hex characters of a new GUID, so each Device gets its own folders that no
    ''' other test uses.
    ''' </summary>
    Public ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>The device folder, also used for the device's local files: /tmp/rdt-device-ID.</summary>
    Public ReadOnly Dir As String = "/tmp/rdt-device-" & Id
    ''' <summary>The share's folder /tmp/rdt-share-ID, on the device \\tmp\rdt-share-ID.</summary>
    Public ReadOnly Share As String = "/tmp/rdt-share-" & Id
    ''' <summary>
    ''' The UNC form of Share: server "tmp" and share "rdt-share-ID", which the library resolves to
    ''' the Share folder.
    ''' </summary>
    Public ReadOnly ShareUnc As String = "\\tmp\rdt-share-" & Id

    ''' <summary>With sample, a copy of stubs/device whose RDT key names this test's share.</summary>
    Public Sub New(Optional ByVal sample As Boolean = True)
        Directory.CreateDirectory(Dir)
        Directory.CreateDirectory(Share)
        If sample Then
            ' Copies each stub file and keeps its path relative to stubs/device. File.Copy is
            ' called without overwrite, so it throws if Dir already holds such a file.
            For Each f As String In Directory.GetFiles(Path.Combine(Root, "stubs", "device"), "*", SearchOption.AllDirectories)
                Dim target As String = Dir & f.Substring(Path.Combine(Root, "stubs", "device").Length)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(f, target)
            Next
            ' Points the copied key's Path value at this test's share and replaces whatever the
            ' stub held.
            File.WriteAllText(Key("Path"), ShareUnc)
        End If
        ' Library calls made in this process find the device through this variable. Because the
        ' variable is process-wide, the assembly turns off parallel tests.
        Environment.SetEnvironmentVariable("DEVICE_DIR", Dir)
    End Sub

    Public Function Key(ByVal value As String) As String
        ' Key("Path") is Dir, then Registry, then each part of RdtKey as a folder, then a file
        ' named Path.
        Return Path.Combine(Dir, "Registry", RdtKey.Replace("\", "/"), value)
    End Function

    Public Function ReadKey(ByVal value As String) As String
        ' Answers Nothing for an unset value instead of throwing.
        If Not File.Exists(Key(value)) Then Return Nothing
        Return File.ReadAllText(Key(value))
    End Function

    ''' <summary>The device path of a local file, e.g. \tmp\rdt-device-ID\a.txt.</summary>
    Public Function Local(ByVal name As String) As String
        ' Turns Dir's slashes into backslashes, so /tmp/rdt-device-ID becomes \tmp\rdt-device-ID.
        Return Dir.Replace("/", "\") & "\" & name
    End Function

    Public Function StartRdt(ByVal command As String) As Process
        ' The exe path and the whole command are quoted separately, so a command containing spaces
        ' or semicolons reaches RDT.exe as one argument. An empty command passes no argument at
        ' all.
        Dim info As New ProcessStartInfo("mono", """" & RdtExe & """" & If(command = "", "", " """ & command & """"))
        info.UseShellExecute = False
        ' Set on the child as well as in this process, so RDT.exe sees the same device folder.
        info.EnvironmentVariables("DEVICE_DIR") = Dir
        Return Process.Start(info)
    End Function

    ''' <summary>Runs RDT.exe with one command line and answers the RetVal it left in the registry.</summary>
    Public Function Rdt(ByVal command As String) As ErrCodes
        ' Deleted first so that a RetVal left by an earlier run can't be mistaken for this run's
        ' result.
        File.Delete(Key("RetVal"))
        Using p As Process = StartRdt(command)
            Assert.True(p.WaitForExit(60000), "RDT.exe did not end")
            ' RDT.exe is expected to end with 0 even when its job fails; the job's outcome is read
            ' only from RetVal.
            Assert.Equal(0, p.ExitCode)
        End Using
        Return CType(CInt(ReadKey("RetVal")), ErrCodes)
    End Function

    Public Sub AddAdapter(ByVal name As String, ByVal type As Integer, ByVal ip As String, Optional ByVal bssid As String = Nothing, Optional ByVal accessPoints As String = "")
        Dim a As String = Path.Combine(Dir, "Adapters", name)
        Directory.CreateDirectory(a)
        File.WriteAllText(Path.Combine(a, "Description"), name & " adapter")
        ' The MAC's last byte is the number of adapter folders once this one exists, written as
        ' two hex digits. For example, the second adapter added gets 00:0A:0B:0C:0D:02.
        File.WriteAllText(Path.Combine(a, "MAC"), "00:0A:0B:0C:0D:" & (Directory.GetDirectories(Path.Combine(Dir, "Adapters")).Length).ToString("X2"))
        File.WriteAllText(Path.Combine(a, "Type"), type.ToString())
        ' Only adapters given a BSSID, the wireless ones, are marked as using DHCP.
        File.WriteAllText(Path.Combine(a, "Dhcp"), If(bssid Is Nothing, "0", "1"))
        ' Nothing leaves the adapter without an IpAddress file.
        If ip IsNot Nothing Then File.WriteAllText(Path.Combine(a, "IpAddress"), ip)
        If bssid IsNot Nothing Then
            File.WriteAllText(Path.Combine(a, "BSSID"), bssid)
            File.WriteAllText(Path.Combine(a, "AccessPoints"), accessPoints)
        End If
    End Sub

    ''' <summary>
    ''' The state is written as given. Entries made with the default state count as connected in the
    ''' VPN status test, while state 1 does not.
    ''' </summary>
    Public Sub AddRas(ByVal entry As String, ByVal deviceName As String, ByVal deviceType As String, Optional ByVal state As Integer = 8192)
        Dim r As String = Path.Combine(Dir, "RAS", entry)
        Directory.CreateDirectory(r)
        File.WriteAllText(Path.Combine(r, "DeviceName"), deviceName)
        File.WriteAllText(Path.Combine(r, "DeviceType"), deviceType)
        File.WriteAllText(Path.Combine(r, "State"), state.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both checks are needed because several tests delete the share themselves.
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        If Directory.Exists(Share) Then Directory.Delete(Share, True)
    End Sub
End Class
