' Stand-in for Windows' service control manager (System.ServiceProcess.ServiceController), which Mono
' does not implement on Linux. Built only where the real one is missing. As on Windows, a service is the
' registry key HKLM\SYSTEM\CurrentControlSet\services\<name>: Start runs the command in its ImagePath
' and keeps the started process's id in the key; the service is Running while that process lives.
Imports System.Diagnostics
Imports Microsoft.Win32

Namespace ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly m_strName As String

        Public Sub New(ByVal p_strName As String)
            m_strName = p_strName
        End Sub

        Private Function OpenKey(ByVal p_blnWritable As Boolean) As RegistryKey
            Dim regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\" & m_strName, p_blnWritable)
            If regKey Is Nothing Then Throw New InvalidOperationException("Service " & m_strName & " was not found on computer '.'.")
            Return regKey
        End Function

        ' The service's process while it lives, else Nothing.
        Private Function RunningProcess() As Process
            Using regKey = OpenKey(False)
                Try
                    Dim objProcess = Process.GetProcessById(CInt(regKey.GetValue("ProcessId", 0)))
                    If Not objProcess.HasExited Then Return objProcess
                Catch ex As ArgumentException
                End Try
            End Using
            Return Nothing
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(RunningProcess() Is Nothing, ServiceControllerStatus.Stopped, ServiceControllerStatus.Running)
            End Get
        End Property

        Public Sub Start()
            Using regKey = OpenKey(True)
                ' ImagePath: "<executable>" <arguments>
                Dim objMatch = Text.RegularExpressions.Regex.Match(regKey.GetValue("ImagePath").ToString(), "^""([^""]+)""\s*(.*)$")
                Dim objInfo As New ProcessStartInfo(objMatch.Groups(1).Value.Replace("\", "/"), objMatch.Groups(2).Value)
                objInfo.UseShellExecute = False
                regKey.SetValue("ProcessId", Process.Start(objInfo).Id)
            End Using
        End Sub

        Public Sub [Stop]()
            Dim objProcess = RunningProcess()
            If objProcess IsNot Nothing Then
                objProcess.Kill()
                objProcess.WaitForExit()
            End If
        End Sub
    End Class

End Namespace
