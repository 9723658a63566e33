Partial Class ErrorForm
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
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblErr As System.Windows.Forms.Label
    Friend WithEvents DetailsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents rtb As System.Windows.Forms.RichTextBox
    Friend WithEvents DetailsButton As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ErrorForm))
        Me.bOk = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.lblErr = New System.Windows.Forms.Label
        Me.DetailsGroupBox = New System.Windows.Forms.GroupBox
        Me.rtb = New System.Windows.Forms.RichTextBox
        Me.DetailsButton = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.DetailsGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'bOk
        '
        Me.bOk.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bOk.Location = New System.Drawing.Point(312, 60)
        Me.bOk.Name = "bOk"
        Me.bOk.TabIndex = 26
        Me.bOk.Text = "&OK"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.lblErr)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(486, 48)
        Me.Panel1.TabIndex = 28
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(448, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'lblErr
        '
        Me.lblErr.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErr.Location = New System.Drawing.Point(8, 8)
        Me.lblErr.Name = "lblErr"
        Me.lblErr.Size = New System.Drawing.Size(432, 40)
        Me.lblErr.TabIndex = 2
        Me.lblErr.Text = "An unexpected error occured"
        '
        'DetailsGroupBox
        '
        Me.DetailsGroupBox.Controls.Add(Me.rtb)
        Me.DetailsGroupBox.Location = New System.Drawing.Point(0, 96)
        Me.DetailsGroupBox.Name = "DetailsGroupBox"
        Me.DetailsGroupBox.Size = New System.Drawing.Size(480, 204)
        Me.DetailsGroupBox.TabIndex = 31
        Me.DetailsGroupBox.TabStop = False
        Me.DetailsGroupBox.Text = "Details"
        '
        'rtb
        '
        Me.rtb.Location = New System.Drawing.Point(6, 18)
        Me.rtb.Name = "rtb"
        Me.rtb.ReadOnly = True
        Me.rtb.Size = New System.Drawing.Size(468, 180)
        Me.rtb.TabIndex = 30
        Me.rtb.Text = ""
        Me.rtb.WordWrap = False
        '
        'DetailsButton
        '
        Me.DetailsButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DetailsButton.Location = New System.Drawing.Point(396, 60)
        Me.DetailsButton.Name = "DetailsButton"
        Me.DetailsButton.TabIndex = 32
        Me.DetailsButton.Text = "&Details >>"
        '
        'ErrorForm
        '
        Me.AcceptButton = Me.bOk
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.bOk
        Me.ClientSize = New System.Drawing.Size(486, 90)
        Me.ControlBox = False
        Me.Controls.Add(Me.DetailsButton)
        Me.Controls.Add(Me.DetailsGroupBox)
        Me.Controls.Add(Me.bOk)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ErrorForm"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Error"
        Me.TopMost = True
        Me.Panel1.ResumeLayout(False)
        Me.DetailsGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
