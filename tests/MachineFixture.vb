''' <summary>
''' Copies the stand-in machine, stubs/machine, into a scratch folder as start.sh does (HKCU into the
''' test host's HOME), then runs the program on it once with no argument, as a user starts it.
''' </summary>
Public Class MachineFixture
    Public Const Themes = "C:\Windows\Resources\Themes\"
    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MachineSpecificTweaks.exe")
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    Public Shared ReadOnly Machine As String = Path.Combine(Stubs, "machine")
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Work As String = Path.Combine(Root, "work")
    Public ReadOnly First As (ExitCode As Integer, Output As String)

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        FileIO.FileSystem.CopyDirectory(Path.Combine(Machine, "LocalMachine"), Path.Combine(Root, "registry", "LocalMachine"))
        ' HKCU lies under the test host's HOME (test.runsettings), which outlives a run.
        Dim currentUser = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".mono", "registry", "CurrentUser")
        If Directory.Exists(currentUser) Then Directory.Delete(currentUser, True)
        FileIO.FileSystem.CopyDirectory(Path.Combine(Machine, "CurrentUser"), currentUser)
        ' Mono sees C:\Windows\Resources\Themes\NAME as a file of that name in the working folder.
        Directory.CreateDirectory(Work)
        Dim themeFolder = Path.Combine(Machine, "Themes")
        For Each theme In Directory.GetFiles(themeFolder, "*", SearchOption.AllDirectories)
            File.Copy(theme, Path.Combine(Work, Themes & theme.Substring(themeFolder.Length + 1).Replace("/", "\")))
        Next
        First = Start(Work, Root)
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
