' Builds a window of up to 12 draggable panels, each showing one signal picked from definitions
' read from a comma-separated text file, and polls them while acquisition runs. Signal and layout
' files fill the shared rxEvents list, and its distinct ChannelName values become sectionNames. In
' the nested SelectionForm the user picks a channel and a signal, and that definition is copied
' into DisplayChannels at the panel's slot. Each panel's Tag and Name suffix hold its 1-based
' number, so DisplayChannels(n - 1), the drag arrays and the sample columns all line up with panel
' n. Option Compare Text makes every string = here case-insensitive, so tags such as defIGEOItem
' and channel names match regardless of case.
Option Compare Text
Imports System.IO

Partial Public Class MainForm

    ''' <summary>
    ''' One picker form is created with MainForm and reused for every selection; findTxByRxName
    ''' refills and shows it each time.
    ''' </summary>
    Private selectionDialog As New SelectionForm
    ''' <summary>
    ''' Per-panel drag state indexed by panel number - 1; Main_Load sizes these to 12 slots,
    ''' matching the 12-panel limit in createTxGroupBox.
    ''' </summary>
    Private mouseLocation As Point()
    Private formLocation As Point()
    Private mouseIsDown As Boolean()
    ''' <summary>
    ''' Every signal definition read from a signal or layout file; the picker offers only these, and
    ''' SelectionForm reads this field directly.
    ''' </summary>
    Private Shared rxEvents As ChannelDefinition()
    ''' <summary>
    ''' Distinct ChannelName values of rxEvents in first-seen order, used as the picker's first
    ''' list.
    ''' </summary>
    Private sectionNames As String()
    ''' <summary>
    ''' One definition per panel: slot n - 1 belongs to the panel whose Tag is n, so Count is both
    ''' the panel count and the number of columns converted and exported.
    ''' </summary>
    Public Shared DisplayChannels As ChannelDefinition()
    Public Shared IsRunning As Boolean
    ''' <summary>
    ''' Shared sample store: each block holds one raw value per panel slot, and SampleCount tells
    ''' how many blocks from index 0 are filled.
    ''' </summary>
    Public Shared SampleBlocks As SampleBlock()
    Public Shared SampleCount As Integer

    Private Sub GroupBox_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' The grab point goes through the form's PointToScreen even though e.Location is relative
        ' to the panel; GroupBox_MouseMove converts the same way, so the form offset cancels in
        ' the difference.
        Dim screenLocation As Point = PointToScreen(e.Location)
        ' Panels are named "group" plus their number, so Mid from character 6 yields the number:
        ' "group12" gives Mid(name, 6, 2) = "12", slot 11.
        Dim groupNumber As Integer = Val(Mid(sender.Name, 6, sender.Name.ToString.Length - 5))
        mouseLocation(groupNumber - 1) = screenLocation
        mouseIsDown(groupNumber - 1) = True
    End Sub
    Private Sub GroupBox_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim groupNumber As Integer = Val(Mid(sender.Name, 6, sender.Name.ToString.Length - 5))
        ' Ends the drag for this panel only; other panels' flags are untouched.
        mouseIsDown(groupNumber - 1) = False
    End Sub

    Private Sub GroupBox_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim panel As GroupBox = sender
        Dim groupNumber As Integer = Val(Mid(sender.Name, 6, sender.Name.ToString.Length - 5))
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If mouseIsDown(groupNumber - 1) Then
                Dim locationNow As Point = PointToScreen(e.Location)
                ' The difference is how far the cursor has slid from the grab point inside the
                ' panel, and moving the panel by it puts the grab point back under the cursor, so
                ' mouseLocation never needs updating: grabbed at (20, 10), a move to (25, 10)
                ' shifts the panel 5 pixels right and the next event starts from (20, 10) again.
                panel.Location += locationNow - mouseLocation(groupNumber - 1)
            End If
        End If
    End Sub
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Twelve slots, indexes 0 to 11, one per possible panel.
        ReDim mouseLocation(11)
        ReDim formLocation(11)
        ReDim mouseIsDown(11)

        ' ReDim to -1 leaves empty arrays rather than Nothing, so the Count checks elsewhere give
        ' 0 before any file is loaded.
        ReDim sectionNames(-1)
        ReDim rxEvents(-1)
        ReDim DisplayChannels(-1)
        ' 20000 blocks of 12 values each are allocated up front, so the store has room for 20000
        ' samples. SampleBlock is a structure, so each block's arrays are assigned through the
        ' array element itself.
        ReDim SampleBlocks(19999)
        For u = 1 To 20000
            ReDim SampleBlocks(u - 1).IntegerValues(11)
            ReDim SampleBlocks(u - 1).ValidFlags(11)
            ReDim SampleBlocks(u - 1).RawValues(11)
        Next
    End Sub

    Private Sub Main_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Resets run state and tries to connect before the user can start polling; if automatic
        ' detection leaves no connection, the user is asked for a port.
        Me.Text = "(New File)"
        SampleCount = 0
        IsRunning = False
        StatusLabel.Text = String.Empty
        SerialPortController.AutoDetectPort(False)
        If Not SerialPortController.IsConnected Then SerialPortController.PromptForPort()
    End Sub

    Private Sub UpdateMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateMenuItem.Click
        MainForm2.Show()
    End Sub
    ''' <summary>
    ''' Fills fIGEO in place (ByRef on an array element) from a line of exactly 14 comma-separated
    ''' fields whose first is defIGEOItem or defIGEOItemTX. Fields 1 to 10 map to the definition and
    ''' 11 to 13 are ignored. Address is parsed as hex, so "0A" gives 10; numeric fields go through
    ''' Val, which yields 0 for text that does not start with a number. Any other line returns False
    ''' and leaves fIGEO untouched.
    ''' </summary>
    Private Function customFileLineParser(ByRef fIGEO As ChannelDefinition, ByVal sLine As String) As Boolean
        Dim sSplit As String()
        Dim ok As Boolean
        Dim strReplacer As Char() = New Char(0) {}
        strReplacer(0) = ","
        sSplit = sLine.Split(strReplacer)
        ok = False
        ' The 14-field count matches what SaveMenuItem_Click writes: 11 values followed by three
        ' empty fields.
        If sSplit.Count = 14 AndAlso (sSplit(0) = "defIGEOItem" Or sSplit(0) = "defIGEOItemTX") Then
            fIGEO.ChannelName = sSplit(1)
            fIGEO.DisplayName = sSplit(2)
            fIGEO.Address = Convert.ToInt32(sSplit(3), 16)
            fIGEO.Size = Val(sSplit(4))
            fIGEO.DataType = sSplit(5)
            fIGEO.ScaleNumerator = Val(sSplit(6))
            fIGEO.ScaleDenominator = Val(sSplit(7))
            fIGEO.Offset = Val(sSplit(8))
            fIGEO.DecimalPlaces = Val(sSplit(9))
            fIGEO.Unit = sSplit(10)
            ok = True
        End If
        Return ok
    End Function
    Private Sub OpenMenuItem_Click(sender As Object, e As EventArgs) Handles OpenMenuItem.Click
        OpenFileDialog.Title = "Open File"
        OpenFileDialog.FileName = String.Empty
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.Filter = "Текст (*.txt)|*.txt|All files (*.*)|*.*"
        OpenFileDialog.ShowDialog()
        ' FileName was cleared just before the dialog, so it is still empty when the user cancels.
        If OpenFileDialog.FileName = String.Empty Then
            Exit Sub
        End If
        ' Replaces the signal list with the defIGEOItem lines of the chosen file; DisplayChannels
        ' and existing panels are left as they are.
        ReDim sectionNames(-1)
        ReDim rxEvents(-1)
        Dim fInput As New StreamReader(OpenFileDialog.FileName)
        Do Until fInput.EndOfStream
            Dim sLine As String = fInput.ReadLine()
            Dim sLineParts As String()
            Dim strReplacer As Char() = New Char(0) {}
            strReplacer(0) = ","
            sLineParts = sLine.Split(strReplacer)

            If sLineParts.Count = 14 Then
                ' A whole-field comparison, so defIGEOItemTX lines are skipped here and only
                ' received-signal definitions are loaded.
                If sLineParts(0) = "defIGEOItem" Then
                    Dim section As Boolean = True
                    ' The linear search keeps sectionNames free of duplicates while preserving the
                    ' order in which channels first appear.
                    For sName = 1 To sectionNames.Count
                        If sectionNames(sName - 1) = sLineParts(1) Then section = False
                    Next
                    If section Then
                        ' ReDim Preserve to the old Count adds one slot: Count 3 gives upper bound
                        ' 3, four elements, and the new name goes in the last.
                        ReDim Preserve sectionNames(sectionNames.Count)
                        sectionNames(sectionNames.Count - 1) = sLineParts(1)
                    End If
                    ' Grows rxEvents by one and parses straight into the new slot.
                    ReDim Preserve rxEvents(rxEvents.Count)
                    If Not customFileLineParser(rxEvents(rxEvents.Count - 1), sLine) Then
                        Stop
                    End If
                End If
            End If
        Loop
        fInput.Close()
    End Sub

    Private Sub LoadLayoutMenuItem_Click(sender As Object, e As EventArgs) Handles LoadLayoutMenuItem.Click
        OpenFileDialog.Title = "Open File"
        OpenFileDialog.FileName = String.Empty
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.Filter = "Текст (*.txt)|*.txt|All files (*.*)|*.*"
        OpenFileDialog.ShowDialog()
        If OpenFileDialog.FileName = String.Empty Then Exit Sub
        Dim groupNumber As Integer
        Dim strReplacer As Char() = New Char(0) {}
        strReplacer(0) = ","
        ' ToArray takes a snapshot, so disposing panels, which removes them, does not change the
        ' collection being enumerated.
        For Each cControl As Control In Me.Controls.Cast(Of Control)().ToArray()
            If TypeOf cControl Is GroupBox Then
                cControl.Dispose()
            End If
        Next
        Dim fInput As New StreamReader(OpenFileDialog.FileName)
        Dim linesUnfiltered As String
        Dim lineParts As String()
        ' rxCount and txCount are the 1-based slot for the next parsed item; each advances only
        ' when a line parses, so a line that fails is overwritten by the next item.
        Dim rxCount As Integer = 1
        Dim txCount As Integer = 1
        Do Until fInput.EndOfStream
            linesUnfiltered = fInput.ReadLine()
            ' Lines are told apart by their leading tag. MainFormWidth and MainFormHeight lines
            ' carry no data and fall through; the size comes from defIGEOFormSize.
            If InStr(linesUnfiltered, "MainFormWidth", CompareMethod.Text) = 1 Then
            ElseIf InStr(linesUnfiltered, "IGEOItemNumber", CompareMethod.Text) = 1 Then
                lineParts = linesUnfiltered.Split(strReplacer)
                Dim rxTotal As Integer = Val(lineParts(1))
                ' Header counts presize the arrays; items beyond the header still fit because each
                ' item branch grows its array when the slot lies past the end.
                ReDim rxEvents(rxTotal - 1)
            ElseIf InStr(linesUnfiltered, "IGEOTXItemNumber", CompareMethod.Text) = 1 Then
                lineParts = linesUnfiltered.Split(strReplacer)
                Dim txTotal As Integer = Val(lineParts(1))
                ReDim DisplayChannels(txTotal - 1)
            ElseIf InStr(linesUnfiltered, "defIGEOFormSize", CompareMethod.Text) = 1 Then
                lineParts = linesUnfiltered.Split(strReplacer)
                Me.Width = Val(lineParts(1))
                Me.Height = Val(lineParts(2))
            ElseIf InStr(linesUnfiltered, "defIGEOItemTX", CompareMethod.Text) = 1 Then
                ' This branch must come before the defIGEOItem one: InStr = 1 is a prefix test,
                ' and defIGEOItem is a prefix of defIGEOItemTX.
                If txCount > DisplayChannels.Count Then ReDim Preserve DisplayChannels(txCount - 1)
                If customFileLineParser(DisplayChannels(txCount - 1), linesUnfiltered) Then
                    txCount += 1
                End If
            ElseIf InStr(linesUnfiltered, "defIGEOItem", CompareMethod.Text) = 1 Then
                If rxCount > rxEvents.Count Then
                    ReDim Preserve rxEvents(rxCount - 1)
                End If
                If customFileLineParser(rxEvents(rxCount - 1), linesUnfiltered) Then
                    rxCount += 1
                End If
            ElseIf InStr(linesUnfiltered, "defIGEOFormPosition", CompareMethod.Text) = 1 Then
                lineParts = linesUnfiltered.Split(strReplacer)
                groupNumber = Val(lineParts(1))
                Dim x As Integer = Val(lineParts(2))
                Dim y As Integer = Val(lineParts(3))
                ' A panel line needs its definition already in DisplayChannels(groupNumber - 1),
                ' so position lines must follow the defIGEOItemTX lines, as SaveMenuItem_Click
                ' writes them. The panel keeps its saved number and position.
                createTxGroupBox(False, groupNumber, x, y, DisplayChannels(groupNumber - 1).DisplayName, DisplayChannels(groupNumber - 1).Unit)
            End If
        Loop
        fInput.Close()

        ' rxCount - 1 is the number of items parsed. With a header of 5 and 3 items parsed,
        ' this keeps rxEvents(0..2). With none parsed, it becomes an empty array.
        If rxCount - 1 < rxEvents.Count Then
            ReDim Preserve rxEvents(rxCount - 1 - 1)
        End If
        If txCount - 1 < DisplayChannels.Count Then
            ReDim Preserve DisplayChannels(txCount - 1 - 1)
        End If

        ' sectionNames is rebuilt from the loaded rxEvents as distinct ChannelName values in
        ' first-seen order; Exit For stops at the first match.
        ReDim sectionNames(-1)
        For u = 1 To rxEvents.Count
            Dim section As Boolean = True
            For sName = 1 To sectionNames.Count
                If sectionNames(sName - 1) = rxEvents(u - 1).ChannelName Then
                    section = False
                    Exit For
                End If
            Next
            If section Then
                ReDim Preserve sectionNames(sectionNames.Count)
                sectionNames(sectionNames.Count - 1) = rxEvents(u - 1).ChannelName
            End If
        Next
    End Sub
    Private Sub SaveMenuItem_Click(sender As Object, e As EventArgs) Handles SaveMenuItem.Click
        SaveFileDialog.FileName = String.Empty
        SaveFileDialog.Filter = "Текст (*.txt)|*.txt|All files (*.*)|*.*"
        Dim answer = SaveFileDialog.ShowDialog()
        If answer = Windows.Forms.DialogResult.Cancel Then Exit Sub
        Dim fOutStream As StreamWriter = New StreamWriter(SaveFileDialog.FileName)
        ' Writes the format LoadLayoutMenuItem_Click reads: two placeholder lines, the two counts,
        ' the form size, every rxEvents item, every DisplayChannels item, then one position line
        ' per panel.
        fOutStream.WriteLine("MainFormWidth")
        fOutStream.WriteLine("MainFormHeight")
        fOutStream.WriteLine("IGEOItemNumber," & rxEvents.Count)
        fOutStream.WriteLine("IGEOTXItemNumber," & DisplayChannels.Count)
        fOutStream.WriteLine("defIGEOFormSize," & Me.Width.ToString & "," & Me.Height.ToString)

        For u = 1 To rxEvents.Count
            Dim cLine As String
            cLine = "defIGEOItem,"
            cLine = cLine & rxEvents(u - 1).ChannelName & ","
            cLine = cLine & rxEvents(u - 1).DisplayName & ","
            ' X2 writes the address as at least two hex digits, so 10 becomes "0A", matching the
            ' base-16 parse in customFileLineParser.
            cLine = cLine & rxEvents(u - 1).Address.ToString("X2") & ","
            cLine = cLine & rxEvents(u - 1).Size.ToString & ","
            cLine = cLine & rxEvents(u - 1).DataType & ","
            cLine = cLine & rxEvents(u - 1).ScaleNumerator.ToString & ","
            cLine = cLine & rxEvents(u - 1).ScaleDenominator.ToString & ","
            cLine = cLine & rxEvents(u - 1).Offset.ToString & ","
            cLine = cLine & rxEvents(u - 1).DecimalPlaces.ToString & ","
            ' The three trailing commas add three empty fields, bringing the line to the 14 fields
            ' the parser requires.
            cLine = cLine & rxEvents(u - 1).Unit & ",,,"
            fOutStream.WriteLine(cLine)
        Next
        For u = 1 To DisplayChannels.Count
            Dim cLine As String
            cLine = "defIGEOItemTX,"
            cLine = cLine & DisplayChannels(u - 1).ChannelName & ","
            cLine = cLine & DisplayChannels(u - 1).DisplayName & ","
            cLine = cLine & DisplayChannels(u - 1).Address.ToString("X2") & ","
            cLine = cLine & DisplayChannels(u - 1).Size.ToString & ","
            cLine = cLine & DisplayChannels(u - 1).DataType & ","
            cLine = cLine & DisplayChannels(u - 1).ScaleNumerator.ToString & ","
            cLine = cLine & DisplayChannels(u - 1).ScaleDenominator.ToString & ","
            cLine = cLine & DisplayChannels(u - 1).Offset.ToString & ","
            cLine = cLine & DisplayChannels(u - 1).DecimalPlaces.ToString & ","
            cLine = cLine & DisplayChannels(u - 1).Unit & ",,,"
            fOutStream.WriteLine(cLine)
        Next

        For Each cControl As Control In Me.Controls
            If TypeOf cControl Is GroupBox Then
                ' The panel's Tag is its number, so the loader can put each panel back at the same
                ' DisplayChannels slot.
                Dim lineFinal As String = "defIGEOFormPosition" & "," & cControl.Tag & "," & cControl.Location.X.ToString & "," & cControl.Location.Y.ToString
                fOutStream.WriteLine(lineFinal)
            End If
        Next

        fOutStream.Close()
    End Sub
    Private Function findTxByRxName(ByVal elementNumber As Integer) As Boolean
        Dim changeMade As Boolean = False
        ' Selecting index 0 needs at least one entry. Both callers return early when rxEvents is
        ' empty, and each loader builds sectionNames from rxEvents.
        selectionDialog._channelComboBox.Items.Clear()
        For lName = 1 To sectionNames.Count
            selectionDialog._channelComboBox.Items.Add(sectionNames(lName - 1))
        Next

        ' Setting SelectedIndex can raise SelectionForm's SelectedIndexChanged, which also fills
        ' the signal list; the list is then cleared and refilled here for the first channel, so
        ' the result is the same.
        selectionDialog._channelComboBox.SelectedIndex = 0
        selectionDialog._groupComboBox.Items.Clear()
        For lName = 1 To rxEvents.Count
            If rxEvents(lName - 1).ChannelName = sectionNames(0) Then
                selectionDialog._groupComboBox.Items.Add(rxEvents(lName - 1).DisplayName)
            End If
        Next

        selectionDialog._groupComboBox.SelectedIndex = 0
        selectionDialog.IsDone = False
        selectionDialog.IsCancelled = False
        ' The picker is shown modeless, and this loop pumps messages until OK or Cancel sets
        ' IsDone, so the method returns only after a choice while the UI stays responsive.
        selectionDialog.Show()

        Do Until selectionDialog.IsDone
            Application.DoEvents()
        Loop

        If selectionDialog.IsCancelled Then Return changeMade
        ' The first rxEvents entry matching both the chosen channel and signal is copied into the
        ' panel's slot. ChannelDefinition is a structure, so later changes to rxEvents do not
        ' reach it. With no match the method returns False.
        For tName = 1 To rxEvents.Count
            If rxEvents(tName - 1).ChannelName = selectionDialog.SelectedChannel AndAlso rxEvents(tName - 1).DisplayName = selectionDialog.SelectedGroup Then
                DisplayChannels(elementNumber - 1) = rxEvents(tName - 1)
                changeMade = True : Exit For
            End If
        Next
        Return changeMade
    End Function
    Private Sub txClick(sender As Object, e As EventArgs)
        Dim txLabel As Label = CType(sender, Label)
        Dim txGroup As GroupBox = txLabel.Parent
        ' The parent panel's Tag is its 1-based number, the value findTxByRxName uses to pick the
        ' DisplayChannels slot.
        Dim txNumber As Integer = Val(txGroup.Tag)
        If rxEvents.Count = 0 Then
            MsgBox("There are no signals", MsgBoxStyle.OkOnly, "Warning")
            Exit Sub
        End If
        ' Under Mono the label keeps the mouse captured until this handler returns: release it, or
        ' the picker that findTxByRxName waits for gets no clicks.
        txLabel.Capture = False
        ' After a new pick the panel is relabelled and the value label's Tag set to the new
        ' address, which AcquisitionWorker_DoWork compares with DisplayChannels.
        If findTxByRxName(txNumber) Then
            txGroup.Text = DisplayChannels(txNumber - 1).DisplayName
            Dim valueLabel As Label = CType(txGroup.Controls("L2"), Label)
            valueLabel.Text = "0x"
            valueLabel.Tag = DisplayChannels(txNumber - 1).Address.ToString("X2")

            Dim unitLabel As Label = CType(txGroup.Controls("LType"), Label)
            unitLabel.Text = DisplayChannels(txNumber - 1).Unit
        End If
    End Sub
    Private Sub createTxGroupBox(ByVal mkNew As Boolean, ByVal groupNumber As Integer, ByVal x As Integer, ByVal y As Integer, ByVal txName As String, ByVal txType As String)
        ' mkNew True picks a new signal and places the panel itself. False, from the layout
        ' loader, uses the given number, position and texts and expects
        ' DisplayChannels(groupNumber - 1) to be filled already.
        If mkNew Then
            If rxEvents.Count = 0 Then
                MsgBox("There are no signals", MsgBoxStyle.OkOnly, "Warning")
                Exit Sub
            End If
            ' The drag arrays and sample blocks hold 12 panels.
            If DisplayChannels.Count = 12 Then
                MsgBox("There are 12 panels already", MsgBoxStyle.OkOnly, "Warning")
                Exit Sub
            End If
            ' The new panel takes the next number and sits 10 pixels further down and right per
            ' existing panel: with 2 panels the new one is number 3 at (50, 50).
            groupNumber = DisplayChannels.Count
            groupNumber += 1
            x = 30 + DisplayChannels.Count * 10
            y = 30 + DisplayChannels.Count * 10
            ' The slot is added before the picker so findTxByRxName can write into it, and it is
            ' removed again on cancel so Count stays equal to the panel count.
            ReDim Preserve DisplayChannels(groupNumber - 1)
            If Not findTxByRxName(groupNumber) Then
                ReDim Preserve DisplayChannels(groupNumber - 2)
                Exit Sub
            End If
            txName = DisplayChannels(groupNumber - 1).DisplayName
            txType = DisplayChannels(groupNumber - 1).Unit
        End If

        Dim newGroupBox As New GroupBox
        newGroupBox.Font = New Font("Microsoft Sans Serif", 9)
        newGroupBox.Size = New Size(181, 124)
        ' The Name "group" & n is parsed back by the mouse handlers and matched by
        ' RemoveGroupMenuItem_Click; Tag holds n for txClick, saving and the worker.
        newGroupBox.Name = "group" & groupNumber
        newGroupBox.Tag = groupNumber.ToString
        newGroupBox.Text = txName
        newGroupBox.Location = New Point(x, y)
        AddHandler newGroupBox.MouseDown, AddressOf GroupBox_MouseDown
        AddHandler newGroupBox.MouseUp, AddressOf GroupBox_MouseUp
        AddHandler newGroupBox.MouseMove, AddressOf GroupBox_MouseMove

        Dim txL1 As New Label
        ' txClick and the worker find the value label by the name L2; its Tag keeps the hex
        ' address for the worker's consistency check.
        txL1.Name = "L2"
        txL1.Font = New Font("Microsoft Sans Serif", 36)
        txL1.Text = "0x"
        txL1.Tag = DisplayChannels(groupNumber - 1).Address.ToString("X2")
        txL1.Location = New Point(4, 36)
        txL1.AutoSize = True
        ' Double-clicking the value opens the picker to change this panel's signal.
        AddHandler txL1.DoubleClick, AddressOf txClick
        newGroupBox.Controls.Add(txL1)
        txL1 = New Label
        txL1.Name = "LType"
        txL1.Font = New Font("Microsoft Sans Serif", 9.75)
        txL1.Text = txType
        txL1.Location = New Point(6, 91)
        txL1.AutoSize = False
        txL1.TextAlign = ContentAlignment.TopCenter
        txL1.Size = New Size(129, 18)
        newGroupBox.Controls.Add(txL1)

        Me.Controls.Add(newGroupBox)
        ' Brought to front so a new panel is drawn over any panels it overlaps.
        Me.Controls(newGroupBox.Name).BringToFront()
    End Sub

    Private Sub AddGroupMenuItem_Click(sender As Object, e As EventArgs) Handles AddGroupMenuItem.Click
        createTxGroupBox(True, 0, 0, 0, String.Empty, String.Empty)
    End Sub
    Private Sub RemoveGroupMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveGroupMenuItem.Click
        If DisplayChannels.Count = 0 Then Exit Sub
        Dim lastIndex As Integer = DisplayChannels.Count - 1
        ' Only the highest-numbered panel is removed, keeping numbers 1 to Count contiguous; with
        ' one panel, ReDim to -1 leaves an empty array.
        ReDim Preserve DisplayChannels(lastIndex - 1)
        Dim txName As String = "group" & (lastIndex + 1).ToString
        For Each cControl As Control In Me.Controls
            If TypeOf cControl Is GroupBox Then
                If cControl.Name = txName Then
                    Me.Controls.Remove(cControl)
                End If
            End If
        Next
    End Sub

    Private Sub StartButton_Click(sender As Object, e As EventArgs) Handles StartButton.Click
        If DisplayChannels.Count = 0 Then
            StatusLabel.Text = "There are no signals to poll"
            Exit Sub
        End If
        If Not SerialPortController.IsConnected Then
            StatusLabel.Text = "Conection is unstable"
            Exit Sub
        End If
        ' When not running it resets SampleCount, prepares the reader's buffer and starts the
        ' worker; when IsRunning is already set it calls ExitBuffer instead.
        If Not IsRunning Then
            SampleCount = 0
            DeviceAdapter.Current.GetReader().InitBuffer()
            StatusLabel.Text = String.Empty
            AcquisitionWorker.RunWorkerAsync()
        Else
            DeviceAdapter.Current.GetReader().ExitBuffer()
            StatusLabel.Text = String.Empty
        End If
    End Sub
    Private Function convertReading(ByVal kk As Integer, ByVal tempIGEOValue As UInt32) As Single
        Dim tempSingleValue As Single
        Dim tempIGEOValueLong As Int64 = tempIGEOValue
        ' A numeric DataType names a bit: the raw value is halved that many times, then masked
        ' with 1. DataType "3" with raw 12 (binary 1100) gives 12 \ 8 = 1, then 1. Bit values skip
        ' scaling.
        If IsNumeric(DisplayChannels(kk).DataType) Then
            For i = 1 To Val(DisplayChannels(kk).DataType)
                tempIGEOValueLong = tempIGEOValueLong \ 2
            Next
            tempIGEOValueLong = tempIGEOValueLong And 1
            tempSingleValue = tempIGEOValueLong
        Else
            ' DataType S marks a signed value of Size bytes stored in two's complement; any other
            ' text leaves the raw value unsigned.
            Select Case DisplayChannels(kk).DataType.ToUpper
                Case "S"
                    tempIGEOValueLong = tempIGEOValue
                    Select Case DisplayChannels(kk).Size
                        Case 1
                            tempIGEOValueLong = tempIGEOValueLong And 255
                            ' For one byte, raw 200 is above 127, so it becomes -(256 - 200) =
                            ' -56.
                            If tempIGEOValueLong > 127 Then
                                tempIGEOValueLong = 256 - tempIGEOValueLong
                                tempIGEOValueLong *= -1
                            End If
                        Case 2
                            tempIGEOValueLong = tempIGEOValueLong And 65535
                            If tempIGEOValueLong > 32767 Then
                                tempIGEOValueLong = 65536 - tempIGEOValueLong
                                tempIGEOValueLong *= -1
                            End If
                        Case 3
                            tempIGEOValueLong = tempIGEOValueLong And 16777215
                            If tempIGEOValueLong > 8388607 Then
                                tempIGEOValueLong = 16777216D - tempIGEOValueLong
                                tempIGEOValueLong *= -1
                            End If
                        Case 4
                            ' Four bytes need no mask, since the UInt32 input already fits; values
                            ' above 2147483647 become negative the same way.
                            If tempIGEOValueLong > 2147483647D Then
                                tempIGEOValueLong = 4294967296D - tempIGEOValueLong
                                tempIGEOValueLong *= -1
                            End If
                    End Select
            End Select
            ' The result is value × ScaleNumerator / ScaleDenominator + Offset in Single
            ' arithmetic: with 1/10, offset -40 and value 500, it gives 50 - 40 = 10.
            tempSingleValue = CSng(DisplayChannels(kk).ScaleNumerator) / CSng(DisplayChannels(kk).ScaleDenominator)
            tempSingleValue *= tempIGEOValueLong
            tempSingleValue += DisplayChannels(kk).Offset
        End If
        Return tempSingleValue
    End Function
    ''' <summary>
    ''' Each panel's value label is found by Tag - 1. Labels are then refreshed every 250 ms from
    ''' the newest sample block, SampleCount - 1, while IsRunning holds, on the UI thread that owns
    ''' them.
    ''' </summary>
    Private Sub AcquisitionWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles AcquisitionWorker.DoWork
        Dim cControl As Control
        Dim labelIndex As Integer
        ' One label per panel slot, sized from DisplayChannels.Count when the worker starts.
        Dim labelArray(DisplayChannels.Count - 1) As Label
        For Each cControl In Me.Controls
            If TypeOf cControl Is GroupBox Then
                labelIndex = Val(cControl.Tag - 1)
                labelArray(labelIndex) = Controls.Item(cControl.Name).Controls("L2")
                If labelArray(labelIndex).Tag <> DisplayChannels(labelIndex).Address.ToString("X2") Then Stop
            End If
        Next
        System.Threading.Thread.Sleep(1000)
        Do While IsRunning
            ' The newest index is read before Invoke and captured by the lambda, so every label in
            ' one pass comes from the same block.
            Dim indLogNow As Integer = SampleCount - 1
            ' Invoke blocks until the update finishes, so passes never overlap and each 250 ms
            ' sleep follows a completed pass.
            Invoke(New MethodInvoker(Sub()
                For kk = 1 To DisplayChannels.Count
                    Dim tempSingleValue As Single = convertReading(kk - 1, SampleBlocks(indLogNow).RawValues(kk - 1))
                    ' DecimalPlaces 1 to 3 give that many digits after the point; 0 and every
                    ' other value share one format.
                    If DisplayChannels(kk - 1).DecimalPlaces = 0 Then
                        labelArray(kk - 1).Text = tempSingleValue.ToString("0x")
                    ElseIf DisplayChannels(kk - 1).DecimalPlaces = 1 Then
                        labelArray(kk - 1).Text = tempSingleValue.ToString("0.0")
                    ElseIf DisplayChannels(kk - 1).DecimalPlaces = 2 Then
                        labelArray(kk - 1).Text = tempSingleValue.ToString("0.00")
                    ElseIf DisplayChannels(kk - 1).DecimalPlaces = 3 Then
                        labelArray(kk - 1).Text = tempSingleValue.ToString("0.000")
                    Else : labelArray(kk - 1).Text = tempSingleValue.ToString("0x")
                    End If
                Next kk
            End Sub))

            System.Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>
    ''' Export runs only when samples exist and the checkbox is set. It writes a header of display
    ''' names, then one row per sample converted through convertReading with the current channel
    ''' definitions, written with a decimal point so that commas only separate the fields. For
    ''' example, two channels give the header "Speed,Temp".
    ''' </summary>
    Private Sub AcquisitionWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AcquisitionWorker.RunWorkerCompleted
        If SampleCount > 0 Then
            If LogCheckBox.Checked Then
                SaveFileDialog.FileName = String.Empty
                SaveFileDialog.Filter = "Текст (*.txt)|*.txt|All files (*.*)|*.*"
                Dim answer As DialogResult = SaveFileDialog.ShowDialog
                ' Cancelling returns before the status label is set to Ready.
                If answer = Windows.Forms.DialogResult.Cancel Then Exit Sub
                Dim fOutStream As New StreamWriter(SaveFileDialog.FileName)
                Dim fLine As String
                fLine = String.Empty
                ' Every name but the last gets a trailing comma, and the last is appended alone so
                ' the line does not end in a separator; StartButton_Click requires at least one
                ' panel before starting the worker.
                For kk = 1 To DisplayChannels.Count - 1
                    fLine &= DisplayChannels(kk - 1).DisplayName & ","
                Next kk
                fLine = fLine & DisplayChannels(DisplayChannels.Count - 1).DisplayName
                fOutStream.WriteLine(fLine)
                ' Each row recomputes values from the stored raw data with the definitions current
                ' at export time.
                For sampleNumber = 1 To SampleCount
                    fLine = String.Empty
                    For kk = 1 To DisplayChannels.Count - 1
                        fLine &= convertReading(kk - 1, SampleBlocks(sampleNumber - 1).RawValues(kk - 1)).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    Next kk
                    fLine &= convertReading(DisplayChannels.Count - 1, SampleBlocks(sampleNumber - 1).RawValues(DisplayChannels.Count - 1)).ToString(Globalization.CultureInfo.InvariantCulture)
                    fOutStream.WriteLine(fLine)
                Next sampleNumber
                fOutStream.Close()
            End If
        End If
        StatusLabel.Text = "Ready"
    End Sub

    Partial Public Class SelectionForm
        Inherits Form

        Private doneFlag As Boolean
        Private cancelledFlag As Boolean
        Private selectedChannelText As String
        Private selectedGroupText As String
        Public _channelComboBox As ComboBox
        Public _groupComboBox As ComboBox
        Public _okButton As Button
        Public _cancelButton As Button

        Public Sub New()
            Me.IsDone = False
            Me.IsCancelled = False
            Me.Text = "Select signal"
            Me.Size = New Size(300, 150)
            ' With no control box the window can be left only through OK or Cancel, and both set
            ' IsDone and end the wait loop in findTxByRxName.
            ControlBox = False
            _channelComboBox = New ComboBox()
            _channelComboBox.Name = "ChannelComboBox"
            _channelComboBox.Location = New Point(10, 10)
            _channelComboBox.Size = New Size(260, 20)
            AddHandler _channelComboBox.SelectedIndexChanged, AddressOf ChannelComboBox_SelectedIndexChanged
            _groupComboBox = New ComboBox()
            _groupComboBox.Name = "GroupComboBox"
            _groupComboBox.Location = New Point(10, 40)
            _groupComboBox.Size = New Size(260, 20)
            _okButton = New Button()
            _okButton.Name = "OkButton"
            _okButton.Text = "OK"
            _okButton.Location = New Point(10, 70)
            _okButton.Size = New Size(60, 25)
            AddHandler _okButton.Click, AddressOf OkButton_Click
            _cancelButton = New Button()
            _cancelButton.Name = "CancelButton"
            _cancelButton.Text = "Cancel"
            _cancelButton.Location = New Point(80, 70)
            _cancelButton.Size = New Size(60, 25)
            AddHandler _cancelButton.Click, AddressOf CancelButton_Click
            Me.Controls.Add(_channelComboBox)
            Me.Controls.Add(_groupComboBox)
            Me.Controls.Add(_okButton)
            Me.Controls.Add(_cancelButton)
        End Sub

        Public Property IsDone As Boolean
            Get
                Return doneFlag
            End Get
            Set(value As Boolean)
                doneFlag = value
            End Set
        End Property

        Public Property IsCancelled As Boolean
            Get
                Return cancelledFlag
            End Get
            Set(value As Boolean)
                cancelledFlag = value
            End Set
        End Property

        Public ReadOnly Property SelectedChannel As String
            Get
                Return selectedChannelText
            End Get
        End Property

        Public ReadOnly Property SelectedGroup As String
            Get
                Return selectedGroupText
            End Get
        End Property

        ''' <summary>
        ''' Refills the signal list with the display names of the chosen channel and selects the
        ''' first.
        ''' </summary>
        Private Sub ChannelComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            _groupComboBox.Items.Clear()
            ' Reads MainForm's shared rxEvents directly, so it lists the same definitions
            ' findTxByRxName searches.
            For lName = 1 To rxEvents.Count
                If rxEvents(lName - 1).ChannelName = _channelComboBox.Text Then
                    _groupComboBox.Items.Add(rxEvents(lName - 1).DisplayName)
                End If
            Next
            ' Each listed channel came from rxEvents, so at least one signal matches and index 0
            ' exists.
            _groupComboBox.SelectedIndex = 0
        End Sub

        ' The form is shown again for every pick, so it is hidden, never closed.
        Private Sub OkButton_Click(sender As Object, e As EventArgs)
            ' The texts are captured before hiding, and IsDone is set last, so findTxByRxName sees
            ' the selection as soon as its loop ends.
            selectedChannelText = _channelComboBox.Text
            selectedGroupText = _groupComboBox.Text
            Me.Hide()
            IsDone = True
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As EventArgs)
            ' IsCancelled is set before IsDone, so the waiting loop sees the cancel when it exits.
            IsCancelled = True
            Me.Hide()
            IsDone = True
        End Sub
    End Class

    ''' <summary>
    ''' One sample: each array has 12 slots, one per panel, allocated in Main_Load; convertReading
    ''' reads RawValues.
    ''' </summary>
    Public Structure SampleBlock
        Public IntegerValues As Integer()
        Public ValidFlags As Boolean()
        Public RawValues As UInteger()
    End Structure

    ''' <summary>
    ''' One signal definition, with fields in the order of fields 1 to 10 of the file's item lines.
    ''' </summary>
    Public Structure ChannelDefinition
        Public ChannelName As String
        Public DisplayName As String
        Public Address As Integer
        Public Size As Integer
        Public DataType As String
        Public ScaleNumerator As Integer
        Public ScaleDenominator As Integer
        Public Offset As Integer
        Public DecimalPlaces As Integer
        Public Unit As String
    End Structure
End Class
