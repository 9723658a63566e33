Imports System.Diagnostics
Imports System.Reflection

''' <summary>An X display (Xvfb) for the WinForms parts, started once for the tests that open forms.</summary>
Public Class Desktop
    Implements IDisposable

    Private ReadOnly Server As Process

    Public Sub New()
        Server = Process.Start(New ProcessStartInfo("Xvfb", ":57 -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False})
        Environment.SetEnvironmentVariable("DISPLAY", ":57")
        Threading.Thread.Sleep(1000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
    End Sub

    ''' <summary>A control of the form by its designer name.</summary>
    Public Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function
End Class

''' <summary>
''' Answers the modal dialogs a form opens while it runs: each message box or dialog form that appears
''' is recorded (its message, or its error label) and closed with the button named by the next answer.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private WithEvents Ticker As New Timer With {.Interval = 100}
    Private ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal ParamArray answers As String())
        For Each answer In answers
            Me.Answers.Enqueue(answer)
        Next
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible).ToList()
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim label() As Control = dialog.Controls.Find("lblErr", True)
            Seen.Add(If(text IsNot Nothing, CStr(text.GetValue(dialog)), If(label.Length > 0, label(0).Text, dialog.Text)))
            ' An unexpected dialog is closed with its first button, so that the test fails on what it saw.
            Dim answer As String = If(Answers.Count > 0, Answers.Dequeue(), "")
            Dim buttons = AllControls(dialog).OfType(Of Button)()
            Dim button As Button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer), buttons.First())
            button.PerformClick()
        Next
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
