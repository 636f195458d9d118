Imports System.Net
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' A form that upgrades one local SQL Server instance to 2014 Express on a worker thread started
''' from its Shown event. BeginUpdate drives every step and shares the instance name, paths and
''' encryption flag with the helpers through the fields below. It ends the process through
''' Environment.Exit: 0 when the run finishes or 2014 is already installed, 1 on any handled
''' failure.
''' </summary>
Public Class UpdateFormResponsive

    ''' <summary>
    ''' Passphrase given to build3 (behind a Chr(1) prefix) and to N_SETKEY, so the profile and the
    ''' file key used by Encrypt_Database and Decrypt_Database come from the same text.
    ''' </summary>
    Dim gPassPhrase As String = "ENCRYPTION_PASSPHRASE_PLACEHOLDER"

#Region "Variables"
    ''' <summary>
    ''' Default port, kept when ..\port.txt cannot be read. The port is appended to the database
    ''' name, the install registry key, the service keys and the service names, so all of them
    ''' depend on this one value.
    ''' </summary>
    Dim g_strPort As String = "8082"
    ''' <summary>
    ''' Starts as a bare file name and becomes a full path under the support directory's
    ''' Install\Logs folder once BeginUpdate has read the registry. Until then WriteLog resolves it
    ''' against the current directory.
    ''' </summary>
    Dim g_strLogFile As String = "SQL2014Upgrade.log"
    ''' <summary>
    ''' Empty on a 32-bit OS and "Wow6432Node\" on a 64-bit one. It is inserted after "Software\" in
    ''' HKLM paths so the 32-bit view of those keys is read on either kind of system.
    ''' </summary>
    Dim g_strWow6432Node As String = String.Empty
    ''' <summary>
    ''' The instance name, data root and program directory come from the SQL Server registry. On the
    ''' encrypted path they are read again after the fresh install, because the new instance
    ''' registers its own values.
    ''' </summary>
    Dim g_strSQLInstanceName As String
    Dim g_strSQLInstancePath As String
    Dim g_strDatabaseName As String
    Dim g_strProgramDir As String
    ''' <summary>
    ''' Installer file name, used both to build the download URL and as the local file name in the
    ''' current directory.
    ''' </summary>
    Dim g_strExe As String = "SQLEXPR2014SP1_x86_ENU.exe"
    Dim g_strDownloadURL As String = "http://updates.example/downloads/"
    ''' <summary>
    ''' Selects between an in-place Upgrade (False) and the detach, uninstall, fresh install,
    ''' re-encrypt and re-attach path (True).
    ''' </summary>
    Dim g_blnEncrypted As Boolean = False
    ''' <summary>
    ''' Holds the exit code of the most recent setup process that BeginUpdate started.
    ''' </summary>
    Dim g_intReturnValue As Integer = 0
#End Region

#Region "SDEK"
    ''' <summary>
    ''' Flag values combined with Or into the nFlags and key attributes passed to build3 and
    ''' N_SETKEY. The combinations used here share no bits, so Or simply merges them; for example
    ''' KM_AES Or KM_32 gives &amp;H5020.
    ''' </summary>
    Const KM_PARAMSOK = &H1
    Const KM_ENCODENEW = &H80
    Const KM_HOME = &H10000
    Const KM_XML = &H100000
    Const KM_PROXY = &H200000
    Const KM_NEVERFAIL = &H400000
    Const KM_NOCRC = &H1000000
    Const KM_MASTER = &H2000000
    Const KM_LOG = &H4000000
    Const KM_BACKUP = &H8000000
    Const KM_KEY2 = &H10000000

    Const KM_AES = &H5000
    Const KM_08 = &H8
    Const KM_16 = &H10
    Const KM_32 = &H20

    Const MAX_KEYS = &H8
    Const MAX_KEY_LEN = &H20
    Const MAX_RULES_LEN = &H400

    Const B3E_BADPASSWORD = 1
    Const B3E_BADEXE = 2
    Const B3E_BADCREATE = 5
    Const B3E_SYSERROR = 6
    Const B3E_BADRULES = 9
    Const B3E_BADFLAGS = 13

    ''' <summary>
    ''' Native profile builder. Both callers pass an empty exe parameter string and an empty proxy,
    ''' and treat a return of 0 as success and any other value as an error code.
    ''' </summary>
    Declare Function build3 Lib "secbuild.dll" ( _
       ByVal cExe As String, _
       ByVal cParam As String, _
       ByVal nFlags As Integer, _
       ByVal cKey As String, _
       ByVal cProfile As String, _
       ByVal cProxy As String, _
       ByVal cRules As String, _
       ByVal reserved As Integer _
       ) As Integer

    ''' <summary>
    ''' Bound to its decorated export name. Callers treat a positive return as a key handle, which
    ''' they pass as nKeyNumber to N_ENCODEFILE and N_DECODEFILE; zero or a negative return means
    ''' failure.
    ''' </summary>
    Declare Function N_SETKEY Lib "sectools.dll" Alias "_N_SETKEY@8" (ByVal cKey As String, _
      ByVal nAttributes As Integer) As Integer
    ''' <summary>
    ''' Both this function and N_DECODEFILE return 0 on success and any other value as an error
    ''' code; callers pass "&lt;" as the target argument.
    ''' </summary>
    Declare Function N_ENCODEFILE Lib "sectools.dll" (ByVal cSource As String, ByVal cTarget As String, _
       ByVal nKeyNumber As Integer) As Integer
    Declare Function N_DECODEFILE Lib "sectools.dll" (ByVal cSource As String, ByVal cTarget As String, _
       ByVal nKeyNumber As Integer) As Integer
#End Region

    ''' <summary>
    ''' Runs on the worker thread, so every label, Show and Hide call goes through
    ''' UiThreadRunner.runUI. Order matters: read the port, locate the install, check the OS, then
    ''' check the SQL version. On the encrypted path it then detaches the database, saves the files
    ''' and uninstalls the old instance. After that it downloads and runs setup, confirms the
    ''' service is running and, on the encrypted path, re-encrypts, restores and re-attaches the
    ''' database.
    ''' </summary>
    Public Sub BeginUpdate()

        Dim strExePath As String = String.Empty
        Dim strSupportDir As String = String.Empty
        Dim strProdID As String = String.Empty
        Dim strSQLIniPath As String = Environment.CurrentDirectory & "\SQL.INI"
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing

        Try

            If Environment.Is64BitOperatingSystem Then
                g_strWow6432Node = "Wow6432Node\"
            End If

            Try
                ' Only the first line is read. Any read failure is swallowed so the default port
                ' stays in effect.
                Using objReader As New System.IO.StreamReader("..\port.txt")
                    g_strPort = objReader.ReadLine()
                End Using
            Catch
            End Try

            ' With port 8082 this is the fixed prefix followed by 8082. The same string serves as
            ' the database name, the SQL instance name and part of the service name.
            g_strDatabaseName = "COSSNET" & g_strPort
            ' Opened read-only. A missing key ends the process with code 1 before any log file
            ' exists.
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & g_strWow6432Node & "COSS\Install\" & g_strPort, False)
            If regKey Is Nothing Then
                MessageBox.Show("Failed to determine install location!", "SQL2014Upgrade", MessageBoxButtons.OK)
                Environment.Exit(1)
            End If

            ' Drops the last path segment. "C:\App\Web" becomes "C:\App", and "C:\App\Web\"
            ' becomes "C:\App\Web". A missing value makes ToString throw, which the outer catch
            ' reports.
            strSupportDir = regKey.GetValue("NEW_WEB_DIR").ToString()
            strSupportDir = strSupportDir.Remove(strSupportDir.LastIndexOf("\"))

            ' Only the literal "Y" stops the upgrade; a missing value defaults to "N", so the run
            ' continues.
            If regKey.GetValue("RANDOM_PASSCODE_ENCRYPTION", "N").ToString() = "Y" Then
                MessageBox.Show("Database is encrypted with random password - Unable to upgrade 2014!", "SQL2014Upgrade")
                Environment.Exit(1)
            End If

            regKey.Close()
            strExePath = Environment.CurrentDirectory & "\" & g_strExe

            ' CreateDirectory also creates any missing parent folders.
            If Not System.IO.Directory.Exists(strSupportDir & "\Install\Logs") Then
                System.IO.Directory.CreateDirectory(strSupportDir & "\Install\Logs")
            End If

            g_strLogFile = strSupportDir & "\Install\Logs\" & g_strLogFile
            ' Append is False here, so WriteLog deletes and recreates the file and each run starts
            ' a fresh log.
            WriteLog(g_strLogFile, "*****SQL2014 Upgrade log file*****", False)
            WriteLog(g_strLogFile, "SQLExpr2014Upgrade.exe version: " & Application.ProductVersion, True)

            ' A major version below 6 means a release older than Vista. Version 6.0 is handled
            ' next; 6.1 and later pass both checks.
            If Environment.OSVersion.Version.Major < 6 Then
                MessageBox.Show("The upgrade of this installation to SQL 2014 will not be possible." & Environment.NewLine & Environment.NewLine & _
                "Microsoft SQL Server 2014 Express is supported on the following operating systems: Windows 10, Windows 8 and Windows 7", _
                "SQL2014Upgrade - System Requirements", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                WriteLog(g_strLogFile, "XP Detected - Hard Stop since OS isn't supported", True)
                Environment.Exit(1)
            End If
            If Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0 Then
                MessageBox.Show("The upgrade of this installation to SQL 2014 will not be possible." & Environment.NewLine & Environment.NewLine & _
                "Microsoft SQL Server 2014 Express is supported on the following operating systems: Windows 10, Windows 8 and Windows 7", _
                "SQL2014Upgrade - System Requirements", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                WriteLog(g_strLogFile, "Vista Detected - Hard Stop since OS isn't supported", True)
                Environment.Exit(1)
            End If

            ' Any exception in this block, such as a missing registry key or value, is handled by
            ' the catch below rather than the outer one.
            Try
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\COSSNET" & g_strPort & "\MSSQLServer\CurrentVersion", False)
                ' Keeps the first two characters of the version: "12.0.2000.8" gives "12", and the
                ' run stops with code 0; "10.50.1600.1" gives "10", and the run continues.
                strProdID = regKey.GetValue("CurrentVersion").ToString.Remove(2)
                regKey.Close()
                If strProdID = "12" Then 'The customer is already on the latest install
                    WriteLog(g_strLogFile, "SQL 2014 is already installed - Done", True)
                    Environment.Exit(0)
                Else
                    WriteLog(g_strLogFile, "SQL 2014 is not detected - Continuing", True)
                End If

                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & g_strWow6432Node & "Microsoft\Microsoft SQL Server\Instance Names\SQL", False)
                ' The Instance Names\SQL key maps the instance name to the internal instance id,
                ' which names the Setup key read next.
                g_strSQLInstanceName = regKey.GetValue(g_strDatabaseName).ToString()
                regKey.Close()

                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & g_strWow6432Node & "Microsoft\Microsoft SQL Server\" & g_strSQLInstanceName & "\Setup", False)
                g_strSQLInstancePath = regKey.GetValue("SQLDataRoot").ToString()
                g_strProgramDir = regKey.GetValue("SqlProgramDir").ToString()
                regKey.Close()

                ' Encryption is recognised only when this log exists and contains the same success
                ' text that Encrypt_Database writes after encoding master.mdf.
                If System.IO.File.Exists(strSupportDir & "\Install\Logs\NetLibEncrypt.log") Then
                    If System.IO.File.ReadAllText(strSupportDir + "\Install\Logs\NetLibEncrypt.log").Contains("File Encrypt 1 Succeeded") Then
                        g_blnEncrypted = True

                        WriteLog(g_strLogFile, "Netlib Encryption Detected - Detaching Database...", True)

                        UiThreadRunner.runUI(Me, Sub()
                                                     lblUpdate.Text = "Preparing SQL Instance for Upgrade..."
                                                 End Sub)

                        ' The database is detached before its files are moved, because the
                        ' attached database keeps them in use.
                        Detach_Database()

                        ' The database files and secservr.exe are moved to the support directory
                        ' before the instance is uninstalled and its folder deleted. If a later
                        ' run finds no instance, the catch below finds the moved .mdf and resumes
                        ' from here.
                        System.IO.File.Move(g_strSQLInstancePath & "\Data\" & g_strDatabaseName & ".mdf", strSupportDir & "\" & g_strDatabaseName & ".mdf")
                        System.IO.File.Move(g_strSQLInstancePath & "\Data\" & g_strDatabaseName & "_log.ldf", strSupportDir & "\" & g_strDatabaseName & "_log.ldf")
                        System.IO.File.Move(g_strSQLInstancePath & "\Binn\secservr.exe", strSupportDir & "\secservr.exe")

                        UiThreadRunner.runUI(Me, Sub()
                                                     lblUpdate.Text = "Uninstalling old SQL Server instance for " & g_strDatabaseName & "..."
                                                 End Sub)

                        UiThreadRunner.runUI(Me, Sub()
                                                     Show()
                                                 End Sub)

                        WriteLog(g_strLogFile, "Uninstalling old SQL Server instance for " & g_strDatabaseName & "...", True)
                        Dim uninstallProcess As New Process()
                        ' The instance argument is rebuilt from the port rather than taken from
                        ' g_strSQLInstanceName. The setup path is built under the program
                        ' directory read from the registry.
                        uninstallProcess.StartInfo.FileName = g_strProgramDir & "100\Setup Bootstrap\SQLServer2008R2\Setup.exe"
                        uninstallProcess.StartInfo.Arguments = "/Q /ACTION=Uninstall /FEATURES=SQLEngine /InstanceName=COSSNET" & g_strPort
                        uninstallProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                        uninstallProcess.Start()

                        uninstallProcess.WaitForExit()
                        g_intReturnValue = uninstallProcess.ExitCode
                        ' A nonzero uninstall exit code stops the run before the instance folder
                        ' is deleted.
                        If g_intReturnValue <> 0 Then
                            WriteLog(g_strLogFile, "SQL Uninstall Failed, exit code: " & g_intReturnValue, True)
                            MessageBox.Show("SQL Uninstall Failed, exit code: " & g_intReturnValue, "SQL2014Upgrade")
                            Environment.Exit(1)
                        End If

                        ' Deletes recursively, including anything setup left behind in the
                        ' instance folder.
                        System.IO.Directory.Delete(g_strProgramDir & g_strSQLInstanceName, True)

                        UiThreadRunner.runUI(Me, Sub()
                                                     Hide()
                                                 End Sub)
                    End If
                End If
            Catch ex As Exception
                ' This catch is reached when the old instance's registry entries cannot be read,
                ' which is also the state after an earlier run stopped between uninstall and
                ' reinstall.
                WriteLog(g_strLogFile, ex.ToString(), True)
                WriteLog(g_strLogFile, "Unable to determine existing SQL instance.", True)
                ' Detached files in the support directory mean a previous encrypted run got past
                ' the uninstall. Setting the flag resumes with the fresh-install path.
                If System.IO.File.Exists(strSupportDir & "\" & g_strDatabaseName & ".mdf") Then
                    WriteLog(g_strLogFile, "Found detached database files, continuing with SQL Server 2014 install", True)
                    g_blnEncrypted = True
                Else
                    MessageBox.Show("Failed to determine installed SQL Instance", "SQL2014Upgrade")
                    Environment.Exit(1)
                End If
            End Try

            UiThreadRunner.runUI(Me, Sub()
                                         lblUpdate.Text = "Downloading " & g_strExe & "..."
                                     End Sub)

            UiThreadRunner.runUI(Me, Sub()
                                         Show()
                                     End Sub)

            WriteLog(g_strLogFile, "Downloading " & g_strExe & "...", True)
            Dim client As New WebClient()
            ' Overwrites any earlier download in the current directory. A network failure
            ' propagates to the outer catch and ends the run with code 1.
            client.DownloadFile(g_strDownloadURL & g_strExe, Environment.CurrentDirectory & "\" & g_strExe)

            ' The form is hidden and shown again around the install step; each call is made on the
            ' UI thread.
            UiThreadRunner.runUI(Me, Sub()
                                         Hide()
                                     End Sub)

            UiThreadRunner.runUI(Me, Sub()
                                         Show()
                                     End Sub)

            WriteLog(g_strLogFile, "Installing " & g_strExe & "...", True)
            UiThreadRunner.runUI(Me, Sub()
                                         lblUpdate.Text = "Installing " & g_strExe & "..."
                                     End Sub)

            Dim installProcess As New Process()
            installProcess.StartInfo.FileName = strExePath
            If g_blnEncrypted Then
                ' The encrypted path installs a new instance named after the database, with SQL
                ' authentication and the configuration file written below.
                installProcess.StartInfo.Arguments = "/ACTION=Install /QS /INSTANCENAME=" & g_strDatabaseName & " /ConfigurationFile=""" & strSQLIniPath & """ /SECURITYMODE=SQL /SAPWD=""SA_PASSWORD_PLACEHOLDER"" /IACCEPTSQLSERVERLICENSETERMS /UpdateEnabled=0"
                If IO.File.Exists(strSQLIniPath) Then
                    IO.File.Delete(strSQLIniPath)
                End If

                ' The configuration file is written after Arguments is set but before Start,
                ' because setup reads it when it starts. It disables TCP and named pipes and sets
                ' the service accounts.
                Dim objStream As Stream = File.Open(strSQLIniPath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                Dim objWriter = New System.IO.StreamWriter(objStream)
                objWriter.Write("FEATURES=SQLEngine" & vbNewLine)
                objWriter.Write("SQLSVCACCOUNT=""NT AUTHORITY\Network Service""" & vbNewLine)
                objWriter.Write("SQLSYSADMINACCOUNTS=""Builtin\Administrators""" & vbNewLine)
                objWriter.Write("AGTSVCACCOUNT=""NT AUTHORITY\Network Service""" & vbNewLine)
                objWriter.Write("NPENABLED=0" & vbNewLine)
                objWriter.Write("TCPENABLED=0" & vbNewLine)
                objWriter.Close()
            Else
                ' The unencrypted path upgrades the existing instance in place, keeping its
                ' databases attached.
                installProcess.StartInfo.Arguments = "/QS /ACTION=Upgrade /IACCEPTSQLSERVERLICENSETERMS /INSTANCENAME=" & g_strDatabaseName
            End If

            installProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            installProcess.Start()

            ' Blocks the worker thread until setup exits; the form stays responsive because it
            ' runs on another thread.
            installProcess.WaitForExit()
            g_intReturnValue = installProcess.ExitCode

            Dim sqlService As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("MSSQL$" & g_strDatabaseName)
            ' Success is judged by whether the instance's service is running, not by the exit
            ' code, which only appears in the error message.
            If sqlService.Status = ServiceProcess.ServiceControllerStatus.Running Then
                WriteLog(g_strLogFile, "SQL Install Finished Successfully", True)
            Else
                Throw New System.Exception("SQL Install Failed, exit code: " & installProcess.ExitCode.ToString())
            End If

            If g_blnEncrypted Then
                ' The registry is read again because the new instance's id and folders are needed
                ' to place the restored files.
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & g_strWow6432Node & "Microsoft\Microsoft SQL Server\Instance Names\SQL", False)
                g_strSQLInstanceName = regKey.GetValue(g_strDatabaseName).ToString()
                regKey.Close()

                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & g_strWow6432Node & "Microsoft\Microsoft SQL Server\" & g_strSQLInstanceName & "\Setup", False)
                g_strSQLInstancePath = regKey.GetValue("SQLDataRoot").ToString()
                g_strProgramDir = regKey.GetValue("SqlProgramDir").ToString()
                regKey.Close()

                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\MSSQL$COSSNET" & g_strPort, True)
                ' Sets the logon account that Windows uses for the new SQL service.
                regKey.SetValue("ObjectName", "NT AUTHORITY\NETWORKSERVICE")
                regKey.Close()

                WriteLog(g_strLogFile, "Encrypting Newly created Database...", True)

                ' Encrypt_Database returns 1 on failure, which converts to True here, and 0 on
                ' success.
                If Encrypt_Database() Then
                    Throw New System.Exception("File Encryption Failed")
                End If

                WriteLog(g_strLogFile, "Restoring Original Database...", True)
                ' Moves the saved original files back into the new instance's Data and Binn
                ' folders, reversing the earlier moves.
                System.IO.File.Move(strSupportDir & "\" & g_strDatabaseName & ".mdf", g_strSQLInstancePath & "\Data\" & g_strDatabaseName & ".mdf")
                System.IO.File.Move(strSupportDir & "\" & g_strDatabaseName & "_log.ldf", g_strSQLInstancePath & "\Data\" & g_strDatabaseName & "_log.ldf")
                System.IO.File.Move(strSupportDir & "\secservr.exe", g_strSQLInstancePath & "\Binn\secservr.exe")

                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\MSSQL$COSSNET" & g_strPort, True)
                ' Points the service executable at the restored secservr.exe and passes the
                ' instance through -s. For port 8082 the argument is -s followed by the prefix and
                ' 8082.
                regKey.SetValue("ImagePath", """" & g_strSQLInstancePath & "\Binn\secservr.exe"" -sCOSSNET" & g_strPort)
                regKey.Close()

                ' The service must be running before Attach_Database can connect to it.
                StartService("MSSQL$" & g_strDatabaseName)
                WriteLog(g_strLogFile, "Re-attaching Original Database...", True)
                Attach_Database(g_strSQLInstancePath & "\Data\" & g_strDatabaseName & ".mdf", g_strSQLInstancePath & "\Data\" & g_strDatabaseName & "_log.ldf")
            End If

            WriteLog(g_strLogFile, "FINISHED: SQL2014Upgrade completed.", True)

            ' Exit is called inside the Try, so a success exit never reaches the catch below.
            Environment.Exit(0)
        Catch ex As Exception
            ' Before the log path is made absolute, this message goes to a log in the current
            ' directory.
            WriteLog(g_strLogFile, "The SQL2014Upgrade program encountered the following error: " & ex.Message, True)
            MessageBox.Show("The SQL2014Upgrade program encountered the following error: " & ex.Message, "SQL2014Upgrade")
            Environment.Exit(1)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the instance's database out of service so its files can be moved. It connects to
    ''' master as sa with a 120-second connection timeout.
    ''' </summary>
    Private Sub Detach_Database()
        Dim command As New SqlCommand
        Dim sqlconn As SqlConnection
        Dim strConnect As String
        strConnect = "Server=localhost\" & g_strDatabaseName & ";User ID=sa;Password=SA_PASSWORD_PLACEHOLDER;Connection Timeout=120;Initial Catalog=master"
        sqlconn = New SqlConnection
        sqlconn.ConnectionString = strConnect
        sqlconn.Open()
        Try
            ' Switching to single-user mode with ROLLBACK IMMEDIATE disconnects other sessions, so
            ' the detach that follows is not blocked by them.
            Dim strSql As String = "alter database " & QuoteSqlName(g_strDatabaseName) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE"
            command.CommandText = strSql
            command.Connection = sqlconn
            command.ExecuteNonQuery()

            ' The second argument, 'true', tells sp_detach_db to skip updating statistics before
            ' the detach.
            strSql = "sp_detach_db '" & QuoteSqlText(g_strDatabaseName) & "', 'true'"
            command.CommandText = strSql
            command.Connection = sqlconn
            command.ExecuteNonQuery()
        Finally
            ' The connection is closed whether or not either command threw; any exception still
            ' reaches BeginUpdate's catch.
            sqlconn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the given .mdf and .ldf under the instance's database name, then creates the login
    ''' and maps the database user to it.
    ''' </summary>
    Private Sub Attach_Database(ByVal p_strMDF As String, ByVal p_strLDF As String)
        Dim command As SqlCommand
        Dim sqlconn As SqlConnection = Nothing
        Dim strConnect As String
        Dim strSql As String
        Try
            command = New SqlCommand
            strConnect = "Server=localhost\" & g_strDatabaseName & ";User ID=sa;Password=SA_PASSWORD_PLACEHOLDER;Connection Timeout=120;Initial Catalog=master"
            sqlconn = New SqlConnection
            sqlconn.ConnectionString = strConnect
            sqlconn.Open()
            command.Connection = sqlconn

            ' For example, "C:\D\x.mdf" and "C:\D\x_log.ldf" produce CREATE DATABASE [name] ON
            ' (FILENAME = N'C:\D\x.mdf'), (FILENAME = N'C:\D\x_log.ldf') FOR ATTACH.
            strSql = "CREATE DATABASE " & QuoteSqlName(g_strDatabaseName) & " ON ( FILENAME = N'" & QuoteSqlText(p_strMDF) & "' ), ( FILENAME = N'" & QuoteSqlText(p_strLDF) & "' ) FOR ATTACH"
            UpdateLog("SQL to run: " & strSql)
            command.CommandText = strSql
            Try
                command.ExecuteNonQuery()
            Catch ex As Exception When InStr(ex.Message, "already exists") > 0
                WriteLog(g_strLogFile, "Response: " & ex.Message, True)
            End Try

            ' The login password is a fixed text followed by the port, with single quotes doubled.
            strSql = "CREATE LOGIN " & QuoteSqlName(g_strDatabaseName) & " WITH PASSWORD = '" & QuoteSqlText("LOGIN_PASSWORD_PLACEHOLDER" & g_strPort) & "'"
            WriteLog(g_strLogFile, "CREATE LOGIN " & g_strDatabaseName, True)
            command.CommandText = strSql
            Try
                command.ExecuteNonQuery()
            Catch ex As Exception When InStr(ex.Message, "already exists") > 0
                WriteLog(g_strLogFile, "Response: " & ex.Message, True)
            End Try

            ' USE switches the connection to the attached database, so the following ALTER USER
            ' acts on that database's user.
            strSql = "USE " & QuoteSqlName(g_strDatabaseName)
            command.CommandText = strSql
            command.ExecuteNonQuery()

            ' Maps the database user, attached from another server, to the login just created or
            ' found.
            strSql = "ALTER USER " & QuoteSqlName(g_strDatabaseName) & " WITH LOGIN = " & QuoteSqlName(g_strDatabaseName)
            WriteLog(g_strLogFile, "ALTER USER " & g_strDatabaseName, True)
            command.CommandText = strSql
            command.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors from USE and ALTER USER are also tolerated when they contain "already
            ' exists". Any other error is rethrown with an "ERROR: " prefix and only its message.
            If InStr(ex.Message, "already exists") > 0 Then
                WriteLog(g_strLogFile, "Response: " & ex.Message, True)
            Else
                Throw New System.Exception("ERROR: " & ex.Message)
            End If
        Finally
            If sqlconn IsNot Nothing Then sqlconn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Brackets an identifier and doubles any closing bracket, so "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Function QuoteSqlName(ByVal p_strName As String) As String
        Return "[" & Replace(p_strName, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a quoted literal, so "O'Brien" becomes "O''Brien"; the
    ''' caller supplies the surrounding quotes.
    ''' </summary>
    Private Function QuoteSqlText(ByVal p_strText As String) As String
        Return Replace(p_strText, "'", "''")
    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 on any failure. It stops the SQL service, builds a profile for
    ''' sqlservr.exe with build3, sets the key, then encodes master.mdf and mastlog.ldf in that
    ''' order. The service is not restarted here.
    ''' </summary>
    Private Function Encrypt_Database()
        Dim strExePath As String = g_strSQLInstancePath & "\Binn\sqlservr.exe"

        Dim cExeParam As String = ""
        Dim nFlags As Integer = KM_PARAMSOK Or KM_ENCODENEW Or KM_AES Or KM_32 Or KM_NOCRC Or KM_MASTER
        Dim cKey As String = Chr(1) & gPassPhrase
        Dim cProfile As String = g_strSQLInstancePath & "\Binn\secservr.sec"
        Dim cRules As String = Chr(1) & "+*.*#1;-temp*.*"
        Dim intResult As Integer

        ' The service is stopped first so the master files are not held open while they are
        ' encoded.
        StopService("MSSQL$" & g_strDatabaseName)

        Try
            Dim prefixChar As String

            UpdateLog("Executing build3 to create profile...")

            intResult = build3(strExePath, cExeParam, nFlags, cKey, cProfile, "", cRules, 0)

            If intResult <> 0 Then
                Throw New System.Exception("Creating Profile Failed with Error Code:" & intResult)
            End If

            ' A zero result alone is not accepted; the profile file must also exist afterwards.
            If System.IO.File.Exists(cProfile) = True Then
                UpdateLog("Creating Profile Succeeded! Result = " & intResult)
            Else
                Throw New System.Exception("Creating Profile Failed with Missing File: " & cProfile)
            End If

            prefixChar = "<"
            Dim master_mdf As String = g_strSQLInstancePath & "\Data\master.mdf"
            Dim master_log As String = g_strSQLInstancePath & "\Data\mastlog.ldf"

            intResult = N_SETKEY(gPassPhrase, KM_AES Or KM_32)
            ' The positive result is the key handle, which is passed to both encode calls.
            If intResult <= 0 Then
                Throw New System.Exception("Set Key Failed with Error Code:" & intResult)
            Else
                UpdateLog("Set Key Succeeded. Handle = " & intResult)
            End If

            ' If the log encode fails after the data file succeeded, the method still returns 1
            ' and master.mdf stays encoded.
            Dim intEncodeResult1 = N_ENCODEFILE(master_mdf, prefixChar, intResult)
            If intEncodeResult1 <> 0 Then
                Throw New System.Exception("File Encrypt 1 Failed with code:" & intEncodeResult1)
            Else
                UpdateLog("File Encrypt 1 Succeeded")
            End If

            Dim intEncodeResult2 = N_ENCODEFILE(master_log, prefixChar, intResult)
            If intEncodeResult2 <> 0 Then
                Throw New System.Exception("File Encrypt 2 Failed with code:" & intEncodeResult2)
            Else
                UpdateLog("File Encrypt 2 Succeeded")
            End If

        Catch ex As Exception
            UpdateLog("ERROR: " & ex.Message)
            ' Every step signals failure by throwing, so this catch is the only place that returns
            ' 1.
            Return 1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Always returns 1. The outcome is reported through Environment.ExitCode and the log instead.
    ''' Each step continues after a failure, so all four decodes are tried even when an earlier one
    ''' fails.
    ''' </summary>
    Private Function Decrypt_Database()
        Dim blnContinue As Boolean = True
        Dim strExePath As String = g_strSQLInstancePath & "\Binn\sqlservr.exe"
        Dim cprefixChar As String
        Dim cExeParam As String = ""
        Dim nFlags As Integer = KM_PARAMSOK Or KM_ENCODENEW Or KM_AES Or KM_32 Or KM_NOCRC Or KM_MASTER
        Dim cKey As String = Chr(1) & gPassPhrase
        Dim cProfile As String = g_strSQLInstancePath & "\Binn\secservr.sec"
        Dim cRules As String = Chr(1) & "+*.*#1;-temp*.*"
        Dim intResult As Integer

        Try
            UpdateLog("Executing build3 to create profile...")

            intResult = build3(strExePath, cExeParam, nFlags, cKey, cProfile, "", cRules, 0)

            If intResult <> 0 Then
                UpdateLog("Creating Profile Failed with Error Code:" & intResult)
                ' A build3 failure sets the exit code to 0 and decoding continues.
                Environment.ExitCode = 0
            Else
                If System.IO.File.Exists(cProfile) = True Then
                    UpdateLog("Creating Profile Succeeded! Result = " & intResult)
                Else
                    UpdateLog("Creating Profile Failed with Missing File: " & cProfile)
                End If
            End If

            cprefixChar = "<"
            Dim master_mdf As String = g_strSQLInstancePath & "\Data\master.mdf"
            Dim master_log As String = g_strSQLInstancePath & "\Data\mastlog.ldf"
            Dim COSSNET_mdf As String = g_strSQLInstancePath & "\Data\" & g_strDatabaseName & ".mdf"
            Dim COSSNET_log As String = g_strSQLInstancePath & "\Data\" & g_strDatabaseName & "_log.ldf"

            ' These services are stopped before the SQL service, in this order.
            StopService("melroVexLockoutManager" & g_strPort)
            StopService("melroVexTempFileManager" & g_strPort)
            StopService("melroVexBatchManager" & g_strPort)
            StopService("MSSQL$" & g_strDatabaseName)

            intResult = N_SETKEY(gPassPhrase, KM_AES Or KM_32)
            If intResult <= 0 Then
                UpdateLog("Set Key Failed with Error Code:" & intResult)
                Environment.ExitCode = 0
            Else
                UpdateLog("Set Key Succeeded. Handle = " & intResult)
            End If

            ' Lets pending window messages run before the long decode calls; it processes only
            ' messages queued on the thread that calls it.
            Application.DoEvents()

            UpdateLog("Decrypting file: " & master_mdf)
            ' If N_SETKEY failed, its non-positive result is still passed here as the key number.
            Dim intDecodeResult1 = N_DECODEFILE(master_mdf, cprefixChar, intResult)
            If intDecodeResult1 <> 0 Then
                UpdateLog("File DeEncrypt 1 Failed with code:" & intDecodeResult1)
                Environment.ExitCode = 1
                blnContinue = False
            Else
                UpdateLog("File DeEncrypt 1 Succeeded")
            End If

            UpdateLog("Decrypting file: " & master_log)
            Dim intDecodeResult2 = N_DECODEFILE(master_log, cprefixChar, intResult)
            If intDecodeResult2 <> 0 Then
                UpdateLog("File DeEncrypt 2 Failed with code:" & intDecodeResult2)
                Environment.ExitCode = 1
                blnContinue = False
            Else
                UpdateLog("File DeEncrypt 2 Succeeded")
            End If

            UpdateLog("Decrypting file: " & COSSNET_mdf)
            Dim intDecodeResult3 = N_DECODEFILE(COSSNET_mdf, cprefixChar, intResult)
            If intDecodeResult3 <> 0 Then
                UpdateLog("File DeEncrypt 3 Failed with code:" & intDecodeResult3)
                Environment.ExitCode = 1
                blnContinue = False
            Else
                UpdateLog("File DeEncrypt 3 Succeeded")
            End If

            UpdateLog("Decrypting file: " & COSSNET_log)
            Dim intDecodeResult4 = N_DECODEFILE(COSSNET_log, cprefixChar, intResult)
            If intDecodeResult4 <> 0 Then
                UpdateLog("File DeEncrypt 4 Failed with code:" & intDecodeResult4)
                Environment.ExitCode = 1
                blnContinue = False
            Else
                UpdateLog("File DeEncrypt 4 Succeeded")
            End If

            'If everything passed, update registry to remove secservr.exe call
            If blnContinue Then
                ' The service executable is pointed back to sqlservr.exe only when all four
                ' decodes succeeded; otherwise it keeps the secservr.exe path.
                UpdateLog("Updating registry to no longer point to secservr.exe for SQL Start-up")
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\MSSQL$COSSNET" & g_strPort, True)
                regKey.SetValue("ImagePath", """" & strExePath & """ -sCOSSNET" & g_strPort)
                regKey.Close()
            End If

        Catch ex As Exception
            UpdateLog("ERROR: " & ex.Message)
            Environment.ExitCode = 1
        End Try

        Return 1

    End Function

    ''' <summary>
    ''' Appends a line to the current log path, whatever g_strLogFile holds at the time.
    ''' </summary>
    Private Sub UpdateLog(ByVal p_strMessage As String)
        WriteLog(g_strLogFile, p_strMessage, True)
    End Sub

    ''' <summary>
    ''' Returns 0 if the controller throws, for example when the service does not exist. Otherwise
    ''' it returns 1, including when the service was not running or did not stop in time.
    ''' </summary>
    Private Function StopService(ByVal p_strServiceName As String) As Object
        Try
            Dim sqlService As ServiceProcess.ServiceController = New ServiceProcess.ServiceController(p_strServiceName)
            If sqlService.Status = ServiceProcess.ServiceControllerStatus.Running Then
                UpdateLog("Stopping Service " & p_strServiceName)
                sqlService.Stop()
                ' Polls up to 14 times, 2 seconds apart, so it waits about 28 seconds at most. A
                ' new controller is made each time to get the current status.
                For intWait As Integer = 1 To 14
                    System.Threading.Thread.Sleep(2000)
                    sqlService = New ServiceProcess.ServiceController(p_strServiceName)
                    If sqlService.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        ' Setting the counter past 14 ends the For loop after this pass.
                        intWait = 15
                    End If
                Next
            End If
        Catch
            Return 0
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Mirrors StopService. Returns 0 if the controller throws and 1 otherwise, even if the service
    ''' is still not running after about 28 seconds.
    ''' </summary>
    Private Function StartService(ByVal p_strServiceName As String) As Object
        Try
            Dim sqlService As ServiceProcess.ServiceController = New ServiceProcess.ServiceController(p_strServiceName)
            If Not sqlService.Status = ServiceProcess.ServiceControllerStatus.Running Then
                UpdateLog("Starting Service " & p_strServiceName)
                sqlService.Start()
                For intWait As Integer = 1 To 14
                    System.Threading.Thread.Sleep(2000)
                    sqlService = New ServiceProcess.ServiceController(p_strServiceName)
                    If sqlService.Status = ServiceProcess.ServiceControllerStatus.Running Then
                        intWait = 15
                    End If
                Next
            End If
        Catch
            Return 0
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Writes one timestamped line. With append False the file is deleted and recreated; with
    ''' append True it is opened for append, and the file is created if missing.
    ''' </summary>
    Private Sub WriteLog(ByVal p_strFileName As String, ByVal p_strText As String, ByVal p_blnAppendFile As Boolean)
        Try
            ' An empty file name skips the write; a Nothing name throws and is reported in the
            ' catch below.
            If p_strFileName.Length > 0 Then
                'open/create of file text file
                Dim objStream As Stream
                If p_blnAppendFile = False Then
                    IO.File.Delete(p_strFileName)
                    objStream = File.Open(p_strFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                Else
                    objStream = File.Open(p_strFileName, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.None)
                End If

                Dim objWriter = New System.IO.StreamWriter(objStream)
                objWriter.Write(DateTime.Now.ToString() & " - " & p_strText & vbNewLine)
                objWriter.Close()
            End If
        Catch ex As Exception
            ' Errors are shown in a message box instead of being rethrown, so a logging failure
            ' never stops the upgrade.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' BeginUpdate runs off the UI thread so the form keeps painting during downloads and
        ' setup.
        [async](Sub() BeginUpdate())
    End Sub

    ''' <summary>
    ''' Creates a background thread for the action and starts it unless start is False. It returns
    ''' Nothing if the thread cannot be created.
    ''' </summary>
    Function [async](runnable As Action, Optional ByVal start As Boolean = True) As Thread
        Try
            Dim worker As New Thread(AddressOf runnable.Invoke)
            ' A background thread does not keep the process alive once the form closes.
            worker.IsBackground = True
            If start Then worker.Start()
            Return worker
        Catch
            Return Nothing
        End Try
    End Function

End Class
