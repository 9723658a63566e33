Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' A desktop for the WinForms parts: an X display (Xvfb) with a window manager (openbox), which activates the
''' windows that open as a user's desktop does. Started once for all the tests that open forms.
''' </summary>
Public Class Desktop
    Implements IDisposable

    Private ReadOnly Display As Process
    Private ReadOnly WindowManager As Process

    Public Sub New()
        Display = Process.Start(New ProcessStartInfo("Xvfb", ":57 -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False})
        Environment.SetEnvironmentVariable("DISPLAY", ":57")
        Threading.Thread.Sleep(1000)
        WindowManager = Process.Start(New ProcessStartInfo("openbox") With {.UseShellExecute = False})
        Threading.Thread.Sleep(1000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WindowManager.Kill()
        Display.Kill()
        Display.WaitForExit()
    End Sub

    ''' <summary>Opens a part's form in this process with the test's settings.</summary>
    Public Shared Function Open(Of T As {Form, New})(ByVal dir As String) As T
        UseSettings(dir)
        Dim form As New T()
        Show(form)
        Return form
    End Function

    ''' <summary>Shows the form and lets the window manager activate it.</summary>
    Public Shared Sub Show(ByVal form As Form)
        form.Show()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(25)
        Next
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
    Private ReadOnly Answers As New Queue(Of Object)
    Public ReadOnly Seen As New List(Of String)

    ''' <summary>Each answer is a button's text, or an Action(Of Form) that fills in and closes the dialog.</summary>
    Public Sub New(ByVal ParamArray answers As Object())
        For Each answer In answers
            Me.Answers.Enqueue(answer)
        Next
        Ticker.Start()
    End Sub

    Private ReadOnly Handling As New List(Of Form)
    Private Waited As Integer

    ''' <summary>Handles the newest open dialog that no answer is still working on.</summary>
    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not Handling.Contains(f))
        If dialog Is Nothing Then Return
        ' As a user does, wait until the desktop has activated the dialog (at most two seconds).
        If Form.ActiveForm IsNot dialog AndAlso Waited < 20 Then
            Waited += 1
            Return
        End If
        Waited = 0
        Handling.Add(dialog)
        Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim label() As Control = dialog.Controls.Find("lblErr", True)
        Dim rows = AllControls(dialog).OfType(Of ListView)().SelectMany(Function(l) l.Items.Cast(Of ListViewItem)()) _
            .Select(Function(item) String.Join(" | ", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text)))
        Seen.Add(If(text IsNot Nothing, CStr(text.GetValue(dialog)), If(label.Length > 0, label(0).Text,
            String.Join(vbLf, AllControls(dialog).OfType(Of Label)().Select(Function(l) l.Text).Concat(rows)))))
        ' An unexpected dialog is closed with its first button, so that the test fails on what it saw.
        Dim answer As Object = If(Answers.Count > 0, Answers.Dequeue(), "")
        If TypeOf answer Is Action(Of Form) Then
            CType(answer, Action(Of Form))(dialog)
        Else
            Click(dialog, CStr(answer))
        End If
        Handling.Remove(dialog)
    End Sub

    ''' <summary>
    ''' Clicks the dialog's button with this text (its first button if none has it) once the answer is done, so that
    ''' a dialog the click opens is answered in turn.
    ''' </summary>
    Public Shared Sub Click(ByVal dialog As Form, ByVal buttonText As String)
        Dim buttons = AllControls(dialog).OfType(Of Button)()
        Dim button As Button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = buttonText), buttons.First())
        dialog.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
