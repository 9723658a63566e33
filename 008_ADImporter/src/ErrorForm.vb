''' <summary>
''' Shows an exception to the user: its message goes into a label, and its message and stack trace
''' go into a rich text box inside a details panel that a button shows or hides. The caller must set
''' exDetails before the form loads, because Load reads it.
''' </summary>
Public Class ErrorForm
    Public exDetails As Exception
    ''' <summary>
    ''' True while the details panel is hidden, so the next click expands it.
    ''' </summary>
    Private ShowDetails As Boolean = True

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub ErrorForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim f As New System.Drawing.Font("Tahoma", 8, FontStyle.Regular)

        DetailsGroupBox.Visible = False
        DetailsButton.Text = "&Details >>"
        lblErr.Text = exDetails.Message

        Me.rtb.SelectionFont = f
        ' Setting SelectedText inserts at the caret in the chosen font, so the message and then
        ' the trace each go in on their own line.
        Me.rtb.SelectedText = exDetails.Message & ControlChars.Cr
        Me.rtb.SelectedText = exDetails.StackTrace & ControlChars.Cr

    End Sub
    Private Sub bOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bOk.Click
        Me.Close()
    End Sub
    Private Sub DetailsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DetailsButton.Click
        If ShowDetails Then
            DetailsButton.Text = "&Details <<"
            DetailsGroupBox.Visible = True
            ' Resizes the active form, which is this dialog when its button is clicked. 330 fits
            ' the open panel and 115 the collapsed one.
            ActiveForm.Height = 330
            ShowDetails = False
        Else
            DetailsButton.Text = "&Details >>"
            DetailsGroupBox.Visible = False
            ActiveForm.Height = 115
            ShowDetails = True
        End If
    End Sub
End Class
