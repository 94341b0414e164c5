''' <summary>
''' Seeds a scratch registry (Mono's, pointed away from the machine's own) with one item for each
''' job, then runs the program on it once with no argument, as a user starts it.
''' </summary>
Public Class MachineFixture
    Public Const Themes = "C:\Windows\Resources\Themes\"
    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MachineSpecificTweaks.exe")
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Work As String = Path.Combine(Root, "work")
    Public ReadOnly First As (ExitCode As Integer, Output As String)

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Const C = "SYSTEM\CurrentControlSet\"
        Seed(C & "Services\AudioSrv", "DependOnService", {"RpcSs", "MMCSS"})
        Seed(C & "Services\storahci\Parameters", "ThreadPriority", 15, "ProcessorAffinityMask", 1, "IoLatencyCap", 100)
        Seed(C & "Services\storahci\Parameters\Device", "EnableHIPM", 1, "dipmMode", 1, "NcqDisabled", 1)
        Seed(C & "Services\nvlddmkm\FTS")
        Seed(C & "Services\CDPUserSvc", "Start", 2)
        Seed(C & "Services\CDPUserSvc_5f3a1", "Start", 2)
        Seed(C & "Services\Psched\Parameters\Adapters\{8E6B1C32-2D3F-4C6A-9A41-3B0D2C7E9F10}", "NonBestEffortLimit", 0)
        Seed(C & "Services\NetBT\Parameters\Interfaces\Tcpip_{8E6B1C32-2D3F-4C6A-9A41-3B0D2C7E9F10}", "NetbiosOptions", 0)
        Seed(C & "Services\LanmanServer\Parameters", "Size", 1)
        Seed(C & "Services\LanmanWorkstation\Parameters")
        Seed(C & "Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\0000", "DriverDesc", "Intel(R) UHD Graphics 630")
        Seed(C & "Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\0001", "DriverDesc", "NVIDIA GeForce GTX 1060")
        Seed(C & "Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\Properties")
        Seed("SOFTWARE\Intel\GMM")
        Seed(C & "Control\Class\{4d36e96c-e325-11ce-bfc1-08002be10318}\0000\PowerSettings")
        Seed(C & "Control\PriorityControl", "IRQ8Priority", 1, "Win32PrioritySeparation", 38)
        Seed(C & "Control\Class\{71a27cdd-812a-11d0-bec7-08002be2092f}", "LowerFilters", {"fvevol", "iorate", "rdyboost"})
        Seed(C & "Control\Class\{4d36e972-e325-11ce-bfc1-08002be10318}\0001\Linkage",
             "FilterList", {"a-{B5F4D659-7DAA-4565-8E41-BE220ED60542}", "a-{430BDADD-BAB0-41AB-A369-94B67FA5BE0A}", "a-b", "a-b"},
             "UpperBind", {"Tcpip", "NdisUio"})
        Seed(C & "Enum\SCSI\Disk\1\Device Parameters\StorPort", "EnableIdlePowerManagement", 1)
        Seed(C & "Enum\SCSI\Disk\1\Device Parameters\Interrupt Management\Affinity Policy", "AssignmentSetOverride", New Byte() {1})
        Seed(C & "Enum\SCSI\Disk\1\Device Parameters\Interrupt Management\Affinity Policy - Temporal")
        Seed(C & "Control\Class\{4d36e96e-e325-11ce-bfc1-08002be10318}\0000")
        Seed(C & "Control\Class\{4d36e96e-e325-11ce-bfc1-08002be10318}\0001")
        Seed(C & "Control\Class\{4d36e96e-e325-11ce-bfc1-08002be10318}\Properties")
        Seed(C & "Control\Session Manager\Executive")
        Seed("SOFTWARE\Microsoft\Avalon.Graphics")
        Seed("SOFTWARE\WOW6432Node\Microsoft\Avalon.Graphics")
        ' HKCU lies under the test host's HOME (test.runsettings), which outlives a run.
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Microsoft\Avalon.Graphics", False)
        Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Avalon.Graphics").Close()

        Directory.CreateDirectory(Work)
        File.WriteAllText(Path.Combine(Work, Themes & "aero\aerolite.msstyles"), "")
        File.WriteAllText(Path.Combine(Work, Themes & "aero.theme"), "Path=%ResourceDir%\Themes\Aero\Aero.msstyles")
        File.WriteAllText(Path.Combine(Work, Themes & "Light.theme"), "Light=%ResourceDir%\Themes\Aero\Aero.msstyles")
        First = Start(Work, Root)
    End Sub

    Private Shared Sub Seed(path As String, ParamArray values As Object())
        Using k = Registry.LocalMachine.CreateSubKey(path)
            For i = 0 To values.Length - 1 Step 2
                k.SetValue(values(i), values(i + 1))
            Next
        End Using
    End Sub

    ''' <summary>Runs the exe under mono in work on HKLM under machine, stubs/ first on PATH; HKCU is the test host's.</summary>
    Public Shared Function Start(work As String, machine As String, ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Directory.CreateDirectory(work)
        Dim info As New ProcessStartInfo("mono", """" & Exe & """ " & String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = work}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(machine, "registry")
        info.EnvironmentVariables("PATH") = Stubs & ":" & Environment.GetEnvironmentVariable("PATH")
        Using p = Process.Start(info)
            ' bcdedit and netsh inherit the output, so this also waits for them.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function
End Class
