Partial Class MainForm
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

	' Control references 
	Friend WithEvents WeeklyStatusChk As System.Windows.Forms.CheckBox
	Friend WithEvents MyOKButton As System.Windows.Forms.Button
	Friend WithEvents Label8 As System.Windows.Forms.Label
	Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
	Friend WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
	Friend WithEvents ServiceController As System.ServiceProcess.ServiceController
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents MyTestButton As System.Windows.Forms.Button
	Friend WithEvents SendStatusCheckBox As System.Windows.Forms.CheckBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents Label11 As System.Windows.Forms.Label
	Friend WithEvents SendAttachmentChk As System.Windows.Forms.CheckBox
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents SendSyncReportChk As System.Windows.Forms.CheckBox
	Friend WithEvents DailyStatusChk As System.Windows.Forms.CheckBox
	Friend WithEvents SyncRecipientsTxt As System.Windows.Forms.TextBox
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents WusIcon As System.Windows.Forms.PictureBox
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents MyCancelButton As System.Windows.Forms.Button
	Friend WithEvents ReplyAddress As System.Windows.Forms.TextBox
	Friend WithEvents StatusRecipientsTxt As System.Windows.Forms.TextBox
	Friend WithEvents smtpServer As System.Windows.Forms.TextBox

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MainForm))
		Me.MyOKButton = New System.Windows.Forms.Button
		Me.ServiceController = New System.ServiceProcess.ServiceController
		Me.SendSyncReportChk = New System.Windows.Forms.CheckBox
		Me.Label5 = New System.Windows.Forms.Label
		Me.SyncRecipientsTxt = New System.Windows.Forms.TextBox
		Me.Label4 = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me.WusIcon = New System.Windows.Forms.PictureBox
		Me.SendAttachmentChk = New System.Windows.Forms.CheckBox
		Me.WeeklyStatusChk = New System.Windows.Forms.CheckBox
		Me.DailyStatusChk = New System.Windows.Forms.CheckBox
		Me.StatusRecipientsTxt = New System.Windows.Forms.TextBox
		Me.Label6 = New System.Windows.Forms.Label
		Me.MyTestButton = New System.Windows.Forms.Button
		Me.ReplyAddress = New System.Windows.Forms.TextBox
		Me.Label8 = New System.Windows.Forms.Label
		Me.smtpServer = New System.Windows.Forms.TextBox
		Me.Label9 = New System.Windows.Forms.Label
		Me.MyCancelButton = New System.Windows.Forms.Button
		Me.Label11 = New System.Windows.Forms.Label
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.SendStatusCheckBox = New System.Windows.Forms.CheckBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.GroupBox3 = New System.Windows.Forms.GroupBox
		Me.Label2 = New System.Windows.Forms.Label
		Me.GroupBox4 = New System.Windows.Forms.GroupBox
		Me.Label7 = New System.Windows.Forms.Label
		Me.GroupBox5 = New System.Windows.Forms.GroupBox
		Me.SuspendLayout()
		'
		'MyOKButton
		'
		Me.MyOKButton.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.MyOKButton.Location = New System.Drawing.Point(265, 465)
		Me.MyOKButton.Name = "MyOKButton"
		Me.MyOKButton.TabIndex = 13
		Me.MyOKButton.Text = "&OK"
		'
		'ServiceController
		'
		Me.ServiceController.ServiceName = "USNotifyService"
		'
		'SendSyncReportChk
		'
		Me.SendSyncReportChk.Checked = True
		Me.SendSyncReportChk.CheckState = System.Windows.Forms.CheckState.Checked
		Me.SendSyncReportChk.Location = New System.Drawing.Point(15, 75)
		Me.SendSyncReportChk.Name = "SendSyncReportChk"
		Me.SendSyncReportChk.Size = New System.Drawing.Size(285, 15)
		Me.SendSyncReportChk.TabIndex = 2
		Me.SendSyncReportChk.Text = "Send email when new updates are synchronized"
		'
		'Label5
		'
		Me.Label5.Location = New System.Drawing.Point(90, 125)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(325, 15)
		Me.Label5.TabIndex = 45
		Me.Label5.Text = "(example: user@mycompany.com; user2@mycompany.com)"
		'
		'SyncRecipientsTxt
		'
		Me.SyncRecipientsTxt.Location = New System.Drawing.Point(90, 100)
		Me.SyncRecipientsTxt.Name = "SyncRecipientsTxt"
		Me.SyncRecipientsTxt.Size = New System.Drawing.Size(305, 21)
		Me.SyncRecipientsTxt.TabIndex = 4
		Me.SyncRecipientsTxt.Text = "user@mycompany.com"
		'
		'Label4
		'
		Me.Label4.Location = New System.Drawing.Point(15, 95)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(70, 15)
		Me.Label4.TabIndex = 43
		Me.Label4.Text = "Recipients:"
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(45, 10)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(375, 30)
		Me.Label3.TabIndex = 42
		Me.Label3.Text = "You can have Update Services Notifications send e-mail notifications of new updat" & _
		"es and status reports."
		'
		'WusIcon
		'
		Me.WusIcon.Image = CType(resources.GetObject("WusIcon.Image"), System.Drawing.Image)
		Me.WusIcon.Location = New System.Drawing.Point(5, 5)
		Me.WusIcon.Name = "WusIcon"
		Me.WusIcon.Size = New System.Drawing.Size(32, 32)
		Me.WusIcon.TabIndex = 43
		Me.WusIcon.TabStop = False
		'
		'SendAttachmentChk
		'
		Me.SendAttachmentChk.Location = New System.Drawing.Point(95, 270)
		Me.SendAttachmentChk.Name = "SendAttachmentChk"
		Me.SendAttachmentChk.Size = New System.Drawing.Size(250, 15)
		Me.SendAttachmentChk.TabIndex = 51
		Me.SendAttachmentChk.Text = "Send detailed status as an email attachment"
		'
		'WeeklyStatusChk
		'
		Me.WeeklyStatusChk.Checked = True
		Me.WeeklyStatusChk.CheckState = System.Windows.Forms.CheckState.Checked
		Me.WeeklyStatusChk.Location = New System.Drawing.Point(95, 230)
		Me.WeeklyStatusChk.Name = "WeeklyStatusChk"
		Me.WeeklyStatusChk.Size = New System.Drawing.Size(165, 15)
		Me.WeeklyStatusChk.TabIndex = 7
		Me.WeeklyStatusChk.Text = "Send weekly status reports"
		'
		'DailyStatusChk
		'
		Me.DailyStatusChk.Location = New System.Drawing.Point(95, 250)
		Me.DailyStatusChk.Name = "DailyStatusChk"
		Me.DailyStatusChk.Size = New System.Drawing.Size(160, 15)
		Me.DailyStatusChk.TabIndex = 6
		Me.DailyStatusChk.Text = "Send daily status reports"
		'
		'StatusRecipientsTxt
		'
		Me.StatusRecipientsTxt.Location = New System.Drawing.Point(90, 180)
		Me.StatusRecipientsTxt.Name = "StatusRecipientsTxt"
		Me.StatusRecipientsTxt.Size = New System.Drawing.Size(295, 21)
		Me.StatusRecipientsTxt.TabIndex = 8
		Me.StatusRecipientsTxt.Text = "user@mycompany.com"
		'
		'Label6
		'
		Me.Label6.Location = New System.Drawing.Point(15, 175)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(65, 15)
		Me.Label6.TabIndex = 48
		Me.Label6.Text = "Recipients:"
		'
		'MyTestButton
		'
		Me.MyTestButton.Location = New System.Drawing.Point(325, 420)
		Me.MyTestButton.Name = "MyTestButton"
		Me.MyTestButton.TabIndex = 12
		Me.MyTestButton.Text = "&Test"
		'
		'ReplyAddress
		'
		Me.ReplyAddress.Location = New System.Drawing.Point(175, 390)
		Me.ReplyAddress.Name = "ReplyAddress"
		Me.ReplyAddress.Size = New System.Drawing.Size(225, 21)
		Me.ReplyAddress.TabIndex = 11
		Me.ReplyAddress.Text = "me@mycompany.com"
		'
		'Label8
		'
		Me.Label8.Location = New System.Drawing.Point(20, 390)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(115, 15)
		Me.Label8.TabIndex = 45
		Me.Label8.Text = "E-Mail address:"
		'
		'smtpServer
		'
		Me.smtpServer.Location = New System.Drawing.Point(170, 325)
		Me.smtpServer.MaxLength = 260
		Me.smtpServer.Name = "smtpServer"
		Me.smtpServer.Size = New System.Drawing.Size(230, 21)
		Me.smtpServer.TabIndex = 10
		Me.smtpServer.Text = "smtp.mycompany.com"
		'
		'Label9
		'
		Me.Label9.Location = New System.Drawing.Point(10, 325)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(155, 15)
		Me.Label9.TabIndex = 43
		Me.Label9.Text = "Outgoing mail server (SMTP):"
		'
		'MyCancelButton
		'
		Me.MyCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.MyCancelButton.Location = New System.Drawing.Point(345, 465)
		Me.MyCancelButton.Name = "MyCancelButton"
		Me.MyCancelButton.TabIndex = 0
		Me.MyCancelButton.Text = "&Cancel"
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label11.Location = New System.Drawing.Point(5, 55)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(118, 17)
		Me.Label11.TabIndex = 44
		Me.Label11.Text = "Notification Options"
		'
		'GroupBox1
		'
		Me.GroupBox1.Location = New System.Drawing.Point(10, 70)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(400, 2)
		Me.GroupBox1.TabIndex = 45
		Me.GroupBox1.TabStop = False
		'
		'SendStatusCheckBox
		'
		Me.SendStatusCheckBox.Location = New System.Drawing.Point(15, 155)
		Me.SendStatusCheckBox.Name = "SendStatusCheckBox"
		Me.SendStatusCheckBox.Size = New System.Drawing.Size(140, 15)
		Me.SendStatusCheckBox.TabIndex = 52
		Me.SendStatusCheckBox.Text = "Send status reports"
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(90, 205)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(325, 15)
		Me.Label1.TabIndex = 53
		Me.Label1.Text = "(example: user@mycompany.com; user2@mycompany.com)"
		'
		'GroupBox3
		'
		Me.GroupBox3.Location = New System.Drawing.Point(10, 315)
		Me.GroupBox3.Name = "GroupBox3"
		Me.GroupBox3.Size = New System.Drawing.Size(400, 2)
		Me.GroupBox3.TabIndex = 47
		Me.GroupBox3.TabStop = False
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(5, 300)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(113, 17)
		Me.Label2.TabIndex = 46
		Me.Label2.Text = "Server Information"
		'
		'GroupBox4
		'
		Me.GroupBox4.Location = New System.Drawing.Point(10, 380)
		Me.GroupBox4.Name = "GroupBox4"
		Me.GroupBox4.Size = New System.Drawing.Size(400, 2)
		Me.GroupBox4.TabIndex = 49
		Me.GroupBox4.TabStop = False
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label7.Location = New System.Drawing.Point(5, 365)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(102, 17)
		Me.Label7.TabIndex = 48
		Me.Label7.Text = "User Information"
		'
		'GroupBox5
		'
		Me.GroupBox5.Location = New System.Drawing.Point(5, 455)
		Me.GroupBox5.Name = "GroupBox5"
		Me.GroupBox5.Size = New System.Drawing.Size(415, 3)
		Me.GroupBox5.TabIndex = 54
		Me.GroupBox5.TabStop = False
		'
		'MainForm
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
		Me.ClientSize = New System.Drawing.Size(424, 495)
		Me.Controls.Add(Me.GroupBox5)
		Me.Controls.Add(Me.MyCancelButton)
		Me.Controls.Add(Me.MyOKButton)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.SendStatusCheckBox)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.WusIcon)
		Me.Controls.Add(Me.GroupBox1)
		Me.Controls.Add(Me.SendAttachmentChk)
		Me.Controls.Add(Me.WeeklyStatusChk)
		Me.Controls.Add(Me.DailyStatusChk)
		Me.Controls.Add(Me.StatusRecipientsTxt)
		Me.Controls.Add(Me.Label11)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me.SyncRecipientsTxt)
		Me.Controls.Add(Me.SendSyncReportChk)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.smtpServer)
		Me.Controls.Add(Me.Label9)
		Me.Controls.Add(Me.GroupBox3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.GroupBox4)
		Me.Controls.Add(Me.Label7)
		Me.Controls.Add(Me.ReplyAddress)
		Me.Controls.Add(Me.Label8)
		Me.Controls.Add(Me.MyTestButton)
		Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "MainForm"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Update Services Notifications"
		Me.ResumeLayout(False)

	End Sub

End Class
