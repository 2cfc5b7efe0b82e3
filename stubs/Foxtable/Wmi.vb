' Stand-in for the WMI service of the host's operating system (GetObject("winmgmts:\\.\root\cimv2")),
' which Mono cannot reach. Its execquery answers the USB-disk queries from Wmi.Disks, a list that is
' empty unless a test plugs a disk in. Results are lists of objects with public properties, as VB
' late binding reaches them.
Imports System.Text.RegularExpressions

Public Module Wmi
    Public Class UsbDisk
        Public Property PNPDeviceID As String
        Public Property DeviceId As String
        Public Property DriveLetter As String
        Public ReadOnly Property PartitionId As String
            Get
                Return DeviceId & ", Partition #0"
            End Get
        End Property
    End Class

    Public Class WmiItem
        Public Property DeviceId As String
    End Class

    Public ReadOnly Disks As New List(Of UsbDisk)

    ' A USB disk with one partition holding the drive letter ("E:").
    Public Sub Plug(pnpDeviceId As String, deviceId As String, driveLetter As String)
        Disks.Add(New UsbDisk With {.PNPDeviceID = pnpDeviceId, .DeviceId = deviceId, .DriveLetter = driveLetter})
    End Sub

    Public Function GetObject(path As String) As Object
        If Not path.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(path)
        Return New WmiService
    End Function

    Public Class WmiService
        Public Function ExecQuery(query As String) As List(Of Object)
            Dim id = Regex.Match(query, "DeviceID='([^']*)'", RegexOptions.IgnoreCase).Groups(1).Value
            If query.IndexOf("Win32_DiskDriveToDiskPartition", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return Disks.Where(Function(d) d.DeviceId = id).Select(Function(d) CObj(New WmiItem With {.DeviceId = d.PartitionId})).ToList()
            ElseIf query.IndexOf("Win32_LogicalDiskToPartition", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return Disks.Where(Function(d) d.PartitionId = id).Select(Function(d) CObj(New WmiItem With {.DeviceId = d.DriveLetter})).ToList()
            ElseIf query.IndexOf("Win32_DiskDrive", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return Disks.Cast(Of Object).ToList()
            End If
            Throw New NotSupportedException(query)
        End Function
    End Class
End Module
