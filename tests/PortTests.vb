''' <summary>
''' Runs the serial link against the unit behind COM7: finding the port, running without the unit,
''' polling and display, exporting samples, and big-endian reads from the receive buffer. The
''' fixture is injected so that one test can stop the unit and start it again.
''' </summary>
<Collection("Unit")>
Public Class PortTests
    Private ReadOnly Unit As UnitFixture

    Public Sub New(unit As UnitFixture)
        Me.Unit = unit
    End Sub

    <Fact>
    Public Sub AutoDetectPortConnectsToTheRegisteredUnit()
        ' Closing first makes AutoDetectPort find the port again, through the COM7 entry the unit
        ' registers under SERIALCOMM.
        SerialPortController.ClosePort()
        SerialPortController.AutoDetectPort(False)
        Assert.True(SerialPortController.IsConnected)
        Assert.Equal("COM7", SerialPortController.PortName)
        Assert.True(SerialPortController.IsPortDeviceListed())
    End Sub

    <Fact>
    Public Sub WithoutTheUnitTheProgramAsksForThePortAndStartSaysUnstable()
        ' Stopping socat removes COM7. The Finally block restarts it so that later tests in the
        ' collection still find the unit.
        Unit.Stop()
        Try
            SerialPortController.ClosePort()
            Using form As New MainForm
                Dim asked As Boolean
                ' The prompt appears while the form starts, so it is queued before Show. WaitUntil
                ' then pumps messages until the prompt has been answered with empty text.
                WhenShown("Помилка підключення", Sub(prompt)
                                                       asked = True
                                                       Reply(prompt, String.Empty, "OK")
                                                   End Sub)
                form.Show()
                WaitUntil(Function() asked)
                MainForm.DisplayChannels = {New MainForm.ChannelDefinition}
                form.StartButton.PerformClick()
                Assert.Equal("Conection is unstable", form.StatusLabel.Text)
            End Using
        Finally
            Unit.Start()
        End Try
    End Sub

    <Fact>
    Public Sub StartPollsTheUnitAndShowsItsValuesUntilStopped()
        ' The labels belong to the UI thread: a write from another thread throws.
        Control.CheckForIllegalCrossThreadCalls = True
        Using form = ShowWithLayout()
            form.StartButton.PerformClick()
            WaitUntil(Function() MainForm.SampleCount >= 2)
            ' memory.txt gives 650, 65526 and 8 for the layout's three channels. The fourth slot
            ' has no channel, so ReadRound never marks it valid.
            Assert.Equal({650UI, 65526UI, 8UI}, MainForm.SampleBlocks(0).RawValues.Take(3))
            Assert.Equal({True, True, True, False}, MainForm.SampleBlocks(0).ValidFlags.Take(4))
            WaitUntil(Function() form.Controls("group3").Controls("L2").Text = "1x")
            ' The values are 650 / 10 - 40 = 25, 65526 as two signed bytes = -10, and bit 3 of 8 =
            ' 1.
            Assert.Equal({"25,0", "-10x"}, {form.Controls("group1").Controls("L2").Text, form.Controls("group2").Controls("L2").Text})
            form.StartButton.PerformClick()
            WaitUntil(Function() form.StatusLabel.Text = "Ready")
            Assert.False(MainForm.IsRunning)
        End Using
    End Sub

    <Fact>
    Public Sub StoppingWithRewriteTickedExportsEverySample()
        Using form = ShowWithLayout()
            ' Temp becomes 650 / 100 - 40 = -33.5, whose decimal separator must not be a comma.
            MainForm.DisplayChannels(0).ScaleDenominator = 100
            form.LogCheckBox.Checked = True
            form.StartButton.PerformClick()
            WaitUntil(Function() MainForm.SampleCount >= 2)
            Dim export = IO.Path.GetFullPath("export.txt")
            IO.File.Delete(export)
            ' With LogCheckBox ticked, stopping asks where to export, so the answer is queued
            ' before the click.
            Answer("Save As", export, "Save")
            form.StartButton.PerformClick()
            WaitUntil(Function() form.StatusLabel.Text = "Ready")
            Dim lines = IO.File.ReadAllLines(export)
            Assert.Equal("Temp,Trim,Fan", lines(0))
            Assert.Equal(MainForm.SampleCount, lines.Length - 1)
            Assert.All(lines.Skip(1), Sub(row) Assert.Equal("-33.5,-10,1", row))
        End Using
    End Sub

    <Fact>
    Public Sub TryReadsAreBigEndianAndATimeoutKeepsTheValue()
        ' The bytes go straight into ReceiveBuffer, with no port involved. 12 34 make 1234 hex,
        ' and the next four make 89ABCDEF as a positive Long. The two bytes left are too few for
        ' another Int32, so that read fails and leaves value unchanged.
        SerialPortController.ResetBuffer()
        For Each b As Byte In {&H12, &H34, &H89, &HAB, &HCD, &HEF, 1, 2}
            SerialPortController.ReceiveBuffer(SerialPortController.WriteIndex) = b
            SerialPortController.WriteIndex += 1
        Next
        Dim word As Integer, value As Long
        Assert.True(SerialPortController.TryReadInt16(word))
        Assert.Equal(&H1234, word)
        Assert.True(SerialPortController.TryReadInt32(value))
        Assert.Equal(&H89ABCDEFL, value)
        Assert.False(SerialPortController.TryReadInt32(value))
        Assert.Equal(&H89ABCDEFL, value)
    End Sub
End Class
