' The start tests run the built GalmeRex.exe under Mono with a registry folder of their own; the
' others call LoaderForm in this process, whose registry is the folder that tests.runsettings names.
Public Class LoaderFormTests
    Implements IDisposable

    ''' <summary>
    ''' Root is a fresh random temp folder per test instance; the registry folder under it is
    ''' created only once SetValue writes a key, and Dispose removes everything below Root.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Reg As String = Path.Combine(Root, "registry")
    Private ReadOnly PanelFolder As String = Directory.CreateDirectory(Path.Combine(Root, "panel")).FullName

    Public Sub New()
        ' The panel executable exists only in PanelFolder, not in Root, so a run from Root can
        ' start it only through a registry path or a working directory that points there.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BriveriaWSPanel.exe"), Path.Combine(PanelFolder, "BriveriaWSPanel.exe"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ' Writes a key of HKLM holding one string value, as Mono keeps it in the registry folder Folder.
    Private Shared Sub SetValue(Folder As String, KeyPath As String, Name As String, Value As String)
        ' For example, "SOFTWARE\OBSAZA\OmniStore\YoStore" becomes
        ' LocalMachine/software/obsaza/omnistore/yostore under Folder.
        Dim KeyFolder = Directory.CreateDirectory(Path.Combine(Folder, "LocalMachine", KeyPath.ToLowerInvariant().Replace("\", "/"))).FullName
        Dim Values As New XElement("values", New XElement("value", New XAttribute("name", Name), New XAttribute("type", "string"), Value))
        ' Overwrites values.xml, so a second call on the same key replaces the earlier value
        ' rather than adding to it.
        File.WriteAllText(Path.Combine(KeyFolder, "values.xml"), Values.ToString())
    End Sub

    ' Starts GalmeRex.exe as a user does, in WorkDir with the registry folder Folder; checks that it
    ' exits with 0 and gives what it and the panel printed.
    Private Shared Function Run(Folder As String, WorkDir As String) As String
        ' The assembly path is quoted so that a path with spaces reaches mono as one argument.
        Dim Info As New ProcessStartInfo("mono", """" & GetType(LoaderForm).Assembly.Location & """") With {
            .WorkingDirectory = WorkDir, .UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("MONO_REGISTRY_PATH") = Folder
        Using P = Process.Start(Info)
            ' Output is read to the end before waiting, so a full pipe cannot block the child
            ' while the test waits for it to exit.
            Run = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Assert.Equal(0, P.ExitCode)
        End Using
    End Function

    <Fact>
    Public Sub StartsPanelFromInstallFolder()
        SetValue(Reg, "SOFTWARE\OBSAZA\OmniStore\YoStore", "PATH", PanelFolder)
        ' The working directory is Root, which has no panel, so a match proves the registry PATH
        ' was used.
        Assert.Contains("panel started from " & PanelFolder & "/", Run(Reg, Root))
    End Sub

    <Fact>
    Public Sub StartsPanelFromWow6432NodeOn64Bit()
        ' This value marks the system as 64-bit, so the Wow6432Node key must win over the plain
        ' key, whose PATH points at Root with no panel.
        SetValue(Reg, "SOFTWARE\Microsoft\Windows\CurrentVersion", "ProgramFilesDir (x86)", "C:\Program Files (x86)")
        SetValue(Reg, "SOFTWARE\OBSAZA\OmniStore\YoStore", "PATH", Root)
        SetValue(Reg, "SOFTWARE\Wow6432Node\OBSAZA\OmniStore\YoStore", "PATH", PanelFolder)
        Assert.Contains("panel started from " & PanelFolder & "/", Run(Reg, Root))
    End Sub

    <Fact>
    Public Sub StartsPanelByBareNameWithoutFolder()
        SetValue(Reg, "SOFTWARE\OBSAZA\OmniStore\YoStore", "PATH", "")
        ' With an empty PATH the panel is found only because the working directory holds it.
        Assert.Contains("panel started from " & PanelFolder & "/", Run(Reg, PanelFolder))
        ' The "empty" registry folder is never created, so no key exists; the run must still exit
        ' with 0 yet start nothing.
        Assert.DoesNotContain("panel started", Run(Path.Combine(Root, "empty"), Root))
    End Sub

    <Fact>
    Public Sub MapsPathsUnderYoStore()
        Using Loader As New LoaderForm()
            ' Keys under OmniStore but outside YoStore are moved under YoStore and lowercased;
            ' keys already under YoStore keep their case, and other keys are only lowercased.
            Assert.Equal("software\obsaza\omnistore\yostore\cfg", Loader.GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\Cfg"))
            Assert.Equal("SOFTWARE\OBSAZA\OmniStore\YoStore\Cfg", Loader.GetRealProductCurrentUserRegPath("SOFTWARE\OBSAZA\OmniStore\YoStore\Cfg"))
            Assert.Equal("software\microsoft\other", Loader.GetRealProductCurrentUserRegPath("SOFTWARE\Microsoft\Other"))
        End Using
    End Sub

    <Fact>
    Public Sub TellsX64FromProgramFilesX86()
        ' This is the shared in-process registry, so the value is removed again at the end to
        ' leave it absent for other tests.
        Using Key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion"), Loader As New LoaderForm()
            Key.DeleteValue("ProgramFilesDir (x86)", False)
            ' The property is read after construction and changes with the registry, so it is
            ' evaluated on each read.
            Assert.False(Loader.System_OSPlatformIsX64)
            Key.SetValue("ProgramFilesDir (x86)", "C:\Program Files (x86)")
            Assert.True(Loader.System_OSPlatformIsX64)
            Key.DeleteValue("ProgramFilesDir (x86)")
        End Using
    End Sub

End Class
