' Keeps one shared serial port and a circular byte buffer: the DataReceived handler writes
' incoming bytes at WriteIndex, and TryReadByte consumes them at ReadIndex, waiting up to five
' seconds. A port is chosen in one of three ways: AutoDetectPort searches the registry,
' PromptForPort asks the user, or ConnectPort reopens PortName. Each of them closes the port
' before OpenPort applies the fixed settings. TryReadInt16 and TryReadInt32 build big-endian
' numbers from successive bytes, and ResetBuffer empties the buffer. Option Compare Text makes
' string comparisons such as the COM-name match case-insensitive.
Option Compare Text

Module SerialPortController
    ''' <summary>
    ''' Ring buffer shared by the receive handler and the readers. Both indices wrap at 499999, so
    ''' only slots 0 to 499998 are used, and equal indices mean no unread data.
    ''' </summary>
    Public ReceiveBuffer(500000) As Byte
    Public WriteIndex As Long
    Public ReadIndex As Long

    Public IsReady As Boolean
    Public IsConnected As Boolean
    Public IsCustomPort As Boolean
    Public PortName As String
    Public PendingText As String
    Private WithEvents ComPort As New System.IO.Ports.SerialPort
    ' Mono's SerialPort never raises DataReceived, so there the wait loops call ReceivePending.
    Private ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Sub SetPendingText(text As String)
        PendingText = text
    End Sub
    ''' <summary>
    ''' Asks WMI for Win32_SerialPort instances and returns True on the first Name containing the
    ''' device name followed by " (COM". Any failure, such as WMI being unavailable, yields False.
    ''' </summary>
    Function IsPortDeviceListed() As Boolean
        Dim deviceName As String = "Prolific USB-to-Serial Comm Port"
        Dim portPrefix As String = "(COM"

        IsPortDeviceListed = False

        Try
            Dim ports = GetObject("winmgmts:").InstancesOf("Win32_SerialPort")

            For Each port In ports
                If InStr(port.Name, deviceName & " " & portPrefix, CompareMethod.Text) > 0 Then
                    IsPortDeviceListed = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Runs on the SerialPort's event thread, or on the caller's thread through ReceivePending.
    ''' Each decoded character goes back to a byte with Asc. The Do loop repeats while bytes keep
    ''' arriving, so one call drains everything present.
    ''' </summary>
    Private Sub ComPort_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles ComPort.DataReceived
        Dim character As Char
        Dim received As String
        Dim length As Integer
        Dim position As Integer
        Dim value As Byte

        Do
            received = ComPort.ReadExisting()
            length = Len(received)

            For position = 1 To length
                character = Mid(received, position, 1)
                value = Asc(character)
                ReceiveBuffer(WriteIndex) = value
                WriteIndex += 1
                If WriteIndex = 499999 Then WriteIndex = 0
            Next
        Loop While ComPort.BytesToRead > 0

    End Sub
    Sub ReceivePending()
        ' Nothing is a valid argument here because the handler never reads its event args.
        If IsMono AndAlso ComPort.IsOpen AndAlso ComPort.BytesToRead > 0 Then ComPort_DataReceived(ComPort, Nothing)
    End Sub
    Function IsPortOpen() As Boolean

        If ComPort.IsOpen Then
            IsPortOpen = True
        Else
            IsPortOpen = False
        End If

    End Function

    ''' <summary>
    ''' Any exception from Write, including on a closed port, is turned into False instead of
    ''' propagating.
    ''' </summary>
    Function TrySend(text As String) As Boolean
        TrySend = True

        Try
            ComPort.Write(text)
        Catch ex As Exception
            TrySend = False
        End Try
    End Function

    Sub OpenPort(name As String)

        ' Windows-1251 is a single-byte code page, so each character sent or received corresponds
        ' to one byte. Data bits and stop bits keep their SerialPort defaults.
        ComPort.Encoding = System.Text.Encoding.GetEncoding(1251)
        ComPort.Parity = System.IO.Ports.Parity.None
        ComPort.Handshake = System.IO.Ports.Handshake.None
        ComPort.PortName = name
        ComPort.BaudRate = 9600
        ComPort.RtsEnable = False
        ComPort.DtrEnable = False
        ComPort.Open()

    End Sub

    Sub ConnectPort()
        ' PortName cannot be changed on an open SerialPort, so the port is closed first. ClosePort
        ' also clears IsConnected, so a failed open leaves it False.
        ClosePort()

        Try
            OpenPort(PortName)

        Catch ex As Exception
            MsgBox(ex.Message, , "Помилка підключення")
        End Try

        If ComPort.IsOpen Then
            IsConnected = True
        End If

    End Sub
    Sub ClosePort()

        If ComPort.IsOpen Then

            Try
                ' Pumps pending UI messages and waits 300 ms before closing. Errors from Close are
                ' swallowed, and IsConnected is cleared either way.
                Application.DoEvents()
                System.Threading.Thread.Sleep(300)
                ComPort.Close()
            Catch ex As Exception

            End Try

        End If

        IsConnected = False

    End Sub
    ''' <summary>
    ''' Opens the named port with OpenPort's settings, reports True only if that succeeded, then
    ''' closes it again. The result is a Boolean returned as Object.
    ''' </summary>
    Function ProbePort(name As String) As Object
        ProbePort = False

        Try
            OpenPort(name)
        Catch ex As Exception
        End Try

        If ComPort.IsOpen Then
            ProbePort = True
            ComPort.Close()
        End If
    End Function
    ''' <summary>
    ''' Does nothing if already connected. For each port in the device map, it reads the Enum
    ''' FriendlyName, parses the COM name, and accepts it only if a value under the Prolific service
    ''' key equals that name; it then opens the port.
    ''' </summary>
    Sub AutoDetectPort(showMessages As Boolean)
        Dim registryValue As String
        Dim comName As String = String.Empty
        Dim valueIndex As Integer
        Dim keyIndex As Integer
        Dim found As Boolean

        If IsConnected Then
            Exit Sub
        End If

        SetPendingText("Пошук комп-порту...")

        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")

        If IsNothing(key) Then
            If showMessages Then
                MsgBox("Жоден SERIAL-порт не доступний для роботи")
            End If
            Exit Sub
        End If

        ' The device map lists each port as a value, named after its device.
        Dim deviceNames() As String = key.GetValueNames

        ' The loop bound and deviceNames are read before key is reassigned below. Reassigning key
        ' therefore does not change the iteration.
        For keyIndex = 1 To key.ValueCount
            registryValue = String.Empty

            key?.Close()
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & deviceNames(keyIndex - 1))

            ' A device without an Enum key gives Nothing, and the loop goes on to the next port.
            registryValue = key?.GetValue("FriendlyName")

            If IsNothing(registryValue) Then
                Continue For
            End If

            ' Takes the text from just after "(" up to the last character. For "USB Serial
            ' (COM5)", IndexOf gives 11, so Mid starts at 13 with length 17-11-2=4, giving "COM5".
            comName = Mid(registryValue, registryValue.IndexOf("(COM") + 2, registryValue.Length - registryValue.IndexOf("(COM") - 2)
            PortName = comName
            found = False

            key.Close()
            ' A missing driver key ends detection at once, and the message is shown only when
            ' showMessages is True.
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Services\Prolific")

            If IsNothing(key) Then
                If showMessages = False Then
                    Exit Sub
                End If

                MsgBox("Драйвер для роботи з цим пристроєм не встановлено")
                Exit Sub
            End If

            Dim valueNames() As String = key.GetValueNames

            Dim valueCount As Integer = key.ValueCount


            For valueIndex = 1 To valueCount
                registryValue = key.GetValue(valueNames(valueIndex - 1))
                ' With Option Compare Text, "com5" and "COM5" count as a match.
                If registryValue = comName Then
                    found = True
                    Exit For
                End If
            Next

            ' Stops at the first confirmed port. Otherwise PortName keeps the last parsed name.
            If found Then
                Exit For
            End If

        Next
        key?.Close()

        ' registryValue is Nothing here only when the last value examined was missing. In that
        ' case this message is followed by the next one.
        If found = False AndAlso IsNothing(registryValue) Then
            If showMessages Then
                MsgBox("Серійний порт SERIAL не знайдено")
            End If
        End If

        If found = False Then
            If showMessages Then
                MsgBox("Обраний комп-порт недоступний або не підтримується")
            End If

            Exit Sub
        End If

        ' IsCustomPort is cleared only when the auto-detected port actually opens.
        ClosePort()

        Try
            OpenPort(PortName)

        Catch ex As Exception
            If showMessages Then
                MsgBox(ex.Message, , "Помилка підключення")
            End If
        End Try

        If ComPort.IsOpen Then
            IsConnected = True
            IsCustomPort = False
        Else
            IsConnected = False
        End If

        ' The early Exit Sub paths above return before this line, so PendingText keeps the search
        ' text.
        SetPendingText(String.Empty)

    End Sub
    Public Sub PromptForPort()
        Dim newPort As String

        ClosePort()

        newPort = String.Empty
        ' The user types only the number, so "5" becomes "COM5". Cancel or empty input returns
        ' with the port closed.
        newPort = InputBox("Введіть номер комп-порту", "Помилка підключення", String.Empty)

        If newPort = String.Empty Then
            Exit Sub
        End If

        newPort = "COM" & newPort

        ComPort.Parity = System.IO.Ports.Parity.None
        ComPort.Handshake = System.IO.Ports.Handshake.None
        ComPort.PortName = newPort
        ComPort.BaudRate = 9600

        Try
            OpenPort(newPort)
        Catch ex As Exception
            MsgBox(ex.Message, , "Помилка підключення")
        End Try

        If ComPort.IsOpen Then
            IsCustomPort = True
            IsConnected = True
            PortName = newPort
            SetPendingText("Підключено до ")
        Else
            IsConnected = False
        End If

        SetPendingText(String.Empty)
    End Sub
    Function HasBufferedData() As Boolean
        If ReadIndex = WriteIndex Then
            HasBufferedData = False
        Else
            HasBufferedData = True
        End If
    End Function
    Function TryReadByte(ByRef b As Byte) As Boolean
        Dim deadline As Long
        TryReadByte = False

        ' Ticks are 100 ns units, so 50,000,000 ticks is a 5-second timeout.
        deadline = DateTime.Now.Ticks
        deadline += 50000000

        Do Until ReadIndex <> WriteIndex
            ' Keeps the UI responsive while busy-waiting. The deadline is checked only after each
            ' DoEvents/ReceivePending pass.
            Application.DoEvents()
            ReceivePending()
            If deadline < DateTime.Now.Ticks Then
                Exit Function
            End If
        Loop

        b = ReceiveBuffer(ReadIndex)
        ReadIndex += 1
        If ReadIndex = 499999 Then ReadIndex = 0
        TryReadByte = True
    End Function


    ''' <summary>
    ''' Big-endian unsigned: bytes 01 02 give 1*256+2=258, with a range of 0 to 65535. If the second
    ''' read times out, the first byte is already consumed and i is left unchanged.
    ''' </summary>
    Function TryReadInt16(ByRef i As Integer) As Boolean
        Dim bt As Byte
        TryReadInt16 = False
        If TryReadByte(bt) Then
            Dim i1 As Integer = bt
            If TryReadByte(bt) Then
                i1 *= 256
                i1 += bt
                i = i1
                TryReadInt16 = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Four bytes, high first, into a Long of 0 to 4294967295. For example, 00 00 01 00 gives 256.
    ''' Bytes read before a timeout stay consumed.
    ''' </summary>
    Function TryReadInt32(ByRef l As Long) As Boolean
        Dim bt As Byte
        TryReadInt32 = False
        If TryReadByte(bt) Then
            Dim l1 As Long = bt
            If TryReadByte(bt) Then
                l1 *= 256
                l1 += bt
                If TryReadByte(bt) Then
                    l1 *= 256
                    l1 += bt
                    If TryReadByte(bt) Then
                        l1 *= 256
                        l1 += bt
                        l = l1
                        TryReadInt32 = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Discards any unread bytes by making both indices equal.
    ''' </summary>
    Sub ResetBuffer()
        WriteIndex = 0
        ReadIndex = 0
    End Sub

End Module
