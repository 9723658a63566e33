' Dialog that creates a WSUS computer target group, using the name the user types, on the
' IUpdateServer the caller puts in Server. Both buttons are disabled while the group is created.
' On failure the error is shown in ErrorForm and the buttons come back, so the user can retry. On
' success the dialog closes.
Imports Microsoft.UpdateServices.Administration

Public Class frmAddGroup
    Public Server As IUpdateServer
    Public OwnerForm As MainForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click
        ' An empty name gets a prompt and no server call.
        If txtGroupName.Text.Length > 0 Then
            bcancel.Enabled = False
            bOk.Enabled = False
            Try
                Server.CreateComputerTargetGroup(txtGroupName.Text)
            Catch ex As Exception
                ShowError(ex)
                bcancel.Enabled = True
                bOk.Enabled = True
                Exit Sub
            End Try
            ' Reached only when group creation succeeded.
            ActiveForm.Close()
        Else
            MessageBox.Show("Please enter a target group name")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Modal, so the caller resumes only after the user dismisses the error.
    ''' </summary>
    Public Sub ShowError(ByVal ex As System.Exception)
        Dim ShowErrorForm As New ErrorForm
        ShowErrorForm.exDetails = ex
        ShowErrorForm.ShowDialog()
    End Sub
End Class
