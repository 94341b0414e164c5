''' <summary>One test for each job of shared/jobs.md, then the rules those jobs rest on.</summary>
Public Class JobTests
    Implements IClassFixture(Of MachineFixture)
    ''' <summary>
    ''' Every HKLM path below is built on this control-set prefix, so each path is relative to the
    ''' root key and opened through `Value` or `OpenSubKey`.
    ''' </summary>
    Private Const C = "SYSTEM\CurrentControlSet\"
    ''' <summary>
    ''' Job15 and the second-run test read the same key through this one path, so the values one
    ''' test checks are the values the other compares across runs.
    ''' </summary>
    Private Const Linkage = C & "Control\Class\{4d36e972-e325-11ce-bfc1-08002be10318}\0001\Linkage"
    ''' <summary>
    ''' The fixture sets MONO_REGISTRY_PATH in this test process before any test reads the registry,
    ''' so Mono resolves this key to the registry the program wrote under the fixture's root folder.
    ''' </summary>
    Private Shared ReadOnly HKLM As RegistryKey = Registry.LocalMachine
    ''' <summary>
    ''' xUnit builds one MachineFixture for the whole class, so the no-argument run happens once and
    ''' every Job test reads what that run, and any later rerun on the same root, left behind.
    ''' </summary>
    Private ReadOnly M As MachineFixture

    Public Sub New(machine As MachineFixture)
        M = machine
    End Sub

    ''' <summary>Opens the key afresh, so what the last run wrote is read.</summary>
    Private Shared Function Value(root As RegistryKey, path As String, name As String) As Object
        ' `OpenSubKey` returns Nothing for a missing key, and `?.` then yields Nothing, so a
        ' missing key and a missing value both come back as Nothing; `Assert.Null` cannot tell
        ' them apart. A DWORD comes back as Integer, a multi-string as String() and a binary value
        ' as Byte().
        Using k = root.OpenSubKey(path)
            Return k?.GetValue(name)
        End Using
    End Function

    <Fact>
    Public Sub Job01_TestrunExitsAtOnceWithItsCode()
        ' An empty registry: a full run would end with an exception.
        Dim empty = Path.Combine(M.Root, "testrun")
        ' Both the working folder and the machine root point at a folder with no registry, so exit
        ' code 5 shows the run stopped at the -testrun argument before reading any key.
        Assert.Equal(5, MachineFixture.Start(empty, empty, "-testrun", "5").ExitCode)
        ' A code that is not a number gives exit code 0 rather than an error.
        Assert.Equal(0, MachineFixture.Start(empty, empty, "-testrun", "x").ExitCode)
        ' The log is written into the working folder, so its absence shows the test run never
        ' started logging.
        Assert.False(File.Exists(Path.Combine(empty, "me_log.txt")))
    End Sub

    <Fact>
    Public Sub Job02_NoArgumentRunsToAllDoneAndLogsEachLine()
        Assert.Equal(0, M.First.ExitCode)
        Assert.EndsWith("All done!", M.First.Output.TrimEnd())
        ' The log must match standard output character for character, so every printed line is
        ' also logged, in the same order.
        Assert.Equal(M.First.Output, File.ReadAllText(Path.Combine(M.Work, "me_log.txt")))
    End Sub

    <Fact>
    Public Sub Job03_ReturnRunsAndExitsWithItsCode()
        Dim rerun = Path.Combine(M.Root, "return")
        ' The working folder is new, but the machine root is the fixture's, so this run works on
        ' the registry the first run already changed.
        Dim run = MachineFixture.Start(rerun, M.Root, "-return", "3")
        Assert.Equal(3, run.ExitCode)
        Assert.EndsWith("All done!", run.Output.TrimEnd())
        Assert.Equal(0, MachineFixture.Start(rerun, M.Root, "-return", "x").ExitCode)
    End Sub

    <Fact>
    Public Sub Job04_MissingKeyEndsTheRunBeforeAllDone()
        Dim empty = Path.Combine(M.Root, "empty")
        ' With no registry under this folder, the program fails on its first key and must exit
        ' with a nonzero code.
        Dim run = MachineFixture.Start(empty, empty)
        Assert.NotEqual(0, run.ExitCode)
        Assert.DoesNotContain("All done!", run.Output)
    End Sub

    <Fact>
    Public Sub Job05_AudioSrvLeavesMMCSS()
        ' A multi-string comes back as String(), and `Assert.Equal` compares it element by
        ' element, so the order and count of dependencies must match exactly.
        Assert.Equal({"AudioEndpointBuilder", "RpcSs"}, Value(HKLM, C & "Services\AudioSrv", "DependOnService"))
    End Sub

    <Fact>
    Public Sub Job06_ServiceParametersAndDeviceIdleValues()
        Dim params = C & "Services\storahci\Parameters"
        Assert.Null(Value(HKLM, params, "ThreadPriority"))
        Assert.Null(Value(HKLM, params, "ProcessorAffinityMask"))
        ' The value is 0 under storahci, while the next line requires IoLatencyCap to be gone
        ' under LanmanServer.
        Assert.Equal(0, Value(HKLM, params, "IoLatencyCap"))
        Assert.Null(Value(HKLM, C & "Services\LanmanServer\Parameters", "IoLatencyCap"))
        Assert.Equal(0, Value(HKLM, params & "\Device", "EnableHIPM"))
        Assert.Equal(0, Value(HKLM, params & "\Device", "EnableDIPM"))
        Assert.Equal(1, Value(HKLM, params & "\Device", "NcqDisabled"))
    End Sub

    <Fact>
    Public Sub Job07_FtsServiceGetsLowLatencyValues()
        Dim service = C & "Services\nvlddmkm"
        Using key = HKLM.OpenSubKey(service)
            ' Start and the 21 low latency values.
            Assert.Equal(22, key.ValueCount)
        End Using
        ' The value name keeps `%dispnum%` literally; nothing expands it.
        Assert.Equal(1, Value(HKLM, service, "Display%dispnum%_PipeOptimizationEnable"))
        Assert.Equal(32, Value(HKLM, service, "PciLatencyTimerControl"))
        Assert.Equal(1, Value(HKLM, service & "\FTS", "EnableRID61684"))
    End Sub

    <Fact>
    Public Sub Job08_PerUserCdpServicesAreDisabled()
        ' The per-user instance with a suffix is disabled with 4, while the template without a
        ' suffix keeps 2.
        Assert.Equal(4, Value(HKLM, C & "Services\CDPUserSvc_5f3a1", "Start"))
        Assert.Equal(2, Value(HKLM, C & "Services\CDPUserSvc", "Start"))
    End Sub

    <Fact>
    Public Sub Job09_PschedAdaptersAreRemoved()
        Using adapters = HKLM.OpenSubKey(C & "Services\Psched\Parameters\Adapters")
            ' The Adapters key itself must survive, since a missing key would make `adapters`
            ' Nothing; only its subkeys are removed.
            Assert.Empty(adapters.GetSubKeyNames())
        End Using
    End Sub

    <Fact>
    Public Sub Job10_NumericDisplayInstancesGetLowLatency()
        Dim display = C & "Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\"
        ' The instance number maps to the display number plus one: instance 0000 gets Display1 and
        ' instance 0001 gets Display2.
        Assert.Equal(1, Value(HKLM, display & "0000", "Display1_PipeOptimizationEnable"))
        Assert.Equal(1, Value(HKLM, display & "0001", "Display2_PipeOptimizationEnable"))
        Assert.Equal(0, Value(HKLM, display & "0001", "Acceleration.Level"))
        Assert.Equal(16898, Value(HKLM, display & "0000", "ACPowerPolicyVersion"))
        Assert.Null(Value(HKLM, display & "0001", "ACPowerPolicyVersion"))
        ' Properties is not a numeric instance, so it gets no values.
        Assert.Null(Value(HKLM, display & "Properties", "Acceleration.Level"))
    End Sub

    <Fact>
    Public Sub Job11_IntelGmmSegmentSize()
        Assert.Equal(4132, Value(HKLM, "SOFTWARE\Intel\GMM", "DedicatedSegmentSize"))
    End Sub

    <Fact>
    Public Sub Job12_SoundIdleIsDisabled()
        Dim power = C & "Control\Class\{4d36e96c-e325-11ce-bfc1-08002be10318}\0000\PowerSettings"
        For Each name In {"ConservationIdleTime", "IdlePowerState", "PerformanceIdleTime"}
            ' A binary value comes back as Byte(), compared element by element against four bytes
            ' of 255.
            Assert.Equal(New Byte() {255, 255, 255, 255}, Value(HKLM, power, name))
        Next
    End Sub

    <Fact>
    Public Sub Job13_IrqPriorityValuesAreRemoved()
        Assert.Null(Value(HKLM, C & "Control\PriorityControl", "IRQ8Priority"))
        ' Removing the IRQ value must leave the other values in the same key in place.
        Assert.Equal(38, Value(HKLM, C & "Control\PriorityControl", "Win32PrioritySeparation"))
    End Sub

    <Fact>
    Public Sub Job14_LowerFiltersLoseIorateAndRdyboost()
        ' The whole filter list must now be exactly one entry.
        Assert.Equal({"fvevol"}, Value(HKLM, C & "Control\Class\{71a27cdd-812a-11d0-bec7-08002be2092f}", "LowerFilters"))
    End Sub

    <Fact>
    Public Sub Job15_FilterListAndUpperBind()
        Assert.Equal({"{8E6B1C32-2D3F-4C6A-9A41-3B0D2C7E9F10}-{5CBF81BF-5055-47CD-9055-A76B2B4E3697}-0000"}, Value(HKLM, Linkage, "FilterList"))
        Assert.Equal({"Tcpip", "NdisUio", "Tcpip6"}, Value(HKLM, Linkage, "UpperBind"))
    End Sub

    <Fact>
    Public Sub Job16_NetbiosOptionsOnEachInterface()
        ' The interface key is named Tcpip_ plus the GUID that also starts the FilterList entry in
        ' Job15.
        Assert.Equal(1, Value(HKLM, C & "Services\NetBT\Parameters\Interfaces\Tcpip_{8E6B1C32-2D3F-4C6A-9A41-3B0D2C7E9F10}", "NetbiosOptions"))
    End Sub

    <Fact>
    Public Sub Job17_DeviceIdleAndInterruptPolicy()
        Dim device = C & "Enum\SCSI\Disk&Ven_NVMe&Prod_Samsung_SSD_970\5&1f7b3b1&0&000000\Device Parameters\"
        Assert.Equal(0, Value(HKLM, device & "StorPort", "EnableIdlePowerManagement"))
        Assert.Equal(3, Value(HKLM, device & "Interrupt Management\Affinity Policy", "DevicePolicy"))
        Assert.Equal(3, Value(HKLM, device & "Interrupt Management\Affinity Policy", "DevicePriority"))
        Assert.Null(Value(HKLM, device & "Interrupt Management\Affinity Policy", "AssignmentSetOverride"))
    End Sub

    <Fact>
    Public Sub Job18_LiteThemesAreWritten()
        ' On Mono the backslashes in Themes are not separators, so theme plus a file name is one
        ' flat file name inside the working folder, as the fixture copied it.
        Dim theme = Path.Combine(M.Work, MachineFixture.Themes)
        Dim source = Path.Combine(MachineFixture.Machine, "Themes")
        ' Each lite theme must be the source theme with only the case-sensitive text Aero.msstyles
        ' replaced.
        Assert.Equal(File.ReadAllText(Path.Combine(source, "aero.theme")).Replace("Aero.msstyles", "Aerolite.msstyles"), File.ReadAllText(theme & "aerolite.theme"))
        Assert.Equal(File.ReadAllText(Path.Combine(source, "Light.theme")).Replace("Aero.msstyles", "Aerolite.msstyles"), File.ReadAllText(theme & "lightlite.theme"))
    End Sub

    <Fact>
    Public Sub Job19_TextIsEnhancedForEachNumericMonitor()
        Dim avalon = "SOFTWARE\Microsoft\Avalon.Graphics\DISPLAY"
        ' The same checks run on both HKLM views and on HKCU, which is the test host's HOME
        ' registry the fixture reset.
        For Each key In {(HKLM, avalon), (HKLM, "SOFTWARE\WOW6432Node\Microsoft\Avalon.Graphics\DISPLAY"), (Registry.CurrentUser, avalon)}
            Assert.Equal(100, Value(key.Item1, key.Item2 & "2", "ClearTypeLevel"))
            Assert.Equal(1600, Value(key.Item1, key.Item2 & "1", "GammaLevel"))
            Assert.Equal(6, Value(key.Item1, key.Item2 & "1", "TextContrastLevel"))
            ' No key 3 may be created, so only monitor numbers that already exist get values.
            Assert.Null(key.Item1.OpenSubKey(key.Item2 & "3"))
        Next
    End Sub

    <Fact>
    Public Sub Job20_WorkerThreadsFollowProcessorCount()
        ' The program runs on the same host as the tests, so its processor count is this process's
        ' count.
        Assert.Equal(Environment.ProcessorCount, Value(HKLM, C & "Control\Session Manager\Executive", "AdditionalDelayedWorkerThreads"))
        Assert.Equal(Environment.ProcessorCount, Value(HKLM, C & "Services\LanmanServer\Parameters", "MaxWorkItems"))
        Assert.Equal(Environment.ProcessorCount, Value(HKLM, C & "Services\LanmanWorkstation\Parameters", "MaxThreads"))
    End Sub

    <Fact>
    Public Sub Job21_BcdeditAndNetshKeepTheirSettings()
        Dim bcd = File.ReadAllLines(Path.Combine(M.Work, "bcdedit.txt"))
        ' bcdedit.txt is written into the working folder by the bcdedit found first on PATH, under
        ' stubs.
        Assert.Contains("numproc " & Environment.ProcessorCount, bcd)
        Assert.Contains("maxproc Yes", bcd)
        ' The worker count is capped at 16: with 8 processors the line reads 8, with 32 it reads
        ' 16, and it must be the only line.
        Assert.Equal({"loopbackworkercount=" & Math.Min(Environment.ProcessorCount, 16)}, File.ReadAllLines(Path.Combine(M.Work, "netsh.txt")))
    End Sub

    <Fact>
    Public Sub SecondRunLeavesFilterListAndUpperBindAsTheFirstLeftThem()
        ' The values are captured before the rerun, which uses the same registry root.
        Dim before = {Value(HKLM, Linkage, "FilterList"), Value(HKLM, Linkage, "UpperBind")}
        Dim run = MachineFixture.Start(Path.Combine(M.Root, "rerun"), M.Root)
        ' xUnit compares the nested string arrays element by element, so both lists must be
        ' unchanged in content and order.
        Assert.Equal(before, {Value(HKLM, Linkage, "FilterList"), Value(HKLM, Linkage, "UpperBind")})
        ' These messages must not appear on a second run.
        Assert.DoesNotContain("Disabling QoS", run.Output)
        Assert.DoesNotContain("Fixing Teredo", run.Output)
    End Sub
End Class
