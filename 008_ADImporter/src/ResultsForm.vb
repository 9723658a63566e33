Option Strict On
Option Explicit On 
Public Class ResultsForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Needed when shown modeless; shown modally, the button's Cancel result already closes it.
        Me.Close()
    End Sub

End Class
