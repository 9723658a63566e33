' Writes an XML report of installation status, taken from the update server returned by
' AdminProxy, for each update that is unapproved or has its latest revision approved, listing
' every computer in the All Computers group under it. The root element stays open across the
' nested loops, and each pass must close every element it opens. Any exception closes the writer
' and ends the program.
Option Strict On

Imports Microsoft.UpdateServices.Administration
Imports System.Xml


Module UpdateStatusToXML

    Sub Main()
        Dim xmlwrite As XmlTextWriter = Nothing
        Try
            'This sample outputs the status for all computers on each update. However, the information that is displayed can easily be
            'changed by altering the code in the loops. In this way you can specify what information you want to see for each update.
            Console.WriteLine("Getting update status...")
            ' The name is built from the current folder and the long date, so a rerun on the same
            ' day overwrites that day's report.
            xmlwrite = New XmlTextWriter(Environment.CurrentDirectory + "\UpdateStatus " + DateTime.Now.ToLongDateString + ".xml", System.Text.Encoding.UTF8)
            xmlwrite.Formatting = Formatting.Indented
            xmlwrite.Indentation = 4
            xmlwrite.WriteStartDocument(True)
            xmlwrite.WriteStartElement("UpdateStatus")

            Dim proxy As New AdminProxy()
            Dim updateServer As IUpdateServer = AdminProxy.GetUpdateServer()
            ' Or accepts updates in either approval state, and the MinValue to MaxValue range sets
            ' no limit on arrival date.
            Dim updates As UpdateCollection = updateServer.GetUpdates(ApprovedStates.NotApproved Or ApprovedStates.LatestRevisionApproved, DateTime.MinValue, DateTime.MaxValue, Nothing, Nothing)
            Dim allComputersGroup As IComputerTargetGroup = updateServer.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers)

            For Each desiredUpdate As IUpdate In updates
                xmlwrite.WriteStartElement("update")
                xmlwrite.WriteAttributeString("updateTitle", desiredUpdate.Title)
                xmlwrite.WriteStartElement("computerStatus")

                Dim updateInstalledInfoCollection As UpdateInstallationInfoCollection = _
                    allComputersGroup.GetUpdateInstallationInfoPerComputerTarget(desiredUpdate)

                For Each updateInstallationInfo As IUpdateInstallationInfo In updateInstalledInfoCollection
                    xmlwrite.WriteStartElement("computer")
                    xmlwrite.WriteAttributeString("computerName", updateInstallationInfo.GetComputerTarget().FullDomainName)
                    xmlwrite.WriteAttributeString("status", updateInstallationInfo.UpdateInstallationState.ToString())
                    xmlwrite.WriteEndElement()
                Next

                ' Closes computerStatus and then update, pairing the two start elements opened in
                ' this pass.
                xmlwrite.WriteEndElement()
                xmlwrite.WriteEndElement()
            Next
            ' Closes the UpdateStatus root after the last update.
            xmlwrite.WriteEndElement()
            xmlwrite.Close()
            Console.WriteLine("Done. Results are written to the updateStatus {0}.xml file in the current folder", DateTime.Now.ToLongDateString)

        Catch ex As Exception
            ' Closing here flushes the partial report and releases the file before End stops the
            ' program.
            Console.WriteLine("An error occured: {0}", ex.ToString())
            If xmlwrite IsNot Nothing Then
                xmlwrite.Close()
            End If
            End
        End Try
    End Sub

End Module
