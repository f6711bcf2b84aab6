' Stand-in for WMI (System.Management), which Mono does not implement: the searcher answers
' the two WMI classes the licence control asks for from this machine, Win32_OperatingSystem
' from /etc/machine-id and Win32_Processor from /proc/cpuinfo (x86 and Arm field names).

Public Class ManagementObjectSearcher

    Private ReadOnly wmiClass As String

    Public Sub New(query As String)
        wmiClass = query.Substring(query.LastIndexOf(" ") + 1)
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim found As New ManagementObjectCollection
        Select Case wmiClass
            Case "Win32_OperatingSystem"
                found.Add(New ManagementObject From {{"SerialNumber", File.ReadAllText("/etc/machine-id").Trim}})
            Case "Win32_Processor"
                ' Windows gives Revision as model * 256 + stepping, and ProcessorType 3 for a central processor.
                found.Add(New ManagementObject From {
                    {"Family", CpuInfo("cpu family", "CPU architecture")},
                    {"Revision", Val(CpuInfo("model", "CPU variant")) * 256 + Val(CpuInfo("stepping", "CPU revision"))},
                    {"ProcessorType", 3}})
        End Select
        Return found
    End Function

    ' The first value in /proc/cpuinfo under one of the names, with hexadecimal 0x written as &H for Val.
    Private Shared Function CpuInfo(ParamArray names() As String) As String
        For Each line In File.ReadAllLines("/proc/cpuinfo")
            Dim field = line.Split({":"c}, 2)
            If field.Length = 2 AndAlso names.Contains(field(0).Trim) Then Return field(1).Trim.Replace("0x", "&H")
        Next
        Return Nothing
    End Function

    Public Sub Dispose()
    End Sub

End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

Public Class ManagementObject
    Inherits Dictionary(Of String, Object)

    Public Sub Dispose()
    End Sub

End Class
