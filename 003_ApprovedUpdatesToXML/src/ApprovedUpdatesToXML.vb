''' <summary>
''' Connects to the update server through the WSUS administration API, reads every approved update
''' and writes its approvals to an XML file in the current folder. Main opens the module-level
''' writer, writes the root element and one element per approved update, and then calls GetApprovals
''' to fill that update's Approvals element. GetApprovals writes through the same shared writer into
''' whatever element is open, so it only produces valid nesting when called between Main's start and
''' end of Approvals. ApprovalAction and deadline are module fields that are overwritten for each
''' approval.
''' </summary>
Module ApprovedUpdatesToXML
    Private iUpdateServer As Microsoft.UpdateServices.Administration.IUpdateServer
    Private AdminProxy As Microsoft.UpdateServices.Administration.AdminProxy
    Private UpdateCollection As Microsoft.UpdateServices.Administration.UpdateCollection
    Private UpdateApprovals As Microsoft.UpdateServices.Administration.UpdateApprovalCollection = New Microsoft.UpdateServices.Administration.UpdateApprovalCollection
    Private ApprovalAction As String
    Private deadline As String
    Private xml As Xml.XmlTextWriter

    Sub Main()
        Try
            Console.WriteLine("Getting list of approved updates")
            ' The name contains the culture-dependent long date, so two runs on the same day give
            ' the same name and the later run overwrites the earlier file.
            xml = New Xml.XmlTextWriter(Environment.CurrentDirectory & "\ApprovedUpdates " & DateTime.Now.ToLongDateString & ".xml", System.Text.Encoding.UTF8)

            xml.Formatting = System.Xml.Formatting.Indented
            xml.Indentation = 4
            ' Passing True writes standalone="yes" in the XML declaration.
            xml.WriteStartDocument(True)
            xml.WriteStartElement("ApprovedUpdates")

            'creates two connecitons to updates server object
            Dim AdminProxy As Microsoft.UpdateServices.Administration.AdminProxy = New Microsoft.UpdateServices.Administration.AdminProxy
            ' Calling GetUpdateServer with no arguments connects to the update server on the local
            ' machine.
            iUpdateServer = Microsoft.UpdateServices.Administration.AdminProxy.GetUpdateServer

            'Gets all approved updates
            UpdateCollection = iUpdateServer.GetUpdates(Microsoft.UpdateServices.Administration.ApprovedStates.Approved, DateTime.MinValue, DateTime.MaxValue, Nothing, Nothing)

            'Filters this object to contain only approved updates
            For Each Update As Microsoft.UpdateServices.Administration.IUpdate In UpdateCollection

                'checks for standing approvals
                If Update.IsApproved Then

                    'gets all approvals for particular update
                    UpdateApprovals = Update.GetUpdateApprovals()

                    ' Each approved update gets its title and classification as attributes, and an
                    ' Approvals child that receives the Approval elements.
                    xml.WriteStartElement("Update")
                    xml.WriteAttributeString("UpdateTitle", Update.Title)
                    xml.WriteAttributeString("Classification", Update.UpdateClassificationTitle)
                    xml.WriteStartElement("Approvals")

                    'Creates a list of approvals
                    If UpdateApprovals.Count > 0 Then
                        ' Current approvals exist, so they are written directly.
                        GetApprovals(UpdateApprovals)
                    ElseIf Update.HasStaleUpdateApprovals Then
                        ' There are no current approvals but there are stale ones, so the
                        ' approvals of each revision of this update go into the same Approvals
                        ' element instead.
                        For Each RevisionUpdate As Microsoft.UpdateServices.Administration.IUpdate In Update.GetRelatedUpdates(Microsoft.UpdateServices.Administration.UpdateRelationship.UpdatesAreRevisionsOfThisUpdate)
                            Console.WriteLine("This update has stale deployments!")
                            GetApprovals(RevisionUpdate.GetUpdateApprovals)

                        Next
                    Else : Throw New Exception("Update is approved and has stale approvals but no revisions were approved")
                    End If

                    ' The first call closes Approvals and the second closes Update; this must
                    ' mirror the start order.
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                End If

            Next

            ' Closes the root ApprovedUpdates element.
            xml.WriteEndElement()

            ' Closing flushes the buffered output to the file.
            xml.Close()
            Console.WriteLine("Complete. Results written to the ApprovedUpdates {0}.xml file in the current folder", DateTime.Now.ToLongDateString)

            'Catches any errors
        Catch ex As Exception
            Console.WriteLine("An error occured:" & vbCrLf & "Error text: " & ex.Message & vbCrLf & "Stack trace: " & ex.StackTrace & vbCrLf)
            ' xml is still Nothing if the writer's constructor failed.
            If xml IsNot Nothing Then xml.Close()
            End
        End Try
    End Sub

    ''' <summary>
    ''' Writes one Approval element per item into the element Main currently has open, so Main must
    ''' have started Approvals first.
    ''' </summary>
    Sub GetApprovals(ByVal Approvals As Microsoft.UpdateServices.Administration.UpdateApprovalCollection)
        'Writes the deadline, target group, and approval status XML Elements and properly formats deadlines and approval statuses
        For Each approval As Microsoft.UpdateServices.Administration.IUpdateApproval In Approvals
            ApprovalAction = approval.Action.ToString
            ' Without wildcards, Like matches the whole string, so only the exact names change and
            ' an action such as Install passes through as is.
            If ApprovalAction Like "Scan" Then
                ApprovalAction = "Detection"
            ElseIf ApprovalAction Like "Block" Then : ApprovalAction = "Not Approved"
            End If

            ' A deadline of DateTime.MaxValue is taken to mean no deadline, so it becomes "None"
            ' rather than a far-future date.
            If approval.Deadline = DateTime.MaxValue Then : deadline = "None"
            Else : deadline = approval.Deadline.ToLongDateString & " " & approval.Deadline.ToShortTimeString
            End If

            xml.WriteStartElement("Approval")
            xml.WriteAttributeString("TargetGroup", approval.GetComputerTargetGroup().Name)
            xml.WriteAttributeString("Approval", ApprovalAction)
            xml.WriteAttributeString("Deadline", deadline)
            ' CStr formats the creation date in the current culture, unlike the explicit
            ' long-date-plus-short-time format used for Deadline.
            xml.WriteAttributeString("ApprovalDate", CStr(approval.CreationDate))
            xml.WriteEndElement()
        Next
    End Sub
End Module
