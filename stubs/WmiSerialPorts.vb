''' <summary>
''' Stand-in for GetObject("winmgmts:"), which Mono cannot serve; built only off Windows. Its
''' InstancesOf lists the serial ports registered under HARDWARE\DEVICEMAP\SERIALCOMM, each with
''' the FriendlyName its Enum key holds as Name.
''' </summary>
Module WmiSerialPorts
    Public Function GetObject(path As String) As Object
        Return New WmiService
    End Function

    Public Class WmiService
        Public Function InstancesOf(className As String) As Object
            Dim ports As New List(Of SerialPortInstance)
            Dim map = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            If map Is Nothing Then Return ports
            For Each device In map.GetValueNames()
                Dim key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & device)
                If key IsNot Nothing Then ports.Add(New SerialPortInstance With {.Name = key.GetValue("FriendlyName")})
            Next
            Return ports
        End Function
    End Class

    Public Class SerialPortInstance
        Public Name As String
    End Class
End Module
