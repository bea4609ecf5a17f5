' Builds an identifier from the machine's disk drives through WMI. Win32_DiskDrive supplies each
' model and Win32_PhysicalMedia each serial, paired by position into clsHardDisk records and
' joined into one string. If no drive is found or any step throws, AgentCode and ComputerName
' joined by an underscore are returned instead.
Imports System
Imports System.Management
Imports System.Security.Cryptography
Class HardDisk
    Public Function GetSerial(ByVal AgentCode As String, ByVal ComputerName As String) As String
        Try
            Dim arHardDisk As New ArrayList
            Dim moSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
            For Each wmi_HD As ManagementObject In moSearcher.Get
                Dim hd As New clsHardDisk
                hd.Model = wmi_HD("Model").ToString()
                hd.Type = wmi_HD("InterfaceType").ToString()
                arHardDisk.Add(hd)
            Next

            moSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
            Dim i As Integer = 0
            For Each wmi_HD As ManagementObject In moSearcher.Get()
                ' Serials are matched to drives by enumeration order, so a media row beyond the
                ' drive count makes this index throw and the Catch returns the fallback.
                Dim hd = CType(arHardDisk(i), clsHardDisk)
                If wmi_HD("SerialNumber") Is Nothing Then
                    hd.SerialNo = "None"
                Else
                    hd.SerialNo = wmi_HD("SerialNumber").ToString()
                End If
                i += 1
            Next

            Dim str As String = ""

            For Each hd As clsHardDisk In arHardDisk
                ' For example, two drives yield ModelA_S1||ModelB_S2||, with a trailing separator
                ' after the last entry.
                str = str & Trim(hd.Model) & "_" & Trim(hd.SerialNo) & "||"
            Next
            If str <> "" Then
                Return str
            End If
            Return AgentCode & "_" & ComputerName
        Catch ex As Exception
            Return AgentCode & "_" & ComputerName
        End Try
    End Function
End Class
