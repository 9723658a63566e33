Option Strict On
Option Explicit On 
''' <summary>
''' Caption and bar are public so the caller drives progress directly.
''' </summary>
Public Class ProgressForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

End Class
