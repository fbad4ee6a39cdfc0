''' <summary>
''' Checks MainForm against the example layout in stubs: loading it as a signal file, loading and
''' saving panels, the signal picker, changing, removing and dragging panels, and converting raw
''' readings. Private fields and methods are reached by reflection. Mouse and keyboard input is
''' raised through each control's On... methods. DisplayChannels is shared, so each test that
''' depends on it either loads the layout or sets the array itself.
''' </summary>
<Collection("Unit")>
Public Class MainFormTests
    <Fact>
    Public Sub SignalFileLoadsOnlyItsDefIGEOItemLines()
        Using form As New MainForm
            form.Show()
            ' The open dialog blocks the click, so its answer is queued before the click.
            Answer("Open File", LayoutFile, "Open")
            form.OpenMenuItem.PerformClick()
            Dim signals = Hidden(Of MainForm.ChannelDefinition())(form, "rxEvents")
            Assert.Equal({"Temp", "Trim", "Fan"}, signals.Select(Function(s) s.DisplayName))
            Assert.Equal(&H102, signals(1).Address)
            Assert.Equal("S", signals(1).DataType)
            Assert.Equal(-40, signals(0).Offset)
            Assert.Equal({"Engine", "Flags"}, Hidden(Of String())(form, "sectionNames"))
        End Using
    End Sub

    <Fact>
    Public Sub LayoutLoadsPanelsAndSavesThemBack()
        Using form = ShowWithLayout()
            Assert.Equal(New Size(600, 400), form.Size)
            Assert.Equal(New Point(200, 40), form.Controls("group2").Location)
            Assert.Equal("Trim", form.Controls("group2").Text)
            Assert.Equal("deg", form.Controls("group2").Controls("LType").Text)
            Dim saved = IO.Path.GetFullPath("saved.txt")
            IO.File.Delete(saved)
            Answer("Save As", saved, "Save")
            form.SaveMenuItem.PerformClick()
            ' Skip(1) drops the layout's first line, and sorting both sides ignores line order.
            ' The saved file must therefore hold exactly the layout's other lines.
            Dim expected = IO.File.ReadAllLines(LayoutFile).Skip(1).OrderBy(Function(l) l)
            Assert.Equal(expected, IO.File.ReadAllLines(saved).OrderBy(Function(l) l))
        End Using
    End Sub
End Class

''' <summary>
''' These tests add, change, remove and drag panels on a shown MainForm, and trace raw readings
''' through convertReading.
''' </summary>
<Collection("Unit")>
Public Class PanelTests
    <Fact>
    Public Sub PickerFollowsTheChannelAndOkAddsAPanelWhileCancelAddsNone()
        Using form As New MainForm
            form.Show()
            Answer("Open File", LayoutFile, "Open")
            form.OpenMenuItem.PerformClick()
            Dim groups As String() = Nothing
            ' Choosing the second channel entry narrows the group list to Fan. The first channel
            ' entry is then accepted with its second group, Trim.
            WhenShown("Select signal", Sub(picker)
                                           Dim selection = CType(picker, MainForm.SelectionForm)
                                           selection._channelComboBox.SelectedIndex = 1
                                           groups = selection._groupComboBox.Items.Cast(Of String)().ToArray()
                                           selection._channelComboBox.SelectedIndex = 0
                                           selection._groupComboBox.SelectedIndex = 1
                                           selection._okButton.PerformClick()
                                       End Sub)
            form.AddGroupMenuItem.PerformClick()
            Assert.Equal({"Fan"}, groups)
            Assert.Equal("Trim", form.Controls("group1").Text)
            Assert.Equal("Trim", MainForm.DisplayChannels.Single().DisplayName)
            Answer("Select signal", Nothing, "Cancel")
            form.AddGroupMenuItem.PerformClick()
            Assert.Single(MainForm.DisplayChannels)
            Assert.Null(form.Controls("group2"))
            ' The drag arrays and sample blocks hold 12 panels, so a 13th is refused.
            MainForm.DisplayChannels = Enumerable.Repeat(MainForm.DisplayChannels(0), 12).ToArray()
            ' Answering the warning lets the refused add return, and the count stays at 12.
            Answer("Warning", Nothing, "OK")
            form.AddGroupMenuItem.PerformClick()
            Assert.Equal(12, MainForm.DisplayChannels.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickOnAValueGivesThePanelAnotherSignal()
        Using form = ShowWithLayout()
            ' captured starts as True, so the later assert fails unless the picker opened and saw
            ' the label's capture released.
            Dim panel = form.Controls("group1"), captured As Boolean = True
            WhenShown("Select signal", Sub(picker)
                                           captured = panel.Controls("L2").Capture
                                           CType(picker, MainForm.SelectionForm)._channelComboBox.SelectedIndex = 1
                                           CType(picker, MainForm.SelectionForm)._okButton.PerformClick()
                                       End Sub)
            ' Under Mono a double-click reaches the label while it holds the mouse captured.
            panel.Controls("L2").Capture = True
            Raise(panel.Controls("L2"), "OnDoubleClick", EventArgs.Empty)
            Assert.False(captured)
            ' With the second channel entry and no group chosen, the panel shows Fan. Its L2 Tag
            ' is Fan's address, 104 hex, held as text.
            Assert.Equal({"Fan", "on", "104"}, {panel.Text, panel.Controls("LType").Text, panel.Controls("L2").Tag})
            Assert.Equal(&H104, MainForm.DisplayChannels(0).Address)
        End Using
    End Sub

    <Fact>
    Public Sub CloseAllRemovesOnlyTheLastPanel()
        Using form = ShowWithLayout()
            ' Only the last panel, group3, goes, and its channel Fan leaves DisplayChannels.
            form.RemoveGroupMenuItem.PerformClick()
            Assert.Null(form.Controls("group3"))
            Assert.NotNull(form.Controls("group2"))
            Assert.Equal({"Temp", "Trim"}, MainForm.DisplayChannels.Select(Function(c) c.DisplayName))
        End Using
    End Sub

    <Fact>
    Public Sub DraggingMovesThePanelOnlyWhileTheButtonIsDown()
        Using form = ShowWithLayout()
            Dim panel = form.Controls("group2")
            ' A press at (5, 5) and a move to (25, 15) shift the panel by (20, 10), from (200, 40)
            ' to (220, 50). If the panel still followed after release, the later move would leave
            ' it at (240, 50).
            Raise(panel, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Raise(panel, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 25, 15, 0))
            Raise(panel, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 25, 15, 0))
            Raise(panel, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 45, 15, 0))
            Assert.Equal(New Point(220, 50), panel.Location)
        End Using
    End Sub

    ''' <summary> A numeric DataType picks a bit; otherwise "S" sign-extends Size bytes, then scale and offset apply. </summary>
    <Theory>
    <InlineData("U", 2, 1, 10, -40, 650UI, 25.0)>
    <InlineData("S", 1, 1, 1, 0, 200UI, -56.0)>
    <InlineData("s", 2, 1, 1, 0, 65526UI, -10.0)>
    <InlineData("S", 2, 1, 1, 0, 100UI, 100.0)>
    <InlineData("S", 3, 1, 1, 0, 16777215UI, -1.0)>
    <InlineData("S", 4, 2, 1, 0, 4294967295UI, -2.0)>
    <InlineData("S", 5, 1, 1, 0, 200UI, 200.0)>
    <InlineData("3", 1, 1, 1, 0, 8UI, 1.0)>
    Public Sub ConvertReadingAppliesBitSignScaleAndOffset(dataType As String, size As Integer, numerator As Integer, denominator As Integer, offset As Integer, raw As UInteger, expected As Double)
        ' Worked rows: 650 * 1 / 10 - 40 = 25. One signed byte of 200 is 200 - 256 = -56. Two
        ' bytes of 65526 give -10 for "s" as for "S". All ones in three bytes is -1, and in four
        ' bytes times 2 is -2. Size 5 leaves 200 unsigned. Type "3" takes bit 3 of 8, which is 1.
        MainForm.DisplayChannels = {New MainForm.ChannelDefinition With {.DataType = dataType, .Size = size, .ScaleNumerator = numerator, .ScaleDenominator = denominator, .Offset = offset}}
        Using form As New MainForm
            ' convertReading is private and is called with 0 and the raw value. It reads the
            ' channel from the shared DisplayChannels, which is why that array is set above.
            Dim convertReading = GetType(MainForm).GetMethod("convertReading", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.Equal(expected, CSng(convertReading.Invoke(form, {0, raw})), 4)
        End Using
    End Sub
End Class
