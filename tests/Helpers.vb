Imports System.IO
Imports System.Reflection

''' <summary>
''' Every test runs in this one collection, one after another, with the unit stand-in of stubs/
''' behind a pty linked as COM7 in the working folder, as stubs/start.sh runs it.
''' </summary>
<CollectionDefinition("Unit")>
Public Class UnitCollection
    Implements ICollectionFixture(Of UnitFixture)
End Class

Public Class UnitFixture
    Implements IDisposable
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Private Socat As Process

    Public Sub New()
        Start()
    End Sub

    Public Sub Start()
        File.Delete("COM7")
        Socat = Process.Start("socat", "PTY,link=COM7,raw,echo=0 EXEC:""mono " & Path.Combine(Stubs, "unit", "bin", "Debug", "net48", "Unit.exe") & " " & Path.Combine(Stubs, "memory.txt") & " records.bin COM7""")
        Threading.Thread.Sleep(2000)
    End Sub

    Public Sub [Stop]()
        Socat.Kill()
        Socat.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class

Module Helpers
    Public ReadOnly LayoutFile As String = Path.Combine(UnitFixture.Stubs, "layout.txt")

    ''' <summary> Runs action on the next visible form titled title, from the UI thread's message loop. </summary>
    Public Sub WhenShown(title As String, action As Action(Of Form))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = title)
                                   If shown Is Nothing Then Exit Sub
                                   timer.Stop()
                                   action(shown)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary> Answers the next dialog titled title: see Reply. </summary>
    Public Sub Answer(title As String, text As String, button As String)
        WhenShown(title, Sub(dialog) Reply(dialog, text, button))
    End Sub

    ''' <summary> The dialog's text box or file name box gets text, then button is clicked. </summary>
    Public Sub Reply(dialog As Form, text As String, button As String)
        Dim controls = dialog.Controls.Cast(Of Control)()
        If text IsNot Nothing Then controls.First(Function(c) TypeOf c Is TextBox OrElse (c.GetType() Is GetType(ComboBox) AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)).Text = text
        CType(controls.First(Function(c) TypeOf c Is Button AndAlso c.Text = button), Button).PerformClick()
    End Sub

    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition() OrElse DateTime.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Assert.True(condition())
    End Sub

    ''' <summary> A shown MainForm, joined to the unit as the program joins it, with the example layout loaded. </summary>
    Public Function ShowWithLayout() As MainForm
        Dim form As New MainForm
        form.Show()
        Application.DoEvents()
        Answer("Open File", LayoutFile, "Open")
        form.LoadLayoutMenuItem.PerformClick()
        Return form
    End Function

    Public Function Hidden(Of T)(form As MainForm, name As String) As T
        Return GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance).GetValue(form)
    End Function

    ''' <summary> Raises a control's event as a user's mouse or keyboard would, through its On... method. </summary>
    Public Sub Raise(control As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub
End Module
