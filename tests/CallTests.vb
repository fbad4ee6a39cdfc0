''' <summary>
''' Runs the program's calls that talk to the unit on COM7 or wait on a dialog: record transfers,
''' the password prompt, the resource text and the update screen. Each dialog is answered by a timer
''' set up before the click that opens it, because those calls block until the dialog closes.
''' </summary>
<Collection("Unit")>
Public Class CallTests
    <Fact>
    Public Sub ProcessFileAndProcessBytesSendEveryRecordToTheUnit()
        SerialPortController.AutoDetectPort(False)
        ' There are two records in (length, id, data) form: 3, 65 and three bytes, then 2, 66 and
        ' two bytes. The unit writes each one verbatim to records.bin, so the file must equal this
        ' input.
        Dim records As Byte() = {3, 65, 120, 121, 122, 2, 66, 200, 1}
        IO.File.WriteAllBytes("records.in", records)
        Dim bar As New ProgressBar
        Assert.Equal(0, FileTransfer.ProcessFile("records.in", bar))
        Assert.Equal(1000, bar.Value)
        Assert.Equal(records, IO.File.ReadAllBytes("records.bin"))
        ' Deleting the file first means a records.bin left by ProcessFile cannot pass the check
        ' after ProcessBytes.
        IO.File.Delete("records.bin")
        Assert.Equal(0, FileTransfer.ProcessBytes(records, New ProgressBar))
        Assert.Equal(records, IO.File.ReadAllBytes("records.bin"))
    End Sub

    <Fact>
    Public Sub WithoutAnAnswerBothTransfersReturnMinusTwo()
        ' With the port closed, no 46 acknowledgment arrives, and both transfers report -2.
        SerialPortController.ClosePort()
        Assert.Equal(-2, FileTransfer.ProcessFile("records.in", New ProgressBar))
        Assert.Equal(-2, FileTransfer.ProcessBytes({0, 65}, New ProgressBar))
    End Sub

    <Fact>
    Public Sub RequestPasswordReturnsWhatWasTypedEachTime()
        ' Closing the prompt without Enter ends the wait with no password.
        WhenShown("Password", Sub(prompt) prompt.Close())
        ' CStr(False) is the text "False", and that is what the method returns here.
        Assert.Equal(CStr(False), PasswordPrompt.RequestPassword())
        For Each typed In {"secret", "other"}
            WhenShown("Password", Sub(prompt)
                                      prompt.Controls("TBPass").Text = typed
                                      Raise(prompt.Controls("TBPass"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                  End Sub)
            Assert.Equal(typed, PasswordPrompt.RequestPassword())
        Next
    End Sub

    <Fact>
    Public Sub ResourceStringIsThePasswordErrorMessage()
        Assert.Equal("Невірний пароль", ResourceText.GetResourceString())
    End Sub

    <Fact>
    Public Sub UpdateWithoutAnswersEndsOnItsNoAnswerPath()
        Using form As New MainForm
            form.Show()
            form.UpdateMenuItem.PerformClick()
            Dim screen = Application.OpenForms.OfType(Of MainForm2)().Single()
            ' The unit answers none of these commands, so the log holds only the three lines of
            ' the screen's no-answer path.
            Answer(StringDecryptor.DecodeString(-338769613), Nothing, "OK")
            screen.PrimaryMenuItem.PerformClick()
            Assert.Equal({-338767792, -338767679, -338767606}.Select(Function(id) StringDecryptor.DecodeString(id)), screen.LogBox.Lines.Where(Function(line) line <> String.Empty))
            screen.CloseMenuItem.PerformClick()
            Assert.True(screen.IsDisposed)
        End Using
    End Sub
End Class
