' Connects to the WSUS server, walks each computer target and its per-update installation records,
' and writes them as an indented UTF-8 XML file in the current directory. Elements must be opened
' and closed in strict nesting order: the ComputerStatus root holds Computer elements, and each of
' those holds one UpdateStatus with Update children. Any exception prints its message and stack
' trace and ends the program.
Option Explicit On
Option Strict On
Imports Microsoft.UpdateServices.Administration

Module ComputerStatusToXML
    Sub Main()
        ' WSUS API reference at: http://go.microsoft.com/fwlink/?LinkID=73431
        Dim x As System.Xml.XmlTextWriter = Nothing
        Try
        Console.WriteLine("Getting computer status...")
        x = New System.Xml.XmlTextWriter(Environment.CurrentDirectory + "\ComputerStatus " + System.DateTime.Now.ToLongDateString + ".xml", System.Text.Encoding.UTF8)
        x.Formatting = System.Xml.Formatting.Indented
        x.Indentation = 4
        ' True marks the declaration standalone.
        x.WriteStartDocument(True)
        x.WriteStartElement("ComputerStatus")
		' Connect to the WSUS server.
        Dim wsus As New Microsoft.UpdateServices.Administration.AdminProxy()
        Dim wusall As IUpdateServer = AdminProxy.GetUpdateServer()
        Dim comps As ComputerTargetCollection = wusall.GetComputerTargets()
        Dim sd As Microsoft.UpdateServices.Administration.UpdateInstallationInfoCollection
        Dim it As IUpdateInstallationInfo
		' Loop through each computer.
        For Each comp As IComputerTarget In comps
            x.WriteStartElement("Computer")
            x.WriteAttributeString("Name", comp.FullDomainName)
            x.WriteAttributeString("LastReportedStatus", comp.LastReportedStatusTime.ToString)
            sd = comp.GetUpdateInstallationInfoPerUpdate
            x.WriteStartElement("UpdateStatus")
			' Loop through each update status and write to the XML file.
            For Each it In sd
                x.WriteStartElement("Update")
                x.WriteAttributeString("Title", it.GetUpdate.Title)
                x.WriteAttributeString("Status", it.UpdateInstallationState.ToString)
                x.WriteEndElement()
            Next
            x.WriteEndElement()

            x.WriteEndElement()
        Next
        x.WriteEndElement()
        x.Close()
        Console.WriteLine("Done. Results are written to the ComputerStatus {0}.xml file in the current folder", System.DateTime.Now.ToLongDateString)
        Catch ex As System.Exception
            Console.WriteLine("An error occured:" + vbCrLf + "Error text: ".ToString() + ex.Message + vbCrLf + "Stack trace: ".ToString() + ex.StackTrace + vbCrLf)
            ' x is still Nothing if the failure came before the writer was created.
            If x IsNot Nothing Then
                x.Close()
            End If
            End
        End Try
    End Sub
End Module
