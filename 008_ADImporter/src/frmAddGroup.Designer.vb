Partial Class frmAddGroup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents bOk As System.Windows.Forms.Button
    Friend WithEvents bcancel As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtGroupName As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAddGroup))
        Me.bOk = New System.Windows.Forms.Button
        Me.bcancel = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtGroupName = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'bOk
        '
        Me.bOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bOk.Location = New System.Drawing.Point(186, 36)
        Me.bOk.Name = "bOk"
        Me.bOk.TabIndex = 1
        Me.bOk.Text = "&OK"
        '
        'bcancel
        '
        Me.bcancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bcancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcancel.Location = New System.Drawing.Point(270, 36)
        Me.bcancel.Name = "bcancel"
        Me.bcancel.TabIndex = 2
        Me.bcancel.Text = "&Cancel"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(6, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 16)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Group Name:"
        '
        'txtGroupName
        '
        Me.txtGroupName.Location = New System.Drawing.Point(102, 6)
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(246, 20)
        Me.txtGroupName.TabIndex = 0
        Me.txtGroupName.Text = ""
        '
        'frmAddGroup
        '
        Me.AcceptButton = Me.bOk
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.bcancel
        Me.ClientSize = New System.Drawing.Size(358, 69)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtGroupName)
        Me.Controls.Add(Me.bOk)
        Me.Controls.Add(Me.bcancel)
        Me.Controls.Add(Me.Label3)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAddGroup"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Group"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
