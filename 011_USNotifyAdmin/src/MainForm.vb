' A Windows Forms settings editor for an update-notification service. On load it reads an XML file
' under the Program Files folder into the controls. Edits mark the form dirty once it has first
' been activated. OK, Exit and closing save the file back and then offer to start the service
' through ServiceController. A test button emails the current on-screen settings as HTML over
' SMTP, and double-clicking the logo sends a custom command to the service. The flags NeedSave and
' FormLoading link the change handlers to the save prompts.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Text
Imports System.ComponentModel

Imports System.Web.Mail

Imports Microsoft.UpdateServices.Administration

Public Class MainForm

	Private eMailServerName As String
	''' <summary>
	''' Set only by FormContentsChanged. Cleared after saving or after the user declines to save.
	''' When True, ExitButton_Click and mainFrm_Closing prompt before closing.
	''' </summary>
	Private NeedSave As Boolean = False
	''' <summary>
	''' Stays True until the first Activated event. This means the control changes LoadSettings
	''' makes during Load fire the change handlers without marking the form dirty.
	''' </summary>
	Private FormLoading As Boolean = True
	''' <summary>
	''' Starts with a backslash so it can be appended straight to the Program Files folder path.
	''' LoadSettings and SaveSettings both build the same full path this way.
	''' </summary>
	Private ConfigFilePath As String = "\Update Services Notifications\ServiceConfig.xml"

	''' <summary>
	''' The main entry point for the application.
	''' </summary>
	<STAThread()> _
	Public Shared Sub Main()
		Application.Run(New MainForm)
	End Sub 'Main

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
	End Sub

#Region "Function to load configuration info from conguration file"
	''' <summary>
	''' If the file is missing, the controls keep their designer defaults. No path sets the result
	''' to True, and mainFrm_Load ignores the result anyway.
	''' </summary>
	Function LoadSettings() As Boolean
		Dim fileExists As Boolean = False
		Dim reader As XmlTextReader

		Try
			' Read settings from saved config file
			fileExists = System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & ConfigFilePath)
			If fileExists Then
				reader = New XmlTextReader(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & ConfigFilePath)
				' Leaves external resources such as DTDs unresolved while the file is read.
				reader.XmlResolver = Nothing

				With reader
					Dim versionValue As String

					' Skips the XML declaration and whitespace so the reader sits on the root
					' element. Without this, GetAttribute would not see the root's Version
					' attribute.
					.MoveToContent()

					versionValue = reader.GetAttribute("Version")
					' A file without a Version attribute is in the older format. Any value other
					' than exactly "2", for example "1" or "2.0", is also rejected.
					If versionValue Is Nothing Then
						' This version of the file format is incompatible with version 1.
						MessageBox.Show("The version of the config file you are using is not compatible with this version of the application. Please re-enter your settings")
						.Close()
						Return False
					ElseIf versionValue.CompareTo("2") <> 0 Then
						MessageBox.Show("The version of the config file you are using is not compatible with this version of the application. Please re-enter your settings")
						.Close()
						Return False
					End If

					' The child elements must appear in exactly the order SaveSettings writes
					' them. ReadStartElement throws XmlException on any other name, and the Catch
					' below handles it.
					.ReadStartElement("Service")

					' Retrieve the smtpServer information
					.ReadStartElement("hostname")

					smtpServer.Text = .ReadString()
					.ReadEndElement()

					' Retrieve the reply address
					.ReadStartElement("ReplyAddress")

					ReplyAddress.Text = .ReadString()
					.ReadEndElement()

					' Does the user want to be notified when synchronization has occurred?
					.ReadStartElement("SendSyncReport")
					' CBool parses the "True"/"False" text written by Boolean.ToString. Any other
					' text throws InvalidCastException into the Catch.
					SendSyncReportChk.Checked = CBool(.ReadString())
					.ReadEndElement()

					' Who should we send the synchronization report to?
					.ReadStartElement("SyncReportRecipients")

					SyncRecipientsTxt.Text = .ReadString()
					.ReadEndElement()

					' Retrieve the daily status report information
					.ReadStartElement("SendStatusReportDaily")

					DailyStatusChk.Checked = CBool(.ReadString())
					.ReadEndElement()

					' Retrieve the weekly status report information
					.ReadStartElement("SendStatusReportWeekly")

					WeeklyStatusChk.Checked = CBool(.ReadString())
					.ReadEndElement()

					' Retrieve the status report attachment information
					.ReadStartElement("SendStatusReportAttachments")

					SendAttachmentChk.Checked = CBool(.ReadString())
					.ReadEndElement()

					' Who should we send the status report to?
					.ReadStartElement("StatusReportRecipients")

					StatusRecipientsTxt.Text = .ReadString()
					.ReadEndElement()

					.ReadEndElement()
					.Close()
				End With

				' The master status checkbox is not stored in the file; it is derived here. With
				' Daily=False and Weekly=True it becomes checked. When neither is set it keeps its
				' current state.
				If WeeklyStatusChk.Checked Then
					SendStatusCheckBox.Checked = True
				End If
				If DailyStatusChk.Checked Then
					SendStatusCheckBox.Checked = True
				End If

			End If

		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to read from the configuration file. Check that the security settings on the configuration file allow read/write access and that it is not in use.")
			' The reader is closed here only if it was opened before the failure.
			If Not reader Is Nothing Then reader.Close()
		End Try
	End Function
#End Region

#Region "'Save the info to the config file "
	''' <summary>
	''' Overwrites the whole file on each save. The constructor throws if the folder does not exist,
	''' and the Catch reports it. The element order below must match what LoadSettings reads.
	''' </summary>
	Function SaveSettings() As Boolean
		Dim writer As XmlTextWriter
		Try
			writer = New XmlTextWriter(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & ConfigFilePath, System.Text.Encoding.UTF8)
			' Use indentation for readability
			With writer
				'  Write the root element.
				.Formatting = Formatting.Indented
				' Writes the XML declaration with standalone="yes".
				.WriteStartDocument(True)
				.WriteStartElement("Service")

				' Uses the current culture's date format. LoadSettings never reads this attribute.
				.WriteAttributeString("LastChanged", DateTime.Now.ToString())
				' Add version number for backward compatibility.
				.WriteAttributeString("Version", "2")

				' Write smtpServer information
				.WriteStartElement("hostname")
				.WriteString(smtpServer.Text)
				.WriteEndElement()  ' hostname 

				' Write Reply Address
				.WriteStartElement("ReplyAddress")
				.WriteString(ReplyAddress.Text)
				.WriteEndElement()  ' ReplyAddress

				' Write notify on synchronization status
				.WriteStartElement("SendSyncReport")
				' Boolean.ToString yields "True" or "False", which CBool in LoadSettings parses
				' back.
				.WriteString(SendSyncReportChk.Checked.ToString)
				.WriteEndElement()  ' SendSyncReport

				' Recipients for a synchronization reports
				.WriteStartElement("SyncReportRecipients")
				.WriteString(SyncRecipientsTxt.Text)
				.WriteEndElement()  ' SyncRecipients

				' Write daily status report information
				.WriteStartElement("SendStatusReportDaily")
				.WriteString(DailyStatusChk.Checked.ToString)
				.WriteEndElement()  ' SendStatusReportDaily

				' Write weekly status report information
				.WriteStartElement("SendStatusReportWeekly")
				.WriteString(WeeklyStatusChk.Checked.ToString)
				.WriteEndElement()  ' SendStatusReportWeekly

				' Write status report attachment information
				.WriteStartElement("SendStatusReportAttachments")
				.WriteString(SendAttachmentChk.Checked.ToString)
				.WriteEndElement()  ' StatusReportAttachments

				' Write status report recipient information
				.WriteStartElement("StatusReportRecipients")
				.WriteString(StatusRecipientsTxt.Text)
				.WriteEndElement()  ' StatusReportRecipients

				.WriteEndElement()  ' Service
				' Closing flushes the buffered XML to disk; until then the file may be incomplete.
				.Close()    ' Write document to the file and close it.
			End With
		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to save settings. Check that the security settings on the configuration file allow write access and that it is not in use.")
			If Not writer Is Nothing Then writer.Close()
		End Try
	End Function
#End Region

#Region "form functions"

#Region "mainFrm_Load, mainFrm_Closing, and ShowErrorMessage"

#Region "mainFrom_Load - Loads saved setting from the configuration file"
	Private Sub mainFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			LoadSettings()
			' LoadSettings changes SendStatusCheckBox only when the value differs, so its
			' CheckedChanged handler may not run. This block applies the same enable/disable rules
			' so the dependent controls always match it.
			If SendStatusCheckBox.Checked Then
				StatusRecipientsTxt.Enabled = True
				WeeklyStatusChk.Enabled = True
				DailyStatusChk.Enabled = True
				SendAttachmentChk.Enabled = True
			Else
				StatusRecipientsTxt.Enabled = False
				WeeklyStatusChk.Enabled = False
				DailyStatusChk.Enabled = False
				SendAttachmentChk.Enabled = False
				' These unchecks fire the checkbox handlers, but FormLoading is still True, so
				' NeedSave is not set.
				WeeklyStatusChk.Checked = False
				DailyStatusChk.Checked = False
				SendAttachmentChk.Checked = False
			End If
		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to load settings. Check that the configuration file is valid")
		End Try
	End Sub
#End Region

#Region "ShowErrorMessage(ByVal ex As Exception, ByVal msg As String) - Called when there is an error to either log or display that message to the user"
	''' <summary>
	''' Shows a modal ErrorForm owned by this form, after passing it the exception and the message.
	''' </summary>
	Public Sub ShowErrorMessage(ByVal ex As Exception, ByVal msg As String)
		Dim eForm As New ErrorForm
		eForm.ex = ex
		eForm.Message = msg
		eForm.ShowDialog(Me)
	End Sub
#End Region

#Region "  ExitButton_Click - ask to save changes, then exit"
	Private Sub ExitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim response As DialogResult
		Try
			If NeedSave = True Then
				'         save the info to the config file 
				response = MessageBox.Show("Save settings before exiting?", "Update Services Notifications", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
				If response = DialogResult.Yes Then
					SaveSettings()
					' Clearing NeedSave before Close keeps mainFrm_Closing from asking the same
					' question a second time. Close still triggers the service check in that
					' handler.
					NeedSave = False
					Close()
				ElseIf response = DialogResult.No Then
					NeedSave = False
					Close()
				ElseIf response = DialogResult.Cancel Then
					Return
				End If
			Else
				Close()
			End If
		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to save settings")
		End Try
	End Sub
#End Region

#Region "mainFrm_Closing - Check to see if any changes were made.  If so, ask to save, then exit the app"
	''' <summary>
	''' Only a Yes answer saves, and Cancel keeps the form open. The service check runs on every
	''' close, whether or not anything changed.
	''' </summary>
	Private Sub mainFrm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		Dim response As DialogResult
		Try
			' Answering No falls through without saving, and the close goes ahead.
			If NeedSave = True Then
				'         save the info to the config file 
				response = MessageBox.Show("Save settings before exiting?", "Update Services Notifications", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
				If response = DialogResult.Yes Then
					SaveSettings()
				ElseIf response = DialogResult.Cancel Then
					' Cancelling also skips the service check below.
					e.Cancel = True
					Return
				End If
			End If
			'        make sure the service is running
			CheckServiceRunning()
		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to save settings")
		End Try
	End Sub
#End Region

#End Region


#Region "CheckServiceRunning() Check if the service is running"

	''' <summary>
	''' Returns True if the service is already running, or if it reaches Running within 45 seconds
	''' after Start. Returns False on refusal, timeout or any other error. The form is disabled
	''' during the wait to block input.
	''' </summary>
	Function CheckServiceRunning() As Boolean
		Dim response As DialogResult

		Try
			' Check if the Service is Running
			If Not ServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
				response = MessageBox.Show("The service is not running. Start the service?", "Update Services Notifications", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
				If response = DialogResult.Yes Then
					Enabled = False
					ServiceController.Start()
					Try
						'Set the timeout to 45 seconds
						Enabled = False
						' TimeSpan(0, 0, 45) means hours, minutes, seconds. WaitForStatus throws
						' if Running is not reached in time, and the inner Catch reports that as a
						' timeout.
						ServiceController.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 45))
						Enabled = True
					Catch ex As Exception
						MessageBox.Show("Timed out waiting for the service to start.", "Update Services Notifications", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
						Enabled = True
						Return False
					End Try
				Else
					Return False
				End If
				Return True
			End If
			Return True
		Catch ex As Exception
			ShowErrorMessage(ex, "Unable to start service")
			Return False
		End Try
	End Function
#End Region

#Region " Ok button"

	'Ok Button
	Private Sub MyOKButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyOKButton.Click
		'      Save the settings, make sure the service is running, then close.
		Try
			' SaveSettings handles its own errors, so NeedSave is cleared even if writing failed.
			' Close then runs mainFrm_Closing, which does not prompt to save but checks the
			' service again. If the user declined to start it here, they are asked a second time.
			SaveSettings()
			NeedSave = False
			CheckServiceRunning()
			Close()
		Catch ex As Exception
			' Any unexpected failure still closes the form.
			Close()
		End Try
	End Sub

#End Region

#Region " Test button - sends a test mail message"
	''' <summary>
	''' Builds the message from the current control values rather than the saved file. The message
	''' is sent to and from the reply address, so that address must be valid for both.
	''' </summary>
	Private Sub MyTestButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyTestButton.Click
		Try
			Dim proxy As AdminProxy = New AdminProxy
			Dim eMailBody As StringBuilder
			Dim AdminMail As MailMessage
			Dim ClientName, SqlServerName As String
			Dim updateServer As IUpdateServer = AdminProxy.GetUpdateServer

			ClientName = updateServer.GetDatabaseConfiguration.ServerName
			' Keeps only the machine part of a server name in the form host\instance. For example,
			' "DBHOST\INST1" becomes "DBHOST". A name without a backslash is used whole.
			SqlServerName = ClientName.Split("\"c).GetValue(0).ToString()

			' SmtpMail.SmtpServer is shared, so this setting applies to every SmtpMail.Send in the
			' process.
			SmtpMail.SmtpServer = smtpServer.Text

			AdminMail = New MailMessage

			eMailBody = New StringBuilder
			'START HTML StyleSheet 

			eMailBody.Append("<html><head><meta http-equiv='Content-Language' content='en-us'>" & _
			"<meta http-equiv='Content-Type' content='text/html; charset=windows-1252'>" & _
			"<style><!--" & _
			".SectionHead { font-family: Tahoma; font-size: 8pt; color: #FFFFFF; font-weight: bold; margin: 4 5; background-color: #ABA483 }" & _
			".SubTable    { font-family: Tahoma; font-size: 8pt; margin-left: 10; margin-right: 10 }" & _
			".MainTable   { font-family: Tahoma; font-size: 8pt; border: 2px solid #ABA483 }" & _
			"--></style></head><body>")

			'End HTML StyleSheet

			eMailBody.AppendFormat("<table border='1' width='98%' id='MainTable' class='MainTable' style='border-collapse: collapse; border-width: 1px'> " & _
				"<tr><td class='SectionHead' nowrap align='left' valign='top'>Update Services Notifications Test Message</td></tr>" & _
				"<tr><td style='border-bottom-style: none; border-bottom-width: medium'>This is a test message from the Update Services Notification service. If you have received this message, the service is correctly configured. The service is " & _
				"configured with the following settings:<br><br></td></tr>")

			'Service Settings
			eMailBody.Append("<tr><td class='SectionHead' nowrap align='left' valign='top'>Service Settings</td></tr>" & _
				"<tr><td>")
			eMailBody.Append("<table border='0' width='90%' id='Settings' class='SubTable' style='border-collapse: collapse'>")
			eMailBody.AppendFormat("<tr><td nowrap><b>SMTP Server name:&nbsp</b> {0}</td></tr>", smtpServer.Text)
			eMailBody.AppendFormat("<tr><td nowrap><b>Reply address:&nbsp</b> {0}</td></tr>", ReplyAddress.Text)
			eMailBody.AppendFormat("<tr><td nowrap><b>Send sync alerts:&nbsp</b> {0}</td></tr>", SendSyncReportChk.Checked.ToString)
			eMailBody.AppendFormat("<tr><td nowrap><b>Sync alert recipients:&nbsp</b> {0}</td></tr>", SyncRecipientsTxt.Text)
			eMailBody.AppendFormat("<tr><td nowrap><b>Send daily status reports:&nbsp </b> {0}</td></tr>", DailyStatusChk.Checked.ToString)
			eMailBody.AppendFormat("<tr><td nowrap><b>Send weekly status reports:&nbsp</b> {0}</td></tr>", WeeklyStatusChk.Checked.ToString)
			eMailBody.AppendFormat("<tr><td nowrap><b>Send detailed status as attachments:&nbsp</b> {0}</td></tr>", SendAttachmentChk.Checked.ToString)
			eMailBody.AppendFormat("<tr><td nowrap><b>Status report recipients:&nbsp</b> {0}</td></tr>", StatusRecipientsTxt.Text)

			' Closes the settings sub-table, the outer row and the main table opened above.
			eMailBody.Append("</table></tr></table><br><br></body></html>")
			' The send is synchronous; the form stays disabled until it finishes. Every exit path
			' below re-enables it.
			Enabled = False
			With AdminMail
				.To = ReplyAddress.Text
				.From = ReplyAddress.Text
				.BodyFormat = MailFormat.Html
				.Body = eMailBody.ToString
				.Subject = "Update Services Notifications Test Message from " & SqlServerName
			End With
			Try
				' The nested Try reports a send failure and exits before the success message is
				' shown.
				SmtpMail.Send(AdminMail)
			Catch ex As Exception
				ShowErrorMessage(ex, "There was a problem sending the test email message")
				Enabled = True
				Exit Sub
			End Try
			MessageBox.Show("A test email message has been sent to " & ReplyAddress.Text, "Update Services Notifications", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Enabled = True
		Catch ex As Exception
			ShowErrorMessage(ex, "There was a problem sending the test email message")
			Enabled = True
		End Try
	End Sub
#End Region

#Region " Cancel button"

	' Cancel Button
	Private Sub MyCancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyCancelButton.Click
		' Closing this way still runs mainFrm_Closing, which prompts for unsaved changes and
		' checks the service.
		Me.Close()
	End Sub

#End Region

#End Region

#Region "Events for checkbox changes"

#Region "Possible NeedSave events"
	Private Sub SendSyncReportChk_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SendSyncReportChk.CheckedChanged
		FormContentsChanged()
		' The sync recipient box is editable only while sync reports are enabled.
		SyncRecipientsTxt.Enabled = SendSyncReportChk.Checked
	End Sub

	Private Sub DailyStatusChk_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DailyStatusChk.CheckedChanged
		FormContentsChanged()
		' Attachments apply only when at least one status report is scheduled. Clearing both
		' clears and disables attachments, which in turn fires SendAttachmentChk_CheckedChanged.
		If DailyStatusChk.Checked = False And WeeklyStatusChk.Checked = False Then
			SendAttachmentChk.Checked = False
			SendAttachmentChk.Enabled = False
		Else
			SendAttachmentChk.Enabled = True
		End If
	End Sub

	''' <summary>
	''' Repeats the Daily handler's rule, so that whichever box is changed last sets the attachment
	''' state.
	''' </summary>
	Private Sub WeeklyStatusChk_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles WeeklyStatusChk.CheckedChanged
		FormContentsChanged()
		If DailyStatusChk.Checked = False And WeeklyStatusChk.Checked = False Then
			SendAttachmentChk.Checked = False
			SendAttachmentChk.Enabled = False
		Else
			SendAttachmentChk.Enabled = True
		End If
	End Sub

	Private Sub SendAttachmentChk_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SendAttachmentChk.CheckedChanged
		FormContentsChanged()
	End Sub
#End Region

#End Region

#Region "Handlers for text changes in text boxes"
	''' <summary>
	''' Each text handler only marks the form dirty; the text is read again on save or on test.
	''' </summary>
	Private Sub SyncRecipientsTxt_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles SyncRecipientsTxt.TextChanged
		FormContentsChanged()
	End Sub

	Private Sub StatusRecipientsTxt_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StatusRecipientsTxt.TextChanged
		FormContentsChanged()
	End Sub

	Private Sub smtpServer_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles smtpServer.TextChanged
		FormContentsChanged()
	End Sub

	Private Sub ReplyAddress_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ReplyAddress.TextChanged
		FormContentsChanged()
	End Sub


#End Region

#Region "Functions to handle form contents changed"
	''' <summary>
	''' NeedSave is set only after loading ends and is never cleared here. Saving or declining to
	''' save clears it.
	''' </summary>
	Private Function FormContentsChanged() As Boolean
		If FormLoading = False Then
			NeedSave = True
		End If
	End Function

	''' <summary>
	''' Activated first fires after Load, so loading-time changes never count as edits. Later
	''' activations set the same value again with no effect.
	''' </summary>
	Private Sub MainForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
		FormLoading = False
	End Sub

#End Region

#Region "Handlers for clicking the WUS logo"
	Private Sub WusIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles WusIcon.DoubleClick
		Try
			MessageBox.Show("Sending test commands to service", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
			' The command is sent even if the service was not started. ExecuteCommand then fails,
			' and the Catch reports it.
			CheckServiceRunning()
			Enabled = False
			' Sends custom command code 200 to the service; what the service does with it is
			' decided on the service side.
			ServiceController.ExecuteCommand(200)
			MessageBox.Show("Command Sent", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Enabled = True
		Catch ex As Exception
			ShowErrorMessage(ex, "There was a problem sending the test commands")
			Enabled = True
		End Try
	End Sub

	Private Sub WusIcon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WusIcon.Click
	End Sub
#End Region

#Region "Code for clicking the check boxes to enable/disable the selections in the status reports group."
	''' <summary>
	''' This master checkbox is not saved. Unchecking it clears the child boxes, and their handlers
	''' mark the form dirty. Checking it re-enables attachments even when neither daily nor weekly
	''' is checked.
	''' </summary>
	Private Sub SendStatusCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendStatusCheckBox.CheckedChanged
		If SendStatusCheckBox.Checked Then
			StatusRecipientsTxt.Enabled = True
			WeeklyStatusChk.Enabled = True
			DailyStatusChk.Enabled = True
			SendAttachmentChk.Enabled = True
		Else
			StatusRecipientsTxt.Enabled = False
			WeeklyStatusChk.Enabled = False
			DailyStatusChk.Enabled = False
			SendAttachmentChk.Enabled = False
			WeeklyStatusChk.Checked = False
			DailyStatusChk.Checked = False
			SendAttachmentChk.Checked = False
		End If
	End Sub


#End Region

End Class
