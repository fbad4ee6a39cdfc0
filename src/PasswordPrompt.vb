' Shows a small password form and blocks the caller by pumping window messages until the user
' presses Enter in its masked box or the form is closed. Two shared flags carry the outcome from
' the form's handlers back to the waiting loop in RequestPassword, which resets them on each call.
' One form instance is reused and is only rebuilt after it has been disposed.
Partial Public Module PasswordPrompt
    Public PromptAccepted As Boolean = False
    Public PromptCancelled As Boolean = False

    ''' <summary>
    ''' Acceptance only hides this form, so a later prompt shows the same box with its earlier text
    ''' still in it.
    ''' </summary>
    Private FormPassword As PasswordForm = New PasswordForm()

    Public Function RequestPassword() As String
        Dim Result As String = CStr(False)

        PromptAccepted = False
        PromptCancelled = False
        ' Closing a form opened with Show disposes it, and showing a disposed form throws, so a
        ' new form is built after a cancel.
        If FormPassword.IsDisposed Then
            FormPassword = New PasswordForm()
        End If
        FormPassword.Show()

        ' The caller is blocked here while DoEvents keeps the form responsive, until
        ' PromptAccepted or, when the form is closed, PromptCancelled becomes true. A cancelled
        ' prompt returns CStr(False).
        Do While Not PromptAccepted And Not PromptCancelled
            Application.DoEvents()
        Loop

        If PromptAccepted Then Result = FormPassword.PasswordAccepted()

        Return Result
    End Function

    Partial Public NotInheritable Class PasswordForm
        Inherits Form

        Private PasswordText As String

        Sub New()
            SetPassword(String.Empty)

            Me.Text = "Password"
            Me.Size = New System.Drawing.Size(150, 100)
            Me.ControlBox = False

            Dim Ico As String = IO.Directory.GetCurrentDirectory & "\icon.ico"
            If IO.File.Exists(Ico) Then
                Me.Icon = New System.Drawing.Icon(Ico)
            End If

            Dim TBPass = New System.Windows.Forms.TextBox
            ' Both events share one handler. On KeyDown the box text does not yet include the
            ' pressed key, which does not matter here because Enter adds no text.
            AddHandler TBPass.Leave, AddressOf SetPassword
            AddHandler TBPass.KeyDown, AddressOf SetPassword
            TBPass.Name = "TBPass"
            TBPass.Location = New System.Drawing.Point(10, 10)
            TBPass.PasswordChar = "*"
            TBPass.TabIndex = 0

            Me.Controls.Add(TBPass)
        End Sub

        Sub SetPassword(text As String)
            PasswordText = text
        End Sub

        ''' <summary>
        ''' Keeps the typed text when the box is left; Enter also accepts it and hides the form.
        ''' </summary>
        Private Sub SetPassword(sender As Object, e As EventArgs)
            SetPassword(CType(sender, TextBox).Text)
            ' Leave passes plain EventArgs, so only KeyDown can pass this test.
            If TypeOf e Is KeyEventArgs AndAlso CType(e, KeyEventArgs).KeyCode = Keys.Enter Then
                PromptAccepted = True
                Me.Hide()
            End If
        End Sub

        Private Sub PasswordForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
            ' Hide does not raise FormClosed, so an accepted prompt does not set this flag.
            PromptCancelled = True
        End Sub

        Function PasswordAccepted() As String
            Return PasswordText
        End Function

    End Class

End Module
