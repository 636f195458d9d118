' What the program refuses before an upgrade, each with its message box and, after OK, exit code 1.
Public Class RefusalTests

    <Fact>
    Public Sub NoInstallKeyForThePortIsRefused()
        Dim run As New MachineRun("nokey")
        Assert.Contains("window: SQL Express Upgrade", run.Output) ' its Shown handler started BeginUpdate
        Assert.Contains("message: Failed to determine install location!", run.Output)
        Assert.Equal(1, run.ExitCode)
    End Sub

    <Fact>
    Public Sub RandomPasscodeEncryptionIsRefused()
        Dim run As New MachineRun("random") ' found only under the port in port.txt
        Assert.Contains("message: Database is encrypted with random password - Unable to upgrade 2014!", run.Output)
        Assert.Equal(1, run.ExitCode)
    End Sub

    <Fact>
    Public Sub NoInstanceAndNoDetachedFilesIsRefused()
        Dim run As New MachineRun("noinstance")
        Assert.Contains("message: Failed to determine installed SQL Instance", run.Output)
        Assert.Contains("Unable to determine existing SQL instance.", run.Log())
        Assert.Equal(1, run.ExitCode)
    End Sub
End Class

' The upgrade of an instance that NetLib does not encrypt.
Public Class UpgradeTests

    <Fact>
    Public Sub PlainUpgradeInstallsSql2014()
        Dim run As New MachineRun("plain")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("SQL Install Finished Successfully", run.Log())
        Assert.EndsWith("FINISHED: SQL2014Upgrade completed.", run.Log().TrimEnd())
        Assert.StartsWith("12.", run.RegistryValue("SOFTWARE\Microsoft\Microsoft SQL Server\COSSNET9123\MSSQLServer\CurrentVersion", "CurrentVersion"))
        Assert.Contains("ended service mssql$cossnet9123", run.Output) ' running until run.sh ended it
    End Sub

    <Fact>
    Public Sub Sql2014AlreadyInstalledIsDone()
        Dim run As New MachineRun("2014")
        Assert.Equal(0, run.ExitCode)
        Assert.EndsWith("SQL 2014 is already installed - Done", run.Log().TrimEnd())
        Assert.False(File.Exists(Path.Combine(run.Machine, "coss/Upgrade/SQLEXPR2014SP1_x86_ENU.exe")))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsLoggedAndShown()
        Const Failure = "The SQL2014Upgrade program encountered the following error: The remote server returned an error: (404)"
        Dim run As New MachineRun("nodownload")
        Assert.Contains("message: " & Failure, run.Output)
        Assert.Contains(Failure, run.Log().TrimEnd().Split(ControlChars.Lf).Last())
        Assert.Equal(1, run.ExitCode)
    End Sub
End Class

' The NetLib-encrypted database moved onto a newly installed, encrypted SQL 2014 instance.
Public Class EncryptedUpgradeTests

    <Fact>
    Public Sub EncryptedUpgradeReinstallsAndReattaches()
        Dim run As New MachineRun("encrypted")
        Assert.Equal(0, run.ExitCode)
        Dim log = run.Log()
        Dim position = 0
        For Each strStep In {"Netlib Encryption Detected", "Uninstalling old SQL Server instance", "Downloading", "SQL Install Finished Successfully",
                             "Stopping Service", "Creating Profile Succeeded", "File Encrypt 1 Succeeded", "File Encrypt 2 Succeeded", "Restoring Original Database",
                             "Starting Service", "Re-attaching Original Database", "CREATE LOGIN", "ALTER USER", "FINISHED"}
            position = log.IndexOf(strStep, position)
            Assert.True(position >= 0, strStep & " is not logged in its place")
        Next
        Assert.Equal(6, File.ReadAllLines(Path.Combine(run.Machine, "coss/Upgrade/SQL.INI")).Length)
        Assert.False(Directory.Exists(run.InstanceDir("MSSQL10_50")))
        Dim instance = run.InstanceDir("MSSQL12")
        For Each strMaster In {"master.mdf", "mastlog.ldf"} ' the setup stand-in wrote the instance's name in them
            Assert.DoesNotContain("COSSNET9123", File.ReadAllText(instance & "/MSSQL/Data/" & strMaster))
        Next
        Assert.True(File.Exists(instance & "/MSSQL/Binn/secservr.sec"))
        AssertAttached(instance)
        Assert.EndsWith("\Binn\secservr.exe"" -sCOSSNET9123", run.RegistryValue("SYSTEM\CurrentControlSet\services\MSSQL$COSSNET9123", "ImagePath"))
        Assert.Contains("ended service mssql$cossnet9123", run.Output)
    End Sub

    <Fact>
    Public Sub ResumeInstallsAndAttachesDetachedFiles()
        Dim run As New MachineRun("detached")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Found detached database files", run.Log())
        AssertAttached(run.InstanceDir("MSSQL12"))
    End Sub

    <Fact>
    Public Sub FailedUninstallStopsAndKeepsTheOldInstance()
        Dim run As New MachineRun("uninstallfails")
        Assert.Contains("message: SQL Uninstall Failed, exit code: 1", run.Output)
        Assert.True(Directory.Exists(run.InstanceDir("MSSQL10_50")))
        Assert.Equal(1, run.ExitCode)
    End Sub

    <Fact>
    Public Sub ExistingLoginIsLoggedAndStillMapped()
        Dim run As New MachineRun("login")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("already exists", run.Log())
        AssertAttached(run.InstanceDir("MSSQL12"))
    End Sub

    ' The engine's catalog holds the database from the instance's Data folder and its new login, and the
    ' database's user is mapped to that login's SID.
    Private Sub AssertAttached(ByVal instance As String)
        Dim catalog = File.ReadAllLines(instance & "/MSSQL/Data/catalog.txt").Select(Function(line) line.Split(ControlChars.Tab)).ToList()
        Dim database = catalog.Single(Function(entry) entry(0) = "DATABASE")
        Assert.Equal("COSSNET9123", database(1))
        Assert.EndsWith("MSSQL12.COSSNET9123\MSSQL\Data\COSSNET9123.mdf", database(2))
        Assert.True(File.Exists(instance & "/MSSQL/Data/COSSNET9123_log.ldf"))
        Dim login = catalog.Single(Function(entry) entry(0) = "LOGIN" AndAlso entry(1) = "COSSNET9123")
        Assert.Equal("USER" & vbTab & "COSSNET9123" & vbTab & login(2), File.ReadAllText(instance & "/MSSQL/Data/COSSNET9123.mdf").TrimEnd())
    End Sub
End Class
