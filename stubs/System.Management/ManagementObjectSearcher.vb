' Stand-in for WMI on Linux, which has no WMI service: it serves only what UPG5 calls, and answers
' SELECT * FROM Win32_SerialPort with the USB serial ports that Linux lists in sysfs under the folder
' named by the environment variable WMI_ROOT ("/" when it is unset).
Public Class ManagementObjectSearcher
    Inherits ComponentModel.Component
    Private ReadOnly queryString As String

    Public Sub New(queryString As String)
        Me.queryString = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        If Not String.Equals(queryString, "SELECT * FROM Win32_SerialPort", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Not served by this stand-in: " & queryString)
        End If
        Dim root = If(Environment.GetEnvironmentVariable("WMI_ROOT"), "/")
        Dim devices = Path.Combine(root, "sys", "bus", "usb", "devices")
        Dim ports As New ManagementObjectCollection
        If Not Directory.Exists(devices) Then Return ports
        ' A USB interface (a name with ':') lists ttyUSB* itself, or ttyACM* in its tty folder.
        For Each usbInterface In Directory.GetDirectories(devices).Where(Function(d) Path.GetFileName(d).Contains(":"))
            Dim ttys = Directory.GetFileSystemEntries(usbInterface, "ttyUSB*").ToList()
            Dim ttyFolder = Path.Combine(usbInterface, "tty")
            If Directory.Exists(ttyFolder) Then ttys.AddRange(Directory.GetFileSystemEntries(ttyFolder, "ttyACM*"))
            Dim device = Path.Combine(devices, Path.GetFileName(usbInterface).Split(":"c)(0))
            Dim pnpDeviceId = ("USB\VID_" & ReadAttribute(device, "idVendor") & "&PID_" & ReadAttribute(device, "idProduct") &
                               "\" & ReadAttribute(device, "serial")).ToUpperInvariant()
            For Each tty In ttys
                Dim port As New ManagementObject
                port.Properties("PNPDeviceID") = New PropertyData With {.Value = pnpDeviceId}
                port.Properties("DeviceID") = New PropertyData With {.Value = Path.Combine(root, "dev", Path.GetFileName(tty))}
                ports.Add(port)
            Next
        Next
        Return ports
    End Function

    ' A device without a serial number has no serial file.
    Private Shared Function ReadAttribute(device As String, name As String) As String
        Dim attribute = Path.Combine(device, name)
        Return If(File.Exists(attribute), File.ReadAllText(attribute).Trim(), "")
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
    Implements IDisposable

    ' The ports are read in full by Get, so nothing stays open.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObject
    Public ReadOnly Property Properties As New Dictionary(Of String, PropertyData)
End Class

Public Class PropertyData
    Public Property Value As Object
End Class
