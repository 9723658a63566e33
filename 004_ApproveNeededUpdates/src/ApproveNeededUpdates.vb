' Finds updates that at least one computer in the All Computers group still lacks and that carry a
' NotApproved entry. After the user confirms at the console, each such entry is replaced with an
' Install approval for the same computer group. Main builds the candidate list from per-update
' summaries and hands it to ApproveUpdates, which prompts and makes the changes. The server
' connection lives in a module field that Main sets before any update lookup. Errors in either
' stage are printed to the console rather than rethrown.
Imports Microsoft.UpdateServices.Administration

Module ApproveNeededUpdates

    ''' <summary>
    ''' Set once in Main from AdminProxy; GetUpdate calls depend on it being assigned first.
    ''' </summary>
    Private UpdateServer As IUpdateServer

    Sub Main()
        Try
            Dim admin As New AdminProxy
            Dim ApprovalCollection As UpdateApprovalCollection
            Dim UpdateNeedsApproval As Boolean

            'Get a list of those updates that have not been installed on at least one computer
            Dim NeededUpdates As New UpdateCollection
            Console.WriteLine("Getting list of needed updates...")
            UpdateServer = admin.GetUpdateServer()
            ' One summary per update across the built-in All Computers group; a NotInstalledCount
            ' above zero means at least one computer there does not have the update installed.
            Dim updatesum As UpdateSummaryCollection = UpdateServer.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers).GetSummaryPerUpdate
            For Each summary As IUpdateSummary In updatesum
                If summary.NotInstalledCount > 0 Then
                    Dim update As IUpdate = UpdateServer.GetUpdate(New UpdateRevisionId(summary.UpdateId))
                    ApprovalCollection = update.GetUpdateApprovals()
                    ' Reset for each update so a flag from the previous update does not carry
                    ' over; one NotApproved entry among several approvals is enough to select the
                    ' update.
                    UpdateNeedsApproval = False
                    For Each approval As IUpdateApproval In ApprovalCollection
                        If approval.Action = UpdateApprovalAction.NotApproved Then
                            UpdateNeedsApproval = True
                        End If
                    Next
                    'Add any updates that do not have the right approvals to the collection
                    If UpdateNeedsApproval Then
                        NeededUpdates.Add(update)
                    End If
                End If
            Next

            'Call ApproveUpdates() to perform the actual approvals
            If NeededUpdates.Count > 0 Then
                ApproveUpdates(NeededUpdates)
            Else
                Console.WriteLine("There are no needed updates to be approved.")
            End If
        Catch ex As Exception
            Console.WriteLine("An error occured:" & vbCrLf & "Error text: " & ex.Message() & vbCrLf & "Stack trace: " & ex.StackTrace & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the user declines or gives any other answer; Main ignores the result.
    ''' </summary>
    Function ApproveUpdates(ByRef Updates As UpdateCollection) As Boolean
        Dim Response As String

        'Ask a user if WSUS should approve the updates for install
        Try
            Console.WriteLine("")
            Console.WriteLine("The following updates are needed by computers:")
            For Each upd As IUpdate In Updates
                Console.WriteLine(upd.Title)
            Next
            Console.WriteLine("")
            Console.WriteLine("You are about to approve the following " & Updates.Count.ToString & " updates for install.")
            Console.WriteLine("Any existing approvals for the updates will be deleted. Continue?")
            Console.WriteLine("(Y) Yes (N) No")
            ' Lowercasing lets "Y" and "N" match as well; any other text, including an empty line,
            ' cancels.
            Response = Console.ReadLine.ToLower
            Select Case Response
                Case "y"
                    Console.WriteLine("Approving " & Updates.Count.ToString & " for install...")
                Case "n"
                    Console.WriteLine("Canceling approval")
                    Return False
                Case Else
                    Console.WriteLine("Unknown response. Canceling approval")
                    Return False
            End Select

            'Approve updates
            Dim ExistingApprovals As UpdateApprovalCollection
            Dim ApprovedComputerGroup As IComputerTargetGroup
            For Each upd As IUpdate In Updates
                'Refresh the update's approvals if necessary
                If upd.HasStaleUpdateApprovals Then
                    ' Refreshing brings the approvals up to date with the server, since the update
                    ' objects were fetched earlier in Main.
                    upd.RefreshUpdateApprovals()
                End If
                ExistingApprovals = upd.GetUpdateApprovals
                'Delete any not-approved entries for the update and approve it for install for the same group
                For Each Approval As IUpdateApproval In ExistingApprovals
                    If Approval.Action = UpdateApprovalAction.NotApproved Then
                        ' The group is read before Delete removes the approval, so a NotApproved
                        ' entry for a group becomes an Install approval for that same group;
                        ' entries with other actions are left in place.
                        ApprovedComputerGroup = Approval.GetComputerTargetGroup
                        Approval.Delete()
                        upd.Approve(UpdateApprovalAction.Install, ApprovedComputerGroup)
                    End If
                Next
            Next
            Console.WriteLine("Done.")
        Catch ex As Exception
            Console.WriteLine("An error occured approving updates:" & vbCrLf & "Error text: " & ex.Message() & vbCrLf & "Stack trace: " & ex.StackTrace & vbCrLf)
        End Try
    End Function
End Module
