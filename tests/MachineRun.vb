Imports System.Diagnostics
Imports System.Text.RegularExpressions

' Tests start run.sh one at a time: each lays out its stand-in machine and engines share UDP port 1434.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One run of the program as the README's start command runs it (run.sh): a fresh stand-in COSS machine for
' port 9123, the program started from its folder, its message boxes answered, all it started then ended.
Public Class MachineRun
    Public Const Port As String = "9123"
    Public ReadOnly Machine As String
    Public ReadOnly Output As String
    Public ReadOnly ExitCode As Integer

    Public Sub New(ByVal machineVariant As String)
        Machine = Path.Combine(Path.GetTempPath(), "sqlexpr2014upgrade-" & machineVariant)
        Dim info As New ProcessStartInfo("bash", String.Join(" ", "run.sh", machineVariant, Machine, Port))
        info.WorkingDirectory = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables.Remove("DISPLAY") ' run.sh then runs it under its own Xvfb and answers its boxes
        Using runner = Process.Start(info)
            Dim reading = runner.StandardOutput.ReadToEndAsync()
            If Not runner.WaitForExit(900000) Then
                runner.Kill()
                Assert.Fail("run.sh did not end within 15 minutes")
            End If
            Output = reading.Result
        End Using
        ExitCode = CInt(Regex.Match(Output, "exit code: (\d+)").Groups(1).Value)
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Machine, "coss/Install/Logs/SQL2014Upgrade.log"))
    End Function

    ' A value of the machine's HKLM key, read from where Mono keeps it.
    Public Function RegistryValue(ByVal key As String, ByVal name As String) As String
        Dim values = XDocument.Load(Path.Combine(Machine, "registry/LocalMachine", key.ToLowerInvariant().Replace("\", "/"), "values.xml"))
        Return values.Root.Elements().First(Function(value) value.@name = name).Value
    End Function

    ' The folder of the instance COSSNET9123 as installed with that version's id prefix.
    Public Function InstanceDir(ByVal prefix As String) As String
        Return Path.Combine(Machine, "pf/Microsoft SQL Server", prefix & ".COSSNET" & Port)
    End Function
End Class
