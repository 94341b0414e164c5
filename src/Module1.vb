' Applies a fixed set of Windows registry, theme-file and boot/network settings with administrator
' rights, then exits with a chosen code. Main walks several areas one after another: service keys,
' display, media, volume, network and monitor device classes, the Enum device tree, and a few
' single keys. It writes DWORD, binary and multi-string values, and deletes values and subkeys
' that match name patterns. The writable Services key opened at the start is reused for QoS
' adapters and LanmanServer/LanmanWorkstation near the end. Every change is reported through
' WriteLog. The last steps launch bcdedit and netsh.
Imports Microsoft.Win32
Imports System
Module Module1
    ''' <summary>
    ''' Echoes each message to the console and appends it with a newline to me_log.txt in the
    ''' current directory. Any exception is swallowed, so logging never stops a run. If the console
    ''' write throws, the file append for that message is skipped too.
    ''' </summary>
    Public Sub WriteLog(str As String)
        Try
            Console.WriteLine(str)
            My.Computer.FileSystem.WriteAllText("me_log.txt", str & Environment.NewLine, True)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' DWORD values written both to every service that has an FTS subkey and to every numbered
    ''' display-class instance. A name containing %dispnum% gets the adapter number substituted only
    ''' in the display-class loop.
    ''' </summary>
    Private LowLatencyValues As New Dictionary(Of String, UInteger) From {
        {"UseGpuTimer", 1},
        {"RmGpsPsEnablePerCpuCoreDpc", 1},
        {"PowerSavingTweaks", 0},
        {"DisableWriteCombining", 1},
        {"EnableRuntimePowerManagement", 0},
        {"PrimaryPushBufferSize", 1},
        {"FlTransitionLatency", 0},
        {"D3PCLatency", 0},
        {"RMDeepLlEntryLatencyUsec", 0},
        {"PciLatencyTimerControl", 32},
        {"Node3DLowLatency", 1},
        {"LOWLATENCY", 1},
        {"RmDisableRegistryCaching", 1},
        {"RMDisablePostL2Compression", 1},
        {"RmFbsrPagedDMA", 0},
        {"AdaptiveVsyncEnable", 0},
        {"AllowDeepCStates", 0},
        {"DisableGDIAcceleration", 0},
        {"DisablePFonDP", 1},
        {"Disable_OverlayDSQualityEnhancement", 1},
        {"Display%dispnum%_PipeOptimizationEnable", 1}
    }

    ''' <summary>
    ''' Only "-testrun N" and "-return N" are recognised, and each needs exactly two arguments. Any
    ''' other argument list runs all the changes and exits with 0.
    ''' </summary>
    Public Sub Main(ByVal args As String())
        ' Test mode exits at once with N and touches nothing. For example, "-testrun 3" exits with
        ' 3 and "-testrun x" exits with 0.
        If args.Count = 2 AndAlso args(0) = "-testrun" Then
            Dim i As Integer
            Try
                i = Integer.Parse(args(1))
            Catch ex As Exception
                i = 0
            End Try

            Environment.Exit(i)
        End If


        ' Holds the exit code used by the final Environment.Exit. It stays 0 unless "-return N"
        ' parses, so "-return abc" also gives 0.
        Dim return_value As Integer = 0

        If args.Count = 2 AndAlso args(0) = "-return" Then
            Try
                return_value = Integer.Parse(args(1))
            Catch ex As Exception
                return_value = 0
            End Try
        End If

        ' Opened writable once and reused after this loop for the Psched adapters and the Lanman
        ' parameter keys.
        Dim svc = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services", True)

        ' Each service is handled in turn. A Continue For inside this loop also skips the FTS and
        ' CdpUserSvc steps further down for that same service.
        For Each subkey_name In svc.GetSubKeyNames
            Dim subkey As RegistryKey
            Try
                subkey = svc.OpenSubKey(subkey_name, True)
            Catch ex As Exception
                Continue For
            End Try

            'remove mmcss dependency from audiosrv
            If subkey_name.ToLower = "audiosrv" AndAlso subkey.GetValueNames.Contains("DependOnService", StringComparer.OrdinalIgnoreCase) Then
                Dim deps As String() = subkey.GetValue("DependOnService")
                If deps.Contains("MMCSS", StringComparer.OrdinalIgnoreCase) Then
                    Dim newDeps As New List(Of String)
                    For Each dep In deps
                        If dep.ToLower <> "mmcss" Then
                            newDeps.Add(dep)
                        End If
                    Next

                    subkey.SetValue("DependOnService", newDeps.ToArray, RegistryValueKind.MultiString)
                    WriteLog("Removing MMCSS from AudioSrv dependencies")
                End If
            End If

            If subkey.GetSubKeyNames.Contains("Parameters", StringComparer.OrdinalIgnoreCase) Then
                Dim paramsKey As RegistryKey
                Try
                    paramsKey = subkey.OpenSubKey("Parameters", True)
                Catch ex As Exception
                    ' A Parameters key that cannot be opened skips every remaining step for this
                    ' service, not just the Parameters edits.
                    Continue For
                End Try

                If paramsKey.GetValueNames.Contains("ThreadPriority", StringComparer.OrdinalIgnoreCase) Then
                    paramsKey.DeleteValue("ThreadPriority")
                    WriteLog("Deleting ThreadPriority off " & subkey_name)
                End If

                If paramsKey.GetValueNames.Contains("ProcessorAffinityMask", StringComparer.OrdinalIgnoreCase) Then
                    paramsKey.DeleteValue("ProcessorAffinityMask")
                    WriteLog("Deleting ProcessorAffinityMask off " & subkey_name)
                End If

                ' IoLatencyCap is only overwritten with 0 where it already exists; it is never
                ' created.
                If paramsKey.GetValueNames.Contains("IoLatencyCap", StringComparer.OrdinalIgnoreCase) Then
                    paramsKey.SetValue("IoLatencyCap", 0, RegistryValueKind.DWord)
                    WriteLog("Setting IoLatencyCap to 0 in " & subkey_name)
                End If

                If paramsKey.GetSubKeyNames.Contains("Device", StringComparer.OrdinalIgnoreCase) Then
                    Dim devKey As RegistryKey
                    Try
                        devKey = paramsKey.OpenSubKey("Device", True)
                    Catch ex As Exception
                        ' Jumps to the next service, so a failure here also skips this service's
                        ' FTS and CdpUserSvc handling.
                        Continue For
                    End Try

                    For Each key In devKey.GetValueNames
                        ' Matching is by case-insensitive substring, so any value name containing
                        ' "hipm" or "dipm" is set to 0, whatever its prefix or suffix.
                        If key.ToLower.Contains("hipm") Or key.ToLower.Contains("dipm") Then
                            devKey.SetValue(key, 0, RegistryValueKind.DWord)
                            WriteLog("Disabling " & key & " in " & subkey_name)
                        End If
                    Next

                End If
            End If

            ' The dictionary values go on the service key itself, not on FTS, and their names are
            ' written as they stand, without %dispnum% replacement. Only EnableRID61684 is written
            ' inside FTS.
            If subkey.GetSubKeyNames.Contains("FTS", StringComparer.OrdinalIgnoreCase) Then
                For Each kvp In LowLatencyValues
                    subkey.SetValue(kvp.Key, kvp.Value, RegistryValueKind.DWord)
                Next
                WriteLog("Enabling Low Latency in NVIDIA Driver")
                subkey.OpenSubKey("FTS", True).SetValue("EnableRID61684", 1, RegistryValueKind.DWord)
                WriteLog("Enabling SILK Option in NVIDIA Control Panel")
            End If

            ' Matches only names containing "cdpusersvc" (any case) together with an underscore,
            ' so the base CdpUserSvc entry without a suffix is left as is. Start is set to 4,
            ' which is the disabled start type.
            If subkey_name.ToLower.Contains("cdpusersvc") And subkey_name.Contains("_") Then
                subkey.SetValue("Start", 4, RegistryValueKind.DWord)
                WriteLog("Disabling " & subkey_name)
            End If
        Next


        ' The whole block is inside one Try, so a missing Psched adapters key, or any failed
        ' delete, silently ends the removal of the remaining adapters.
        Try
            Dim k = svc.OpenSubKey("Psched\Parameters\Adapters", True)
            For Each adapter In k.GetSubKeyNames
                k.DeleteSubKeyTree(adapter)
                WriteLog("Removing QoS Adapter " & adapter)
            Next
        Catch ex As Exception

        End Try

        Dim adaptersKey As RegistryKey
        ' Instances under this class key have numeric names, while other subkeys are skipped by
        ' the parse below. The parsed number is needed for the %dispnum% substitution.
        adaptersKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}", True)

        For Each subkey_name In adaptersKey.GetSubKeyNames
            Dim adapter As Integer
            Try
                ' Integer.Parse("0000") gives 0, and that value is used below as the adapter
                ' index.
                adapter = Integer.Parse(subkey_name)
            Catch ex As Exception
                Continue For
            End Try
            Dim adapterKey As RegistryKey = adaptersKey.OpenSubKey(subkey_name, True)
            Dim adapterName = subkey_name
            ' Falls back to the subkey name in log lines when there is no DriverDesc.
            If adapterKey.GetValueNames.Contains("DriverDesc", StringComparer.OrdinalIgnoreCase) Then
                adapterName = adapterKey.GetValue("DriverDesc")
            End If

            For Each kvp In LowLatencyValues
                Dim key = kvp.Key
                If key.Contains("%dispnum%") Then
                    ' Adapter index 0 maps to display 1. For example, subkey "0002" writes
                    ' "Display3_PipeOptimizationEnable".
                    key = key.Replace("%dispnum%", (adapter + 1).ToString)
                End If
                adapterKey.SetValue(key, kvp.Value, RegistryValueKind.DWord)
            Next
            WriteLog("Enabling Low Latency for video adapter " & adapterName)
            adapterKey.SetValue("Acceleration.Level", 0, RegistryValueKind.DWord)
            WriteLog("Setting Acceleration Level to 0 in " & adapterName)
            ' Only adapters whose DriverDesc, or subkey name, contains "intel" in any case get
            ' ACPowerPolicyVersion.
            If adapterName.ToLower.Contains("intel") Then
                adapterKey.SetValue("ACPowerPolicyVersion", &H4202, RegistryValueKind.DWord)
                ' The hex literal is concatenated as a number, so the log shows 16898.
                WriteLog("Setting ACPowerPolicyVersion to " & &H4202 & " for " & adapterName)
            End If
        Next

        Try
            ' The GMM key may not exist; the resulting exception is caught and the step is skipped
            ' without logging. &H1024 is hex, so both the stored value and the logged number are
            ' 4132.
            My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Intel\GMM", True).SetValue("DedicatedSegmentSize", &H1024, RegistryValueKind.DWord)
            WriteLog("Setting GMM Segment Size to " & &H1024)
        Catch ex As Exception

        End Try

        ' Four 0xFF bytes, written as the same binary value for all three idle settings below.
        Dim ff As Byte() = New Byte() {255, 255, 255, 255}
        Dim mediaKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\{4d36e96c-e325-11ce-bfc1-08002be10318}", True)

        For Each subkey_name In mediaKey.GetSubKeyNames
            Dim media As Integer
            Try
                media = Integer.Parse(subkey_name)
            Catch ex As Exception
                Continue For
            End Try
            Dim mediaInstance As RegistryKey = mediaKey.OpenSubKey(subkey_name, True)
            ' Only media-class instances with numeric names that already have a PowerSettings
            ' subkey are changed; PowerSettings is never created.
            If mediaInstance.GetSubKeyNames.Contains("PowerSettings", StringComparer.OrdinalIgnoreCase) Then
                Dim mediaName = subkey_name
                If mediaInstance.GetValueNames.Contains("DriverDesc", StringComparer.OrdinalIgnoreCase) Then
                    mediaName = mediaInstance.GetValue("DriverDesc")
                End If
                Dim mediaPower = mediaInstance.OpenSubKey("PowerSettings", True)
                mediaPower.SetValue("ConservationIdleTime", ff, RegistryValueKind.Binary)
                mediaPower.SetValue("IdlePowerState", ff, RegistryValueKind.Binary)
                mediaPower.SetValue("PerformanceIdleTime", ff, RegistryValueKind.Binary)
                WriteLog("Disabling sound idle for " & mediaName)
            End If
        Next

        Dim priorityKey As RegistryKey
        priorityKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\PriorityControl", True)

        ' GetValueNames returns an array snapshot, so deleting values inside the loop does not
        ' disturb iteration. A name must contain both "irq" and "priority" in any case, for
        ' example "IRQ8Priority".
        For Each priority In priorityKey.GetValueNames
            If priority.ToLower.Contains("irq") And priority.ToLower.Contains("priority") Then
                priorityKey.DeleteValue(priority)
                WriteLog("Removing " & priority)
            End If
        Next


        Dim volumeKey As RegistryKey
        volumeKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\{71a27cdd-812a-11d0-bec7-08002be2092f}", True)

        ' This edits LowerFilters on the class key itself, not on its instances. The list is
        ' rewritten even when no entry matched, with surviving entries kept in their original
        ' order.
        If volumeKey.GetValueNames.Contains("LowerFilters", StringComparer.OrdinalIgnoreCase) Then
            Dim filters As String() = volumeKey.GetValue("LowerFilters")
            Dim newFilters As New List(Of String)
            For Each filter In filters
                If Not filter.ToLower.Contains("iorate") AndAlso
                        Not filter.ToLower.Contains("rdyboost") Then
                    newFilters.Add(filter)
                End If
            Next
            volumeKey.SetValue("LowerFilters", newFilters.ToArray, RegistryValueKind.MultiString)
            WriteLog("Removing iorate and rdyboost filters")
        End If


        Dim networkKey As RegistryKey
        networkKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\{4d36e972-e325-11ce-bfc1-08002be10318}", True)


        ' Non-numeric subkeys are skipped. A DriverDesc, when present, is used only for log text.
        For Each subkey_name In networkKey.GetSubKeyNames
            Dim network As Integer
            Try
                network = Integer.Parse(subkey_name)
            Catch ex As Exception
                Continue For
            End Try
            Dim networkInstance As RegistryKey
            Try
                networkInstance = networkKey.OpenSubKey(subkey_name, True)
            Catch ex As Exception
                Continue For
            End Try


            Dim networkName = subkey_name
            ' Unlike the other DriverDesc checks, this Contains uses the default comparison and is
            ' case-sensitive.
            If networkInstance.GetValueNames.Contains("DriverDesc") Then
                networkName = networkInstance.GetValue("DriverDesc")
            End If

            Dim linkageKey As RegistryKey
            Try
                linkageKey = networkInstance.OpenSubKey("Linkage", True)
            Catch ex As Exception
                ' A failure to open Linkage skips both the FilterList and the UpperBind edits for
                ' this adapter.
                Continue For
            End Try

            If linkageKey.GetValueNames.Contains("FilterList", StringComparer.OrdinalIgnoreCase) Then
                Dim filterList As String() = linkageKey.GetValue("FilterList")
                Dim newFilterList As New List(Of String)
                ' Drops entries containing either of the two filter GUIDs and removes exact
                ' duplicates. For example, {A, X-{B5F4…}, A} becomes {A}.
                For Each filter In filterList
                    If Not filter.Contains("{B5F4D659-7DAA-4565-8E41-BE220ED60542}") And
                        Not filter.Contains("{430BDADD-BAB0-41AB-A369-94B67FA5BE0A}") Then
                        If Not newFilterList.Contains(filter) Then
                            newFilterList.Add(filter)
                        End If

                    End If
                Next
                ' A count difference means something was removed or deduplicated; only then is the
                ' list written back. In the example above the count drops from 3 to 1, so the
                ' write happens.
                If Not newFilterList.Count = filterList.Length Then


                    linkageKey.SetValue("FilterList", newFilterList.ToArray, RegistryValueKind.MultiString)
                    WriteLog("Disabling QoS and NdisCap for Network Adapter " & networkName)
                End If
            End If

            If linkageKey.GetValueNames.Contains("UpperBind", StringComparer.OrdinalIgnoreCase) Then
                Dim upperBinds As String() = linkageKey.GetValue("UpperBind")
                ' Applies only when Tcpip is bound and Tcpip6 is not (case-insensitive).
                ' Duplicates are dropped case-insensitively and Tcpip6 is appended last. For
                ' example, {"Tcpip","tcpip","NetBT"} becomes {"Tcpip","NetBT","Tcpip6"}.
                If upperBinds.Contains("Tcpip", StringComparer.OrdinalIgnoreCase) And
                    Not upperBinds.Contains("Tcpip6", StringComparer.OrdinalIgnoreCase) Then
                    Dim binds As New List(Of String)
                    For Each bind In upperBinds
                        If Not binds.Contains(bind, StringComparer.OrdinalIgnoreCase) Then
                            binds.Add(bind)
                        End If
                    Next
                    binds.Add("Tcpip6")
                    linkageKey.SetValue("UpperBind", binds.ToArray, RegistryValueKind.MultiString)
                    WriteLog("Fixing Teredo for " & networkName)
                End If
            End If

        Next

        Try
            ' The parent is opened read-only and each interface child is opened writable on its
            ' own. Any failure ends the NetBT step without a message.
            Dim netbt = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\NetBT\Parameters\Interfaces", False)
            For Each adapter In netbt.GetSubKeyNames
                netbt.OpenSubKey(adapter, True).SetValue("NetbiosOptions", 1, RegistryValueKind.DWord)
                WriteLog("Fixing NetBT for " & adapter)
            Next
        Catch ex As Exception

        End Try

        Dim enumKey As RegistryKey
        ' Walks Enum three levels deep (bus, device, instance) with read-only keys. Only Device
        ' Parameters and the keys below it are opened for writing.
        enumKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum", False)

        For Each bus In enumKey.GetSubKeyNames

            Dim busKey As RegistryKey
            Try
                busKey = enumKey.OpenSubKey(bus, False)
            Catch ex As Exception
                Continue For
            End Try
            For Each device In busKey.GetSubKeyNames
                Dim deviceKey As RegistryKey
                Try
                    deviceKey = busKey.OpenSubKey(device, False)
                Catch ex As Exception
                    Continue For
                End Try

                For Each instance In deviceKey.GetSubKeyNames
                    Dim instanceKey As RegistryKey
                    Try
                        instanceKey = deviceKey.OpenSubKey(instance, False)
                    Catch ex As Exception
                        Continue For
                    End Try

                    If instanceKey.GetSubKeyNames.Contains("Device Parameters", StringComparer.OrdinalIgnoreCase) Then
                        Dim devParams As RegistryKey
                        Try
                            devParams = instanceKey.OpenSubKey("Device Parameters", True)
                        Catch ex As Exception
                            Continue For
                        End Try

                        ' The bus names are compared exactly and case-sensitively with "USB" and
                        ' "PCI". The USB power values are written only when
                        ' EnhancedPowerManagementEnabled already exists.
                        If bus = "USB" AndAlso devParams.GetValueNames.Contains("EnhancedPowerManagementEnabled", StringComparer.OrdinalIgnoreCase) Then
                            devParams.SetValue("EnhancedPowerManagementEnabled", &H0, RegistryValueKind.DWord)
                            devParams.SetValue("AllowIdleIrpInD3", &H0, RegistryValueKind.DWord)

                            devParams.SetValue("fid_D1Latency", &H0, RegistryValueKind.DWord)
                            devParams.SetValue("fid_D2Latency", &H0, RegistryValueKind.DWord)
                            devParams.SetValue("fid_D3Latency", &H0, RegistryValueKind.DWord)
                            WriteLog("Disabling USB idling for " & instance & "\" & device)
                        End If

                        If devParams.GetSubKeyNames.Contains("StorPort", StringComparer.OrdinalIgnoreCase) Then
                            devParams.OpenSubKey("StorPort", True).SetValue("EnableIdlePowerManagement", &H0, RegistryValueKind.DWord)
                            WriteLog("Disabling StorPort Idling")
                        End If

                        If devParams.GetSubKeyNames.Contains("Interrupt Management", StringComparer.OrdinalIgnoreCase) Then
                            Dim intSettings = devParams.OpenSubKey("Interrupt Management", True)

                            ' Interrupt settings are touched only when both affinity-policy
                            ' subkeys already exist. For PCI devices, the MSI properties key is
                            ' created on demand.
                            If intSettings.GetSubKeyNames.Contains("Affinity Policy - Temporal", StringComparer.OrdinalIgnoreCase) AndAlso
                            intSettings.GetSubKeyNames.Contains("Affinity Policy", StringComparer.OrdinalIgnoreCase) Then

                                If bus = "PCI" Then
                                    Dim msiSettings As RegistryKey
                                    If Not intSettings.GetSubKeyNames.Contains("MessageSignaledInterruptProperties", StringComparer.OrdinalIgnoreCase) Then
                                        msiSettings = intSettings.CreateSubKey("MessageSignaledInterruptProperties", True)
                                        WriteLog("Creating MessageSignaledInterruptProperties for " & instance & "\" & device)
                                    Else
                                        msiSettings = intSettings.OpenSubKey("MessageSignaledInterruptProperties", True)

                                    End If

                                    msiSettings.SetValue("MSISupported", &H1, RegistryValueKind.DWord)
                                    WriteLog("Enabling MSI for " & instance & "\" & device)
                                    ' &H100 is 256, which matches the logged text.
                                    msiSettings.SetValue("MessageNumberLimit", &H100, RegistryValueKind.DWord)
                                    WriteLog("Setting MessageNumberLimit to 256 for " & instance & "\" & device)
                                End If

                                Dim affinityPolicy = intSettings.OpenSubKey("Affinity Policy", True)

                                ' PCI devices get DevicePolicy 5 and devices on every other bus
                                ' get 3. DevicePriority is 3 in both cases.
                                If bus = "PCI" Then
                                    affinityPolicy.SetValue("DevicePolicy", &H5, RegistryValueKind.DWord)
                                    WriteLog("Setting DevicePolicy to 5 for " & instance & "\" & device)
                                Else
                                    affinityPolicy.SetValue("DevicePolicy", &H3, RegistryValueKind.DWord)
                                    WriteLog("Setting DevicePolicy to 3 for " & instance & "\" & device)
                                End If

                                affinityPolicy.SetValue("DevicePriority", &H3, RegistryValueKind.DWord)
                                WriteLog("Setting DevicePriority to 3 for " & instance & "\" & device)

                                If affinityPolicy.GetValueNames.Contains("AssignmentSetOverride", StringComparer.OrdinalIgnoreCase) Then
                                    affinityPolicy.DeleteValue("AssignmentSetOverride")
                                    WriteLog("Deleting AssignmentSetOverride for " & instance & "\" & device)
                                End If
                            End If
                        End If
                    End If
                Next
            Next

        Next

        ' Runs only when the Aerolite style file exists. The Light variant is nested inside, so it
        ' is produced only in that case too. Both outputs overwrite any existing file, because
        ' append is False.
        If My.Computer.FileSystem.FileExists("C:\Windows\Resources\Themes\aero\aerolite.msstyles") Then
            Dim aeroTheme = My.Computer.FileSystem.ReadAllText("C:\Windows\Resources\Themes\aero.theme")
            ' Only the exact-case Aero.msstyles path string is replaced; any other text in the
            ' theme is copied unchanged.
            aeroTheme = aeroTheme.Replace("%ResourceDir%\Themes\Aero\Aero.msstyles", "%ResourceDir%\Themes\Aero\Aerolite.msstyles")
            My.Computer.FileSystem.WriteAllText("C:\Windows\Resources\Themes\aerolite.theme", aeroTheme, False)
            WriteLog("Installing Aero Lite")

            If My.Computer.FileSystem.FileExists("C:\Windows\Resources\Themes\Light.theme") Then
                Dim lightTheme = My.Computer.FileSystem.ReadAllText("C:\Windows\Resources\Themes\Light.theme")
                lightTheme = lightTheme.Replace("%ResourceDir%\Themes\Aero\Aero.msstyles", "%ResourceDir%\Themes\Aero\Aerolite.msstyles")
                My.Computer.FileSystem.WriteAllText("C:\Windows\Resources\Themes\lightlite.theme", lightTheme, False)
                WriteLog("Installing Aero Light Lite")
            End If
        End If

        Dim monitorKey As RegistryKey
        monitorKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\{4d36e96e-e325-11ce-bfc1-08002be10318}", False)
        Dim monitorCount As Integer = 0
        ' Counts numeric subkeys only. For example, "0000", "0001" and one non-numeric name give
        ' monitorCount 2.
        For Each monitor In monitorKey.GetSubKeyNames
            Try
                Integer.Parse(monitor)
                monitorCount += 1
            Catch ex As Exception

            End Try
        Next

        If monitorCount > 0 Then
            Dim avalonKeys = New List(Of RegistryKey)
            avalonKeys.Add(My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Avalon.Graphics", True))
            avalonKeys.Add(My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\Avalon.Graphics", True))
            avalonKeys.Add(My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Avalon.Graphics", True))

            For Each k In avalonKeys

                ' DISPLAY1 to DISPLAYn are created where missing and filled with the same text
                ' settings in each of the three Avalon.Graphics keys. With monitorCount 2, that
                ' makes six keys.
                For i = 1 To monitorCount
                    Dim disp As RegistryKey
                    If Not k.GetSubKeyNames.Contains("DISPLAY" & i.ToString, StringComparer.OrdinalIgnoreCase) Then
                        disp = k.CreateSubKey("DISPLAY" & i.ToString, True)
                    Else
                        disp = k.OpenSubKey("DISPLAY" & i.ToString, True)
                    End If
                    disp.SetValue("ClearTypeLevel", 100, RegistryValueKind.DWord)
                    disp.SetValue("EnhancedContrastLevel", 0, RegistryValueKind.DWord)
                    disp.SetValue("GammaLevel", 1600, RegistryValueKind.DWord)
                    disp.SetValue("GrayscaleEnhancedContrastLevel", 0, RegistryValueKind.DWord)
                    disp.SetValue("PixelStructure", 1, RegistryValueKind.DWord)
                    disp.SetValue("TextContrastLevel", 6, RegistryValueKind.DWord)
                    WriteLog("Enhancing Text for Display " & i.ToString)
                Next
            Next
        End If

        Dim executive = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Executive", True)
        ' All four thread settings equal the logical processor count. For example, 8 logical
        ' processors give 8 for each.
        executive.SetValue("AdditionalCriticalWorkerThreads", Environment.ProcessorCount, RegistryValueKind.DWord)
        executive.SetValue("AdditionalDelayedWorkerThreads", Environment.ProcessorCount, RegistryValueKind.DWord)
        svc.OpenSubKey("LanmanServer\Parameters", True).SetValue("MaxWorkItems", Environment.ProcessorCount, RegistryValueKind.DWord)
        svc.OpenSubKey("LanmanWorkstation\Parameters", True).SetValue("MaxThreads", Environment.ProcessorCount, RegistryValueKind.DWord)
        WriteLog("Setting AdditionalCriticalWorkerThreads, AdditionalDelayedWorkerThreads, MaxWorkItems and MaxThreads to " & Environment.ProcessorCount)
        WriteLog("Restricting APIC Cluster to " & (Environment.ProcessorCount + 1).ToString)
        ' The bcdedit and netsh processes are started without waiting for them, and their exit
        ' codes are not checked.
        Process.Start("bcdedit", "/set numproc " & Environment.ProcessorCount.ToString)
        WriteLog("Setting numproc to " & Environment.ProcessorCount.ToString)
        Process.Start("bcdedit", "/set maxproc Yes")
        WriteLog("Enabling maxproc")

        ' Capped at 16. For example, 24 logical processors give loopbackworkercount=16, and 4 give
        ' 4.
        Process.Start("netsh", "int ip set global loopbackworkercount=" & Math.Min(Environment.ProcessorCount, 16).ToString)
        WriteLog("Setting Loopback Worker Threads to " & Math.Min(Environment.ProcessorCount, 16).ToString)


        WriteLog("All done!")


        ' Ends with 0, or with the value given by "-return N".
        Environment.Exit(return_value)
    End Sub

End Module
