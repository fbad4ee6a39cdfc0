''' <summary>
''' Sends packed data to a device through SerialPortController, reading it either from a file
''' (ProcessFile) or from a byte array (ProcessBytes), with the same protocol in both. Each first
''' sends an opening string and goes on only if the reply byte is 46. It then walks the data as
''' consecutive records, sending each record's two leading bytes and its name bytes and waiting for
''' 46 after each one. The same final string is sent after the last record or when a record is
''' refused. The progress bar moves from 0 to 1000 in proportion to the bytes consumed.
''' </summary>
Module FileTransfer

    ''' <summary> Sends the specified file to the device over the serial port. </summary>
    ''' <param name="compressedFile">The file to send.</param>
    ''' <param name="progressBarCtl">The progress bar control to track the transfer progress.</param>
    ''' <returns> A value that identifies success (0), failure (non-zero)</returns>
    Public Function ProcessFile(ByRef compressedFile As String, ByRef progressBarCtl As ProgressBar) As Integer
        Dim text As String
        Dim b As Byte
        Dim reply As Byte
        Dim i As Long
        Dim progressByteCnt As Long
        Const Method_NotImplemented As Integer = -1
        Const Method_Unknown As Integer = -2
        Const Method_NoCompressionMethod As Integer = 1
        Const Method_CompressedDeflate As Integer = 39
        Const Method_Store As Integer = 46
        Const File_Corrupted As Integer = -3
        Const File_Decompressed As Integer = 0

        ' The start value of -1 is overwritten on each exit: 1 for a first reply of 39, -2 for any
        ' first reply other than 39 or 46, -3 for a refused record, and 0 once all records are
        ' sent.
        ProcessFile = Method_NotImplemented
        text = StringDecryptor.DecodeString(-338698374)
        SerialPortController.TrySend(text)
        ' If TryReadByte leaves reply at 255, it matches neither 39 nor 46, so the -2 path is
        ' taken.
        reply = 255
        SerialPortController.TryReadByte(reply)
        If reply = Method_CompressedDeflate Then
            ProcessFile = Method_NoCompressionMethod
            Exit Function
        End If
        If reply <> Method_Store Then
            'Invalid file
            ProcessFile = Method_Unknown
            Exit Function
        End If
        ' Init Progress Bar
        progressBarCtl.Value = 0
        progressBarCtl.Maximum = 1000

        ' Calc info for progress bar
        ' Init
        Dim currentFileInfo As IO.FileInfo = FileIO.FileSystem.GetFileInfo(compressedFile)
        Dim filelen As Integer = currentFileInfo.Length
        ' Convert file to byte array for fast reading
        Dim ByteFile As Byte() = FileIO.FileSystem.ReadAllBytes(compressedFile)
        Dim progressbyteCntLeft As Long = filelen
        ' The "/" gives a Double that is rounded to even when stored in the Long. For example,
        ' 250,000 bytes give 250 per step, 1,500 bytes give 2, and 500 bytes or fewer give 0, so
        ' that each record then advances the bar.
        Dim BytesPerStep As Long = filelen / 1000
        SerialPortController.ReadIndex = SerialPortController.WriteIndex
        Dim index As Long = 0
        progressByteCnt = 0
        While (progressbyteCntLeft > 0)
            ' Read ID 1 & 2
            b = ByteFile(index)
            text = Chr(b)
            SerialPortController.TrySend(text)
            index = index + 1
            text = Chr(ByteFile(index))
            SerialPortController.TrySend(text)
            index = index + 1

            ' Read File Name
            text = String.Empty
            ' Joins the bytes from index to index+b-1 so the name goes out in one send. With b = 0
            ' the loop does not run, and an empty string is sent.
            For i = 1 To b
                text = text & Chr(ByteFile(index + i - 1))
            Next i
            SerialPortController.TrySend(text)

            ' Read Method
            reply = 255
            SerialPortController.TryReadByte(reply)
            ' A reply other than 46 stops the transfer at this record, and the final string is
            ' still sent before -3 is returned.
            If reply <> Method_Store Then
                ProcessFile = File_Corrupted
                text = StringDecryptor.DecodeString(-338763794)
                SerialPortController.TrySend(text)
                Exit Function
            End If
            ' The cursor and the remaining count both move by b + 2, so a record with b = 10
            ' consumes 12 bytes. The loop ends once the remaining count drops to zero or below.
            index = index + b
            progressbyteCntLeft = progressbyteCntLeft - b - 2
            progressByteCnt = progressByteCnt + b + 2
            ' The count restarts at zero after each step, so bytes past BytesPerStep are not
            ' carried over.
            If progressByteCnt > BytesPerStep Then
                progressBarCtl.Value = progressBarCtl.Value + 1
                progressByteCnt = 0
            End If
        End While
        text = StringDecryptor.DecodeString(-338763794)
        SerialPortController.TrySend(text)
        ' Forced to the maximum because the reset step counting can leave the bar short of 1000.
        progressBarCtl.Value = progressBarCtl.Maximum
        ProcessFile = File_Decompressed
    End Function

    ' Sends a file held in memory to the device.
    ' Returns Status.
    ' < 0 => Failed
    ' = 0 => Succsess
    Public Function ProcessBytes(ByRef compressedFileArray() As Byte, ByRef progressBarCtl As ProgressBar) As Integer
        Dim text As String
        Dim b As Byte
        Dim reply As Byte
        Dim i As Long
        Dim progressByteCnt As Long
        Const Method_NotImplemented As Integer = -1
        Const Method_Unknown As Integer = -2
        Const Method_NoCompressionMethod As Integer = 1
        Const Method_CompressedDeflate As Integer = 39
        Const Method_Store As Integer = 46
        Const File_Corrupted As Integer = -3
        Const File_Decompressed As Integer = 0

        ' Follows ProcessFile step for step, with the same return codes. The only difference is
        ' that the data comes from the caller's array, and filelen is its element count.
        ProcessBytes = Method_NotImplemented
        text = StringDecryptor.DecodeString(-338698374)
        SerialPortController.TrySend(text)
        reply = 255
        SerialPortController.TryReadByte(reply)
        If reply = Method_CompressedDeflate Then
            ProcessBytes = Method_NoCompressionMethod
            Exit Function
        End If
        If reply <> Method_Store Then
            'Invalid file
            ProcessBytes = Method_Unknown
            Exit Function
        End If
        ' Init Progress Bar
        progressBarCtl.Value = 0
        progressBarCtl.Maximum = 1000

        ' Calc info for progress bar
        ' Init
        Dim filelen As Integer = compressedFileArray.Count
        Dim progressbyteCntLeft As Long = filelen
        ' For example, 2,400 bytes give 2.4, which is stored as 2. The bar then advances whenever
        ' the bytes counted since the last step exceed 2.
        Dim BytesPerStep As Long = filelen / 1000
        SerialPortController.ReadIndex = SerialPortController.WriteIndex
        Dim index As Long = 0
        progressByteCnt = 0
        ' Each pass reads b + 2 bytes from index, so the array is expected to hold whole records
        ' back to back.
        While (progressbyteCntLeft > 0)
            ' Read ID 1 & 2
            b = compressedFileArray(index)
            text = Chr(b)
            SerialPortController.TrySend(text)
            index = index + 1
            text = Chr(compressedFileArray(index))
            SerialPortController.TrySend(text)
            index = index + 1

            ' Read File Name
            text = String.Empty
            For i = 1 To b
                text = text & Chr(compressedFileArray(index + i - 1))
            Next i
            SerialPortController.TrySend(text)

            ' Read Method
            reply = 255
            SerialPortController.TryReadByte(reply)
            If reply <> Method_Store Then
                ProcessBytes = File_Corrupted
                text = StringDecryptor.DecodeString(-338763794)
                SerialPortController.TrySend(text)
                Exit Function
            End If
            index = index + b
            progressbyteCntLeft = progressbyteCntLeft - b - 2
            progressByteCnt = progressByteCnt + b + 2
            If progressByteCnt > BytesPerStep Then
                progressBarCtl.Value = progressBarCtl.Value + 1
                progressByteCnt = 0
            End If
        End While
        ' The same string that the refusal path sends is sent here after the last record.
        text = StringDecryptor.DecodeString(-338763794)
        SerialPortController.TrySend(text)
        progressBarCtl.Value = progressBarCtl.Maximum
        ProcessBytes = File_Decompressed
    End Function


End Module
