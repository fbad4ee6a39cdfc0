''' <summary>
''' Stand-in for the measuring unit, run by socat on the far end of the program's port (see
''' stubs/start.sh): Unit.exe memoryFile recordsFile portName. It registers the port as the
''' USB-serial driver would, answers the reader's requests (address high, address low, Size) with
''' Size bytes of the memory file's value, most significant first, and takes FileTransfer's records
''' into recordsFile. Other commands are hidden strings and get no answer.
''' </summary>
Module Unit
    Const Device As String = "UnitStandIn"
    ReadOnly Input As IO.Stream = Console.OpenStandardInput()
    ReadOnly Output As IO.Stream = Console.OpenStandardOutput()
    ReadOnly Pending As New List(Of Byte)

    Sub Main(args As String())
        Dim machine = Microsoft.Win32.Registry.LocalMachine
        Dim map = machine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        map.SetValue(Device, args(2))
        Dim friendly = machine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\" & Device)
        friendly.SetValue("FriendlyName", "Prolific USB-to-Serial Comm Port (" & args(2) & ")")
        Dim prolific = machine.CreateSubKey("SYSTEM\ControlSet001\Services\Prolific")
        prolific.SetValue(Device, args(2))
        ' Mono writes a key's values to its file some 3 s later unless that key itself is flushed.
        map.Flush()
        friendly.Flush()
        prolific.Flush()
        Serve(args(0), args(1))
    End Sub

    Sub Serve(memoryFile As String, recordsFile As String)
        Do While Need(3)
            Dim token As String = PeekToken()
            If token IsNot Nothing Then
                Pending.RemoveRange(0, 10)
                If token = StringDecryptor.DecodeString(-338698374) Then
                    Answer(46)
                    ReceiveRecords(recordsFile)
                End If
            ElseIf Pending(2) >= 1 AndAlso Pending(2) <= 4 Then
                Dim address As Integer = Pending(0) * 256 + Pending(1), size As Integer = Pending(2)
                Pending.RemoveRange(0, 3)
                Dim value As Long = 0
                For Each line In IO.File.ReadAllLines(memoryFile)
                    Dim fields = line.Split(","c)
                    If fields.Length = 2 AndAlso Convert.ToInt32(fields(0), 16) = address Then value = CLng(fields(1))
                Next
                For byteIndex As Integer = size - 1 To 0 Step -1
                    Answer(CByte((value >> (8 * byteIndex)) And 255))
                Next
            Else
                Pending.RemoveAt(0)
            End If
        Loop
    End Sub

    ''' <summary> Each record (length, id, length bytes) is written out and answered with 46. </summary>
    Sub ReceiveRecords(recordsFile As String)
        Using records As New IO.FileStream(recordsFile, IO.FileMode.Create)
            Do While Need(2)
                If Pending(0) = 45 AndAlso PeekToken() = StringDecryptor.DecodeString(-338763794) Then Pending.RemoveRange(0, 10) : Exit Do
                If Not Need(2 + Pending(0)) Then Exit Do
                Dim record = Pending.GetRange(0, 2 + Pending(0)).ToArray()
                Pending.RemoveRange(0, record.Length)
                records.Write(record, 0, record.Length)
                records.Flush()
                Answer(46)
            Loop
        End Using
    End Sub

    ''' <summary> Blocks until count bytes are pending; False when the input has ended. </summary>
    Function Need(count As Integer) As Boolean
        Do While Pending.Count < count
            Dim b As Integer = Input.ReadByte()
            If b < 0 Then Return False
            Pending.Add(CByte(b))
        Loop
        Return True
    End Function

    ''' <summary>
    ''' The pending hidden string, "-" and nine digits, else Nothing. A request's third byte, its
    ''' Size, is never a digit.
    ''' </summary>
    Function PeekToken() As String
        If Need(3) AndAlso Pending(0) = 45 AndAlso Char.IsDigit(ChrW(Pending(1))) AndAlso Char.IsDigit(ChrW(Pending(2))) AndAlso Need(10) Then
            Return Text.Encoding.ASCII.GetString(Pending.GetRange(0, 10).ToArray())
        End If
        Return Nothing
    End Function

    Sub Answer(value As Byte)
        Output.WriteByte(value)
        Output.Flush()
    End Sub
End Module
