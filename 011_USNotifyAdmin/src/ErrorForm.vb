' Shows an error dialog with the caller's message and the text of an exception plus each of its
' inner exceptions, with a button that expands or collapses a details panel. Callers set ex and
' Message before the form loads, because Load reads both.
Option Explicit On 

Imports System.Text
Imports Microsoft.Win32

Public Class ErrorForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Must not be Nothing when the form loads; Load replaces it with the innermost exception of
    ''' the chain.
    ''' </summary>
    Public ex As System.Exception
    Public Message As String

    ''' <summary>
    ''' True while the details panel is collapsed, so the next click expands it.
    ''' </summary>
    Private ShowDetails As Boolean = True

    Private Sub ErrorForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sb As New StringBuilder()
        Dim rtbFont As New Font("Tahoma", 8, FontStyle.Regular)

        DetailsGroupBox.Visible = False
        DetailsButton.Text = "&Details >>"

        sb.Append(ex.ToString())
        While Not ex.InnerException Is Nothing
            sb.Append("The following InnerException reported: " + ex.InnerException.ToString())
            ex = ex.InnerException
        End While

        lblErr.Text = Message

        With rtb
            .SelectionFont = rtbFont
            .SelectedText = sb.ToString() + ControlChars.Cr
        End With

    End Sub

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click
        Me.Close()
    End Sub

    Private Sub DetailsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailsButton.Click
        If (ShowDetails) Then
            DetailsButton.Text = "&Details <<"
            DetailsGroupBox.Visible = True
            ' Resizes whichever form is active, to 330 expanded or 115 collapsed.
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
