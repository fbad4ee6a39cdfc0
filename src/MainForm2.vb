' Drives a serial-attached unit through a firmware transfer from the UI thread. RunTransfer picks
' a stage, sends the setup and handshake commands, collects six entry codes into a package, and
' hands the data to SendPayload, which streams length-prefixed blocks in chunks.
' ReceiveRegionBlocks and ReceiveTableSections compare the unit's reported checksum for each
' region or table section with a local CRC, and resend only those that differ, compressed 1024
' bytes at a time. All of them share the flag fields and the SerialPortController read and write
' indices. Each command clears the flags, and WaitForResponse sets them again. Option Compare Text
' makes every string comparison here case-insensitive, including the CRC matches against
' ExpectedResponse.
Option Compare Text

Imports System.IO

Partial Public NotInheritable Class MainForm2
    Inherits System.Windows.Forms.Form

    Private ChunkBuffer As Byte()
    ''' <summary>
    ''' RunTransfer reads its first two bytes after the second handshake, so it must hold at least
    ''' two elements by then.
    ''' </summary>
    Private StatusBytes As Byte()
    Private BufferOffset As Integer
    ''' <summary>
    ''' Cleared before each command and set by WaitForResponse when an answer arrives.
    ''' </summary>
    Private AckPending As Boolean
    ''' <summary>
    ''' Set together with AckPending in WaitForResponse; RunTransfer and the receive methods test it
    ''' after a wait.
    ''' </summary>
    Private _responseReceived As Boolean
    ''' <summary>
    ''' Compared against 2.037 to offer the loader choice and against 2.004 inside the compressed
    ''' send loops.
    ''' </summary>
    Private _firmwareVersion As Double
    Private _featureFlags As Integer
    ''' <summary>
    ''' Holds a copy of Stage taken once the handshakes have passed.
    ''' </summary>
    Private SavedStage As Integer
    ''' <summary>
    ''' 11 sends the full image and package, 12 the loader and 14 the bootloader; RunTransfer only
    ''' continues for these three values.
    ''' </summary>
    Private Stage As Integer
    ''' <summary>
    ''' Compared with a locally formatted CRC string; under Option Compare Text the hex digits match
    ''' in either case.
    ''' </summary>
    Private ExpectedResponse As String
    Private LastMessage As String
    ''' <summary>
    ''' Checked after the request that comes before a rewrite; False aborts to the Done label.
    ''' </summary>
    Private DeviceReady As Boolean
    ''' <summary>
    ''' Cleared before a rewrite starts and required to be True after the final wait of that
    ''' rewrite.
    ''' </summary>
    Private TransferComplete As Boolean
    ''' <summary>
    ''' Cleared before each block or section and checked after the waits in SendPayload.
    ''' </summary>
    Private ErrorOccurred As Boolean
    Private CancelRequested As Object
    ''' <summary>
    ''' Bit value 4 skips one handshake command and its wait; bit value 1 offers to save the built
    ''' package to a file.
    ''' </summary>
    Private SaveFlags As Integer
    ''' <summary>
    ''' Six entry codes, slots 0 to 5, filled by prompts in RunTransfer and packed in that order.
    ''' </summary>
    Private EntryCodes As String()

    Public Sub New()
        InitializeComponent()
        ' New String(5) gives six slots, 0 to 5, to match the 1-to-6 loops in RunTransfer.
        EntryCodes = New String(5) {}
    End Sub

    Private Sub PrimaryMenuItem_Click(sender As Object, e As EventArgs) Handles PrimaryMenuItem.Click
        ' Passing False always takes the Stage 11 path: full firmware image plus the entry-code
        ' package.
        RunTransfer(False)
    End Sub

    Private Sub CloseMenuItem_Click(sender As Object, e As EventArgs) Handles CloseMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AppendLog(text As String)
        LogBox.AppendText(text & vbCrLf)
    End Sub

    ''' <summary> Waits while the form goes on handling its messages. </summary>
    Private Sub WaitMilliseconds(milliseconds As Integer)
        ' DoEvents lets the form repaint and handle input while waiting, and the 10 ms sleep keeps
        ' the loop from spinning. Other handlers can run during a wait, so a menu click can start
        ' RunTransfer again before this one ends.
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do While DateTime.Now < deadline
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Waits until the unit's answer is in the receive buffer and takes it in, or returns False
    ''' when the time is up. The layout of the answers is not known here, so only the two flags
    ''' record it.
    ''' </summary>
    Private Function WaitForResponse(milliseconds As Integer) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        ' Polls about every 10 ms, calling ReceivePending after each short wait so that new bytes
        ' can reach the buffer.
        Do Until SerialPortController.HasBufferedData()
            ' The deadline is only checked while nothing is buffered, so data already waiting
            ' makes this return True even with a zero timeout.
            If DateTime.Now > deadline Then Return False
            WaitMilliseconds(10)
            SerialPortController.ReceivePending()
        Loop
        ' Moving ReadIndex up to WriteIndex drops everything buffered without reading it; the
        ' content of the answer is not parsed here.
        SerialPortController.ReadIndex = SerialPortController.WriteIndex
        AckPending = True
        _responseReceived = True
        Return True
    End Function

    ''' <summary> Lets the user pick one of the choices and returns its 1-based number. </summary>
    Private Function SelectOption(choices As String(), title As String) As Integer
        ' Builds one line per choice, e.g. two choices give "1 - first" and "2 - second", each
        ' ending in a line break.
        Dim prompt As String = String.Empty
        For choiceIndex As Integer = 1 To choices.Count
            prompt &= choiceIndex & " - " & choices(choiceIndex - 1) & vbCrLf
        Next
        ' Val yields 0 for an empty or non-numeric answer, including Cancel, so no choice matches;
        ' in RunTransfer any answer but 1 selects Stage 14.
        Return Val(InputBox(prompt, title, "1"))
    End Function

    ''' <summary> Stage 11 owns targets 11 and 13: the firmware goes to 11, the package to 13. </summary>
    Private Sub SendFullImage(firmware As Byte(), package As Byte())
        ' The firmware goes first, then the package; each call resends the prefix command for its
        ' target before its blocks.
        SendPayload(11, firmware, False)
        SendPayload(13, package, False)
    End Sub

    ''' <summary> The loader images are resources that the program does not hold yet: without one the send fails. </summary>
    Private Sub SendLoader()
        ' Passes encoded True, so SendPayload reads through ReadEncodedByte and CopyEncoded
        ' instead of indexing the array; target 12 takes the 226/234 prefix.
        SendPayload(12, ResourceText.GetResourceManager().GetObject("LoaderImage"), True)
    End Sub

    Private Sub SendBootloader()
        ' Target 14 also takes the 226/234 prefix and, in SendPayload, the smaller 4080-byte chunk
        ' limit.
        SendPayload(14, ResourceText.GetResourceManager().GetObject("BootloaderImage"), True)
    End Sub

    ''' <summary> Four bytes from offset, most significant first. </summary>
    Private Function ReadUInt32(data As Byte(), offset As UInteger) As UInteger
        ' Bytes 00 00 10 00 at offset give 4096; the array must hold at least offset + 4 bytes.
        Return (CUInt(data(offset)) << 24) Or (CUInt(data(offset + 1)) << 16) Or (CUInt(data(offset + 2)) << 8) Or data(offset + 3)
    End Function

    ''' <summary>
    ''' Runs a whole transfer: a setup command, the stage choice, two timed handshakes, an optional
    ''' third one, then either a loader send (stages 12 and 14) or the entry-code prompts, the
    ''' package build and the full send (stage 11).
    ''' </summary>
    Private Sub RunTransfer(bothUnits As Boolean)
        Dim entryBytes As Byte() = Nothing
        Dim command As String = StringDecryptor.DecodeString(-338766343)
        SerialPortController.TrySend(command)
        ' SendPayload and the receive methods write whole percentages, so the bar stays on the 0
        ' to 100 range set here.
        ProgressIndicator.Value = 0
        ProgressIndicator.Maximum = 100
        Dim package As Byte()
        Dim pos As Integer
        Dim duplicates As Boolean()
        Dim choices As String()
        ' bothUnits True leads to Stage 12 or 14, and False to Stage 11.
        If bothUnits Then
            If (_featureFlags And 128 And _firmwareVersion >= 2.037) Then
                choices = New String(1) {}
                choices(0) = StringDecryptor.DecodeString(-338767848)
                choices(1) = StringDecryptor.DecodeString(-338766292)
                If SelectOption(choices, StringDecryptor.DecodeString(-338767851)) = 1 Then
                    Stage = 12
                    AppendLog(StringDecryptor.DecodeString(-338767809))
                Else
                    Stage = 14
                    AppendLog(StringDecryptor.DecodeString(-338767837))
                End If
            Else
                Stage = 12
            End If
        Else
            Stage = 11
        End If
        ' Each stage sends the same four-part command: a text, a byte, a second text, a byte;
        ' stage 11 uses 224 and 232, stages 12 and 14 use 226 and 234, the same pairs SendPayload
        ' picks per target.
        If Stage = 11 Then
            AppendLog(StringDecryptor.DecodeString(-338767792))
            command = StringDecryptor.DecodeString(-338766360) & Chr(224) & StringDecryptor.DecodeString(-338766363) & Chr(232)
            SerialPortController.TrySend(command)
            MsgBox(StringDecryptor.DecodeString(-338767752), MsgBoxStyle.OkOnly, StringDecryptor.DecodeString(-338769613))
        ElseIf Stage = 12 Then
            AppendLog(StringDecryptor.DecodeString(-338767716))
            command = StringDecryptor.DecodeString(-338766360) & Chr(226) & StringDecryptor.DecodeString(-338766363) & Chr(234)
            SerialPortController.TrySend(command)
        ElseIf Stage = 14 Then
            AppendLog(StringDecryptor.DecodeString(-338767685))
            command = StringDecryptor.DecodeString(-338766360) & Chr(226) & StringDecryptor.DecodeString(-338766363) & Chr(234)
            SerialPortController.TrySend(command)
        Else
            AppendLog(StringDecryptor.DecodeString(-338767709))
            Exit Sub
        End If
        AppendLog(StringDecryptor.DecodeString(-338767679))
        ' Three setup commands go out back to back, and the 500 ms pause then gives the unit time
        ' before the first handshake.
        command = StringDecryptor.DecodeString(-338767635) : SerialPortController.TrySend(command)
        command = StringDecryptor.DecodeString(-338767644) : SerialPortController.TrySend(command)
        command = StringDecryptor.DecodeString(-338766912) : SerialPortController.TrySend(command)
        WaitMilliseconds(500)
        ' Clearing both flags just before the command means a True afterwards can only come from
        ' WaitForResponse for this command.
        AckPending = False
        _responseReceived = False
        command = StringDecryptor.DecodeString(-338767588) & Chr(176) : SerialPortController.TrySend(command)
        If Not WaitForResponse(4000) Then Stop
        If _responseReceived Then
            AppendLog(StringDecryptor.DecodeString(-338767606))
            Stop
            Exit Sub
        End If

        command = StringDecryptor.DecodeString(-338766886) : SerialPortController.TrySend(command)
        ' Two seconds pass before the second handshake, whose flags are cleared the same way.
        WaitMilliseconds(2000)
        AckPending = False
        _responseReceived = False
        command = StringDecryptor.DecodeString(-338767571) & Chr(162) : SerialPortController.TrySend(command)
        If Not WaitForResponse(4000) Then Stop
        If Not _responseReceived Then
            AppendLog(StringDecryptor.DecodeString(-338767606))
            Stop
            Exit Sub
        End If

        command = StringDecryptor.DecodeString(-338766912) : SerialPortController.TrySend(command)
        AppendLog(StringDecryptor.DecodeString(-338767580))
        ' VB's And does not short-circuit, so StatusBytes(1) is read even when the first byte is
        ' not 226.
        If StatusBytes(0) = 226 And StatusBytes(1) <> 0 Then AppendLog(StringDecryptor.DecodeString(-338767538))
        WaitMilliseconds(1000)
        CancelRequested = False
        SavedStage = Stage
        AppendLog(StringDecryptor.DecodeString(-338767505))
        command = StringDecryptor.DecodeString(-338766886)
        SerialPortController.TrySend(command)
        WaitMilliseconds(2000)
        ' All six codes are cleared on every run, so the prompt loop below asks for each slot
        ' again.
        For clearIndex As Integer = 1 To 6
            EntryCodes(clearIndex - 1) = String.Empty
        Next
        LastMessage = String.Empty
        InfoLabel.Text = StringDecryptor.DecodeString(-338768185)
        SizeLabel.Text = StringDecryptor.DecodeString(-338768185)
        ' SaveFlags And 4 is non-zero when that bit is set; only then is the extra command and its
        ' 5-second wait skipped.
        If (SaveFlags And 4) Then
            AppendLog(StringDecryptor.DecodeString(-338767466))
        Else
            AckPending = False
            AppendLog(StringDecryptor.DecodeString(-338767426))
            command = StringDecryptor.DecodeString(-338767451) : SerialPortController.TrySend(command)
            ' On a single-line If, every statement after Then belongs to it, so the log and Exit
            ' Sub only happen on a timeout.
            If Not WaitForResponse(5000) Then Stop : AppendLog(StringDecryptor.DecodeString(-338767396)) : Exit Sub
        End If
        AckPending = False

        ' Stages 12 and 14 send only a loader resource and return: no entry codes, no package, no
        ' firmware image.
        If Stage = 12 Or Stage = 14 Then
            ' The log line adds the time of day in the format from DecodeString before the send
            ' starts.
            AppendLog(StringDecryptor.DecodeString(-338767365) & TimeOfDay.ToString(StringDecryptor.DecodeString(-338766061))) : If Stage = 12 Then SendLoader() Else SendBootloader()
            Exit Sub
        End If

        ' Parallel to EntryCodes: a True slot marks a code that Validate returned 1 for, to be
        ' prompted again.
        duplicates = New Boolean(5) {}
        For entryIndex As Integer = 1 To 6
            ' Always empty here because of the clear above, so each slot gets the Yes/No question.
            If EntryCodes(entryIndex - 1) = String.Empty Then
                If MsgBox(StringDecryptor.DecodeString(-338768640) & entryIndex.ToString() & StringDecryptor.DecodeString(-338767383), MsgBoxStyle.YesNo, StringDecryptor.DecodeString(-338769613)) = MsgBoxResult.Yes Then
                    ' InputBox returns an empty string on Cancel, and that empty code is stored
                    ' and checked below like any other.
                    EntryCodes(entryIndex - 1) = InputBox(StringDecryptor.DecodeString(-338764244) & entryIndex, StringDecryptor.DecodeString(-338769613), StringDecryptor.DecodeString(-338764165))
                    AppendLog(StringDecryptor.DecodeString(-338764172) & entryIndex & StringDecryptor.DecodeString(-338764142) & EntryCodes(entryIndex - 1))
                    Application.DoEvents()
                Else
                    AppendLog(StringDecryptor.DecodeString(-338768640) & entryIndex & StringDecryptor.DecodeString(-338764147))
                    ' Answering No for any slot abandons the run before anything is built or sent.
                    Exit Sub
                End If
            End If
        Next

        Dim allUnique As Boolean
        Dim checkResult As Integer
        ' Repeats until Validate returns 1 for no code. A result of -1 ends the run at once.
        ' Example: if codes 2 and 5 return 1, the user is asked once, slots 2 and 5 are prompted
        ' with their current text as default, and all six are checked again.
        While True
            AppendLog(StringDecryptor.DecodeString(-338764107))
            allUnique = True
            For checkIndex As Integer = 1 To 6
                duplicates(checkIndex - 1) = False : checkResult = FileValidator.Validate(EntryCodes(checkIndex - 1))
                If (checkResult = -1) Then AppendLog(StringDecryptor.DecodeString(-338764088)) : Exit Sub
                If (checkResult = 1) Then AppendLog(StringDecryptor.DecodeString(-338768640) & EntryCodes(checkIndex - 1) & StringDecryptor.DecodeString(-338764023)) : allUnique = False : duplicates(checkIndex - 1) = True
            Next

            If allUnique Then Exit While
            If MsgBox(StringDecryptor.DecodeString(-338763941), MsgBoxStyle.YesNo, StringDecryptor.DecodeString(-338769613)) = MsgBoxResult.Yes Then
                For fixIndex As Integer = 1 To 6
                    If duplicates(fixIndex - 1) Then
                        EntryCodes(fixIndex - 1) = InputBox(StringDecryptor.DecodeString(-338763922), StringDecryptor.DecodeString(-338769613), EntryCodes(fixIndex - 1))
                        AppendLog(StringDecryptor.DecodeString(-338764172) & fixIndex & StringDecryptor.DecodeString(-338764142) & EntryCodes(fixIndex - 1))
                        Application.DoEvents()
                    End If
                Next
            Else
                ' Declining to correct the flagged codes ends the run without sending.
                Return
            End If
        End While

        ChunkBuffer = New Byte(1023) {}
        BufferOffset = 0
        ' The image is a fixed 4195152 bytes, parsed from hex text two characters per byte.
        Dim firmware As Byte() = New Byte(4195151) {}
        For byteIndex As Integer = 1 To 4195152
            ' Byte k (1-based) comes from characters 2k-1 and 2k, e.g. k = 3 reads from position
            ' 5. The text must hold at least 8390304 hex characters, or Convert.ToByte throws.
            firmware(byteIndex - 1) = Convert.ToByte(Mid(ResourceText.GetResourceString(), ((byteIndex - 1) * 2) + 1, 2), 16)
        Next
        AppendLog(StringDecryptor.DecodeString(-338763889))

        ' Layout: a count byte of 6, then for each code a type byte 0, a four-byte big-endian
        ' length and the bytes. This is the layout SendPayload parses in its unencoded branch.
        package = New Byte(0) {}
        package(0) = 6
        pos = 1
        For unitIndex As Integer = 1 To 6
            ' Relies on Validate filling entryBytes for each code; its return is not checked here,
            ' since the loop above has passed all six.
            FileValidator.Validate(EntryCodes(unitIndex - 1), entryBytes)
            ' The new upper bound is old length + length + 4, so the array grows by 5 header bytes
            ' plus the entry. E.g. a 300-byte entry grows a 1-byte package to 306.
            ReDim Preserve package(package.Count + entryBytes.Count + 1 + 4 - 1)
            package(pos) = 0
            ' A 300-byte entry writes 00 00 01 2C; the top byte is not masked, which is only
            ' correct for lengths below 2^31.
            package(pos + 1) = (entryBytes.Count >> 24)
            package(pos + 2) = (entryBytes.Count >> 16) And 255
            package(pos + 3) = (entryBytes.Count >> 8) And 255
            package(pos + 4) = (entryBytes.Count) And 255
            pos = pos + 5
            For copyIndex As Integer = 1 To entryBytes.Count
                package(pos) = entryBytes(copyIndex - 1)
                pos = pos + 1
            Next
        Next

        ' SaveDialog offers to write the finished package; Cancel skips the write, and the send
        ' continues either way.
        If (SaveFlags And 1) Then
            SaveDialog.Title = StringDecryptor.DecodeString(-338763861)
            SaveDialog.FileName = StringDecryptor.DecodeString(-338763830) & InfoLabel.Text
            SaveDialog.Filter = StringDecryptor.DecodeString(-338766711)
            If (SaveDialog.ShowDialog() <> DialogResult.Cancel) Then
                File.WriteAllBytes(SaveDialog.FileName, package)
            End If
        End If

        AppendLog(StringDecryptor.DecodeString(-338768984))
        ' Waits 10 seconds with the form still responsive before the full send starts.
        WaitMilliseconds(10000)
        AppendLog(StringDecryptor.DecodeString(-338767365) & TimeOfDay.ToString(StringDecryptor.DecodeString(-338766061)))
        SendFullImage(firmware, package)

    End Sub

    ''' <summary>
    ''' Makes two passes over data. The first adds up the block lengths into total for the progress
    ''' bar, and the second sends each block. For each block it waits for an answer, sends a header
    ''' with the length, then for each chunk waits again and sends a command, a two-byte length and
    ''' the bytes in pieces of up to 64 characters.
    ''' </summary>
    Private Sub SendPayload(target As Byte, ByRef data() As Byte, encoded As Boolean)
        Dim offset As UInt32 = 0, blockLength As Integer, command As String,
            chunkLength As Integer, remaining As Integer, blockCount As Byte, total As UInt32,
            packetLength As Byte, writeToUnit As Boolean, blockType As Byte, buffer(4095) As Byte

        AckPending = False
        _responseReceived = False
        TransferComplete = False
        ErrorOccurred = False

        ' Targets 11 and 13 take the 224/232 prefix, and targets 12 and 14 take 226/234, matching
        ' the stage commands in RunTransfer.
        If target = 11 Or target = 13 Then
            command = StringDecryptor.DecodeString(-338766360) & Chr(224) & StringDecryptor.DecodeString(-338766363) & Chr(232)
        Else
            command = StringDecryptor.DecodeString(-338766360) & Chr(226) & StringDecryptor.DecodeString(-338766363) & Chr(234)
        End If
        SerialPortController.TrySend(command)
        ' Chr maps values above 127 through the current ANSI code page, so the bytes on the wire
        ' depend on how TrySend encodes the string.
        command = Chr(147) & Chr(target) : SerialPortController.TrySend(command)

        ProgressIndicator.Value = 0

        offset = 0
        If encoded Then
            ' The first byte is the block count, e.g. 6 for a package from RunTransfer.
            blockCount = ReadEncodedByte(data, offset)
        Else
            blockCount = data(offset)
        End If
        offset = offset + 1
        total = 0
        ' Each header is a type byte and a four-byte length. offset skips 4 + blockLength past the
        ' type, so six 300-byte blocks give total 1800 and end at offset 1 + 6 × 305 = 1831.
        For sizeIndex As Integer = 1 To blockCount
            If encoded Then
                ' The type byte is read and discarded on the encoded path; only the offset advance
                ' matters.
                ReadEncodedByte(data, offset)
                offset = offset + 1
                blockLength = ReadEncodedByte(data, offset)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 1)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 2)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 3)
                total = total + blockLength

                offset = offset + 4 + blockLength
            Else
                blockType = data(offset)
                offset = offset + 1
                blockLength = CInt(ReadUInt32(data, offset))
                total = total + blockLength
                offset = offset + 4 + blockLength
            End If
        Next

        ' The second pass restarts at the count byte, because the first pass left offset at the
        ' end of the data.
        offset = 0
        If encoded Then
            blockCount = ReadEncodedByte(data, offset)
        Else
            blockCount = data(offset)
        End If
        offset = offset + 1
        For blockIndex As Integer = 1 To blockCount

            ' Flags are reset for each block so that answers from the previous block cannot count.
            AckPending = False
            _responseReceived = False
            TransferComplete = False
            ErrorOccurred = False

            If encoded Then
                ReadEncodedByte(data, offset)
                offset = offset + 1
                blockLength = ReadEncodedByte(data, offset)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 1)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 2)
                blockLength = blockLength * 256 + ReadEncodedByte(data, offset + 3)
            Else
                blockType = data(offset)
                offset = offset + 1
                blockLength = CInt(ReadUInt32(data, offset))
            End If

            remaining = blockLength
            ' offset now points at the first data byte of the block, past its five-byte header.
            offset = offset + 4
            ' Waits up to 60 seconds for the unit before each block header; a timeout ends the
            ' whole send.
            If Not WaitForResponse(60000) Then
                Stop
                AppendLog(StringDecryptor.DecodeString(-338767286))
                Exit Sub
            End If

            If ErrorOccurred Then Stop : Exit Sub

            AckPending = False
            If encoded Then
                ' The test reads the first data byte of the block, not its type byte, and a value
                ' of 4 selects the other header suffix.
                If ReadEncodedByte(data, offset) = 4 Then
                    writeToUnit = True
                Else
                    writeToUnit = False
                End If
            ElseIf data(offset) = 4 Then
                writeToUnit = True
            Else
                writeToUnit = False
            End If
            If writeToUnit Then
                ' The length goes out big-endian between the two texts, e.g. 1800 gives bytes 0,
                ' 0, 7, 8.
                command = StringDecryptor.DecodeString(-338763784) & Chr((blockLength >> 24) And 255) & Chr((blockLength >> 16) And 255) & Chr((blockLength >> 8) And 255) & Chr(blockLength And 255) & StringDecryptor.DecodeString(-338763786)
            Else
                command = StringDecryptor.DecodeString(-338763784) & Chr((blockLength >> 24) And 255) & Chr((blockLength >> 16) And 255) & Chr((blockLength >> 8) And 255) & Chr(blockLength And 255) & StringDecryptor.DecodeString(-338763794)
            End If
            SerialPortController.TrySend(command)

            While remaining > 0
                If Not WaitForResponse(60000) Then
                    Stop
                    AppendLog(StringDecryptor.DecodeString(-338767286))
                    Exit Sub
                End If
                If ErrorOccurred Then Stop : AppendLog(StringDecryptor.DecodeString(-338767242) & offset.ToString(StringDecryptor.DecodeString(-338768853))) : Exit Sub
                command = StringDecryptor.DecodeString(-338767211) : SerialPortController.TrySend(command)
                ' Target 14 caps chunks at 4080 and the others at 4088, and both fit the 4096-byte
                ' buffer. E.g. 10000 bytes to target 11 go as 4088, 4088 and 1824.
                If target = 14 Then
                    If remaining > 4080 Then
                        chunkLength = 4080
                    Else
                        chunkLength = remaining
                    End If
                ElseIf remaining > 4088 Then
                    chunkLength = 4088
                Else
                    chunkLength = remaining
                End If

                ' Two-byte big-endian chunk length, e.g. 4088 gives 15 and 248.
                command = Chr(chunkLength \ 256) & Chr(chunkLength And 255) : SerialPortController.TrySend(command)

                command = String.Empty : packetLength = 0
                If encoded Then
                    CopyEncoded(data, offset, chunkLength, buffer)
                Else
                    Array.Copy(data, offset, buffer, 0, chunkLength)
                End If

                ' Sends each full 64-character piece as it fills, e.g. 4088 bytes go as 63 pieces
                ' of 64 and one of 56.
                For charIndex As Integer = 1 To chunkLength
                    command = command & Chr(buffer(charIndex - 1))
                    packetLength = packetLength + 1
                    If packetLength = 64 Then SerialPortController.TrySend(command) : packetLength = 0 : command = String.Empty
                Next
                If packetLength > 0 Then SerialPortController.TrySend(command) : command = String.Empty
                offset = offset + chunkLength
                ' Example: block 1 of a 10000-byte total after a 4088-byte chunk has offset 1 + 5
                ' + 4088 = 4094, so the bar shows 4088 / 10000 × 100, which rounds to 41.
                remaining = remaining - chunkLength
                ' offset also counts the count byte and the five-byte header of each block so far.
                ProgressIndicator.Value = CInt((offset - 1 - 5 * blockIndex) / total * 100)
                AckPending = False
            End While
        Next
    End Sub

    ''' <summary>
    ''' Walks 1024 regions of 16384 bytes from baseOffset and handles only regions 33 to 384 and 769
    ''' to 832. For each it asks the unit for its checksum and compares it with a local CRC. A
    ''' mismatch leads to a request that needs DeviceReady, then a rewrite in sixteen compressed
    ''' 1024-byte pieces, then a TransferComplete check and a second checksum query. Every failure
    ''' jumps to Done, which still sends the closing command.
    ''' </summary>
    Private Sub ReceiveRegionBlocks(ByRef data() As Byte, baseOffset As UInteger, encoded As Boolean)
        Dim command As String
        Dim byteIndex As Integer
        Dim offset As UInteger = 0
        Dim packedLength As UInteger
        Dim remaining, packetLength, sourceIndex As Integer
        Dim block As Byte()
        Dim changed As Boolean = False
        block = New Byte(16383) {}

        For blockIndex As Integer = 1 To 1024
            ' And binds tighter than Or, so this reads as (33 to 384) or (769 to 832), which is
            ' 352 + 64 = 416 regions.
            If blockIndex >= 33 And blockIndex <= 384 Or blockIndex >= 769 And blockIndex <= 832 Then
                ' Region 33 starts at 16384 × 32 = 524288 bytes past baseOffset.
                offset = 16384 * (blockIndex - 1) + baseOffset
                If encoded Then
                    CopyEncoded(data, offset, 16384, block)
                Else
                    Array.Copy(data, offset, block, 0, 16384)
                End If
                Dim crc As String = Checksums.ComputeCrcMsb(block, 0, 16384).ToString(StringDecryptor.DecodeString(-338768853))
                AckPending = False
                ' Resetting both indices before each query drops any leftover bytes from earlier
                ' answers.
                SerialPortController.WriteIndex = 0
                SerialPortController.ReadIndex = 0
                ' The zero-based index goes out big-endian, e.g. region 300 sends 1 and 43.
                command = StringDecryptor.DecodeString(-338763802) & Chr((blockIndex - 1) \ 256) & Chr((blockIndex - 1) And 255)
                SerialPortController.TrySend(command)
                If Not WaitForResponse(60000) Then Stop : AppendLog(StringDecryptor.DecodeString(-338764770)) : GoTo Done

                If Not _responseReceived Then Stop

                Dim packed As Byte(), raw As Byte()
                ' Under Option Compare Text, a hex CRC matches whatever letter case the unit
                ' answered in.
                If ExpectedResponse = crc Then
                    AppendLog(StringDecryptor.DecodeString(-338764743) & blockIndex & StringDecryptor.DecodeString(-338764757))
                Else
                    AppendLog(StringDecryptor.DecodeString(-338764743) & blockIndex & StringDecryptor.DecodeString(-338764710))

                    changed = True

                    AckPending = False
                    AppendLog(StringDecryptor.DecodeString(-338764727))
                    command = StringDecryptor.DecodeString(-338764676) & Chr((blockIndex - 1) \ 256) & Chr((blockIndex - 1) And 255)
                    SerialPortController.TrySend(command)
                    If Not WaitForResponse(10000) Then AppendLog(StringDecryptor.DecodeString(-338764684)) : Stop : GoTo Done
                    If Not DeviceReady Then AppendLog(StringDecryptor.DecodeString(-338764655)) : Stop : GoTo Done

                    AppendLog(StringDecryptor.DecodeString(-338764609))
                    ProgressIndicator.Value = 0
                    AckPending = False
                    SerialPortController.WriteIndex = 0
                    SerialPortController.ReadIndex = 0
                    TransferComplete = False
                    command = StringDecryptor.DecodeString(-338764639) & Chr((blockIndex - 1) \ 256) & Chr((blockIndex - 1) And 255)
                    SerialPortController.TrySend(command)

                    remaining = 16384
                    sourceIndex = 0

                    ' Each round waits for the unit, then sends 1024 bytes, so 16 rounds cover the
                    ' 16384-byte region.
                    While remaining > 0
                        If Not WaitForResponse(30000) Then
                            Stop : AppendLog(StringDecryptor.DecodeString(-338764770)) : GoTo Done
                        End If
                        AckPending = False
                        If _firmwareVersion < 2.004 Then
                        Else
                            raw = New Byte(1023) {}
                            packed = New Byte(1151) {}

                            If encoded Then
                                ' offset does not move, so this rewrites the first 1024 bytes of
                                ' block with the same data; sourceIndex, running from 0 to 16383
                                ' across the rounds, walks through the region.
                                CopyEncoded(data, offset, 1024, block)
                            Else
                                Array.Copy(data, offset, block, 0, 1024)
                            End If

                            For byteIndex = 1 To 1024
                                raw(byteIndex - 1) = block(sourceIndex)
                                sourceIndex = sourceIndex + 1
                            Next
                            ' Compress returns the packed length written into packed, which is
                            ' sized 1152, 128 bytes more than the input.
                            packedLength = Lzss.Compress(raw, 1024, packed)

                            ' The packed length follows the command as two big-endian bytes.
                            command = StringDecryptor.DecodeString(-338767211) & Chr(packedLength \ 256) & Chr(packedLength And 255) : SerialPortController.TrySend(command)

                            command = String.Empty
                            byteIndex = 0
                            packetLength = 0
                            ' A full 64-character piece is sent at the start of the next pass and
                            ' the remainder after the loop, e.g. 700 packed bytes go as ten pieces
                            ' of 64 and one of 60.
                            Do While packedLength > 0
                                If packetLength = 64 Then SerialPortController.TrySend(command) : command = String.Empty : packetLength = 0
                                command = command & Chr(packed(byteIndex))
                                byteIndex = byteIndex + 1 : packetLength = packetLength + 1 : packedLength = packedLength - 1
                            Loop
                            If command <> String.Empty Then SerialPortController.TrySend(command)
                            remaining = remaining - 1024
                        End If
                        ' Shows whole-region progress, e.g. 6.25 percent per 1024-byte round, and
                        ' CInt rounds it.
                        ProgressIndicator.Value = CInt((16384 - remaining) / 16384 * 100)
                    End While

                    Application.DoEvents()

                    ' After the last piece the unit must answer within 5 seconds and set
                    ' TransferComplete, or the rewrite is treated as failed.
                    If Not WaitForResponse(5000) Then AppendLog(StringDecryptor.DecodeString(-338764583)) : Stop : GoTo Done
                    If Not TransferComplete Then AppendLog(StringDecryptor.DecodeString(-338764602)) : Stop : GoTo Done

                    AppendLog(StringDecryptor.DecodeString(-338764573))

                    AckPending = False
                    ' Asks for the checksum again with the same query; a mismatch after the
                    ' rewrite stops the walk.
                    command = StringDecryptor.DecodeString(-338763802) & Chr((blockIndex - 1) \ 256) & Chr((blockIndex - 1) And 255)
                    SerialPortController.TrySend(command)

                    If Not WaitForResponse(5000) Then AppendLog(StringDecryptor.DecodeString(-338764770)) : Stop : GoTo Done

                    If ExpectedResponse <> crc Then AppendLog(StringDecryptor.DecodeString(-338764524)) : Stop : GoTo Done
                End If
            End If
        Next
        If Not changed Then
            AppendLog(StringDecryptor.DecodeString(-338764496))
        Else
            AppendLog(StringDecryptor.DecodeString(-338764469))
        End If
' Reached on success and on every failure, so the closing command is always sent.
Done:
        command = StringDecryptor.DecodeString(-338766912)
        SerialPortController.TrySend(command)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Works like ReceiveRegionBlocks but over table sections 16 to 105, using per-section offsets,
    ''' sizes and one-byte codes from TableData.Entries. Sections outside MinSection to MaxSection
    ''' are logged and skipped. compressTicks and sendTicks add up the time spent compressing and
    ''' sending.
    ''' </summary>
    Private Sub ReceiveTableSections(ByRef data() As Byte, baseOffset As Integer, encoded As Boolean)
        Dim command As String
        Dim byteIndex As Integer
        Dim ticks As Long
        Dim offset As UInteger = 0
        Dim packedLength As UInteger
        Dim remaining, packetLength As Integer
        Dim stamp As DateTime
        Dim sourceIndex As Integer
        Dim buffer As Byte()
        Dim changed As Boolean = False
        ' Holds one section, so no entry in SectionSizes may exceed 262144 bytes.
        buffer = New Byte(262143) {}
        Dim crc As String
        Dim compressTicks As Long = 0
        Dim sendTicks As Long = 0

        For sectionIndex As Integer = 16 To 105

            If sectionIndex < TableData.Entries.MinSection Then AppendLog(StringDecryptor.DecodeString(-338764420) & sectionIndex.ToString()) : Continue For
            If sectionIndex > TableData.Entries.MaxSection Then AppendLog(StringDecryptor.DecodeString(-338764420) & sectionIndex.ToString()) : Continue For

            ' The tables are indexed by sectionIndex - 1, so section 16 reads slot 15.
            offset = TableData.Entries.SectionOffsets(sectionIndex - 1) + baseOffset

            If encoded Then
                CopyEncoded(data, offset, TableData.Entries.SectionSizes(sectionIndex - 1), buffer)
            Else
                Array.Copy(data, offset, buffer, 0, TableData.Entries.SectionSizes(sectionIndex - 1))
            End If

            crc = Checksums.ComputeCrcMsb(buffer, 0, TableData.Entries.SectionSizes(sectionIndex - 1)).ToString(StringDecryptor.DecodeString(-338768853))
            AckPending = False
            SerialPortController.WriteIndex = 0
            SerialPortController.ReadIndex = 0
            ' The section is named by its single code byte, not by its position.
            command = StringDecryptor.DecodeString(-338764443) & Chr(TableData.Entries.SectionCodes(sectionIndex - 1))
            SerialPortController.TrySend(command)
            If Not WaitForResponse(45000) Then Stop : AppendLog(StringDecryptor.DecodeString(-338764770)) : GoTo Done

            ' Unlike the region walk, a missing response flag here is logged and ends the walk.
            If Not _responseReceived Then Stop : AppendLog(StringDecryptor.DecodeString(-338764388)) : GoTo Done

            Dim packed As Byte(), raw As Byte()
            If ExpectedResponse = crc Then
                AppendLog(StringDecryptor.DecodeString(-338764743) & sectionIndex & StringDecryptor.DecodeString(-338764757))
            Else
                AppendLog(StringDecryptor.DecodeString(-338764743) & sectionIndex & StringDecryptor.DecodeString(-338764710))

                changed = True

                AckPending = False
                AppendLog(StringDecryptor.DecodeString(-338764727))
                command = StringDecryptor.DecodeString(-338764354) & Chr(TableData.Entries.SectionCodes(sectionIndex - 1)) : SerialPortController.TrySend(command)
                If Not WaitForResponse(10000) Then AppendLog(StringDecryptor.DecodeString(-338764684)) : Stop : GoTo Done
                If Not DeviceReady Then AppendLog(StringDecryptor.DecodeString(-338764655)) : Stop : GoTo Done

                AppendLog(StringDecryptor.DecodeString(-338764609))
                ProgressIndicator.Value = 0
                AckPending = False
                SerialPortController.WriteIndex = 0
                SerialPortController.ReadIndex = 0
                TransferComplete = False
                ' ErrorOccurred is cleared here so that a timeout below can report an error raised
                ' during this section.
                ErrorOccurred = False
                command = StringDecryptor.DecodeString(-338764363) & Chr(TableData.Entries.SectionCodes(sectionIndex - 1)) : SerialPortController.TrySend(command)

                remaining = CInt(TableData.Entries.SectionSizes(sectionIndex - 1))
                sourceIndex = 0

                Do While remaining > 0
                    If Not WaitForResponse(30000) Then
                        Stop
                        ' After a timeout an error flag gets its own message; otherwise the plain
                        ' timeout message is logged.
                        If ErrorOccurred Then AppendLog(StringDecryptor.DecodeString(-338764372)) : GoTo Done
                        AppendLog(StringDecryptor.DecodeString(-338764770)) : GoTo Done
                    End If
                    AckPending = False
                    If _firmwareVersion < 2.004 Then
                    Else
                        raw = New Byte(1023) {}
                        packed = New Byte(1151) {}

                        stamp = DateTime.Now
                        ' DateTime ticks are 100 ns units, so each difference adds the elapsed
                        ' time of one compress or one send.
                        ticks = stamp.Ticks

                        If encoded Then
                            ' As in the region walk, offset stays put; sourceIndex advances
                            ' through buffer by 1024 each round.
                            CopyEncoded(data, offset, 1024, buffer)
                        Else
                            Array.Copy(data, offset, buffer, 0, 1024)
                        End If

                        For byteIndex = 1 To 1024
                            raw(byteIndex - 1) = buffer(sourceIndex)
                            sourceIndex = sourceIndex + 1
                        Next
                        packedLength = Lzss.Compress(raw, 1024, packed)

                        stamp = DateTime.Now
                        ticks = stamp.Ticks - ticks : compressTicks = compressTicks + ticks
                        stamp = DateTime.Now
                        ticks = stamp.Ticks

                        command = StringDecryptor.DecodeString(-338767211) & Chr(packedLength \ 256) & Chr(packedLength And 255) : SerialPortController.TrySend(command)

                        command = String.Empty
                        byteIndex = 0
                        packetLength = 0
                        Do While packedLength > 0
                            If packetLength = 64 Then SerialPortController.TrySend(command) : command = String.Empty : packetLength = 0
                            command = command & Chr(packed(byteIndex))
                            byteIndex = byteIndex + 1 : packetLength = packetLength + 1 : packedLength = packedLength - 1
                        Loop
                        If command.Length > 0 Then SerialPortController.TrySend(command)

                        stamp = DateTime.Now
                        ticks = stamp.Ticks - ticks : sendTicks = sendTicks + ticks

                        ' Each round takes 1024 bytes from buffer whatever the section size, and
                        ' the loop ends once remaining reaches zero or below.
                        remaining = remaining - 1024
                    End If

                    ' E.g. an 8192-byte section after three rounds shows 3072 / 8192 × 100 = 37.5,
                    ' and CInt rounds that to 38.
                    Me.ProgressIndicator.Value = CInt((TableData.Entries.SectionSizes(sectionIndex - 1) - remaining) / TableData.Entries.SectionSizes(sectionIndex - 1) * 100)
                Loop

                Application.DoEvents()

                If Not WaitForResponse(5000) Then AppendLog(StringDecryptor.DecodeString(-338764583)) : Stop : GoTo Done
                If Not TransferComplete Then AppendLog(StringDecryptor.DecodeString(-338764602)) : Stop : GoTo Done

                AppendLog(StringDecryptor.DecodeString(-338764573))

                AckPending = False

                command = StringDecryptor.DecodeString(-338764443) & Chr(TableData.Entries.SectionCodes(sectionIndex - 1)) : SerialPortController.TrySend(command)

                If Not WaitForResponse(5000) Then AppendLog(StringDecryptor.DecodeString(-338764770)) : Stop : GoTo Done

                If ExpectedResponse <> crc Then AppendLog(StringDecryptor.DecodeString(-338764524)) : Stop : GoTo Done

            End If
        Next
        If Not changed Then
            AppendLog(StringDecryptor.DecodeString(-338764496))
        Else
            ' When any section was rewritten, the time of day is logged before the summary line.
            AppendLog(StringDecryptor.DecodeString(-338766109) & TimeOfDay.ToString(StringDecryptor.DecodeString(-338766061)))
            AppendLog(StringDecryptor.DecodeString(-338764469))
        End If
' As in the region walk, the closing command goes out on success and after any failure.
Done:
        command = StringDecryptor.DecodeString(-338766912)
        SerialPortController.TrySend(command)
        Application.DoEvents()

    End Sub

End Class
