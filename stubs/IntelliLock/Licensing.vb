' Stand-in for the IntelliLock licensing library, which no registry serves: only the members that
' the project calls. There is no licence to be had here, so the monitor finds no licence file and
' never reports Licensed. The hardware id is computed from this machine.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace IntelliLock.Licensing

    Public Enum LicenseStatus
        Licensed
        Evaluating
        HardwareNotMatched
        LicenseFileNotFound
    End Enum

    Public Class EvaluationMonitor
        Public NotInheritable Class SoftwareMonitor
            Private Sub New()
            End Sub

            Public Shared Function CheckLicenseStatus() As LicenseStatus
                Return LicenseStatus.LicenseFileNotFound
            End Function
        End Class
    End Class

    Public NotInheritable Class HardwareID
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Hashes the selected facts of this machine into an id of four groups of four hex digits.
        ''' </summary>
        Public Shared Function GenerateHardwareId(cpu As Boolean, baseBoard As Boolean, bios As Boolean, macAddress As Boolean, systemVolume As Boolean, machineId As Boolean) As String
            Dim facts As New StringBuilder()
            If cpu Then facts.Append(Environment.ProcessorCount).Append(ReadFact("/proc/cpuinfo", "model name"))
            If baseBoard Then facts.Append(ReadFact("/sys/class/dmi/id/board_vendor")).Append(ReadFact("/sys/class/dmi/id/board_name"))
            If bios Then facts.Append(ReadFact("/sys/class/dmi/id/bios_vendor")).Append(ReadFact("/sys/class/dmi/id/bios_version"))
            If macAddress Then
                facts.Append(NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback).Select(Function(n) n.GetPhysicalAddress().ToString()).OrderBy(Function(a) a).FirstOrDefault())
            End If
            If systemVolume Then facts.Append(Path.GetPathRoot(Environment.SystemDirectory)).Append(Environment.MachineName)
            If machineId Then facts.Append(ReadFact("/etc/machine-id"))
            Using sha As SHA256 = SHA256.Create()
                Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(facts.ToString()))
                Return String.Join("-", Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToString(hash, i * 2, 2).Replace("-", "")))
            End Using
        End Function

        ''' <summary>
        ''' The file's first line that starts with prefix (its first line without one), or "".
        ''' </summary>
        Private Shared Function ReadFact(file As String, Optional prefix As String = "") As String
            If Not IO.File.Exists(file) Then Return ""
            Return If(IO.File.ReadLines(file).FirstOrDefault(Function(l) l.StartsWith(prefix)), "").Trim()
        End Function
    End Class

End Namespace
