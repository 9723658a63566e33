' Builds a CSV report of update status from a WSUS server, one row per update, using only the
' summary for the All Computers target group. Main opens the CSV file and writes its header first,
' then connects, fetches updates and appends a row for each. The same StreamWriter is closed on
' success and in the error handler, after which the program ends.
Imports System
Imports System.IO
Imports Microsoft.UpdateServices.Administration

Module UpdateStatusToCSV

    Sub Main()
        Dim aw As AdminProxy
        Dim Writer As StreamWriter = Nothing
        Dim server As IUpdateServer
        Dim uc As UpdateCollection
        Dim usum As UpdateSummaryCollection = New UpdateSummaryCollection
        Dim upd As IUpdate
        Dim retusum As IUpdateSummary
        Dim wsusid As Guid

        Try
            Console.WriteLine("Getting update status...")


            ' The file name carries the current long date, so a second run on the same day
            ' overwrites that day's report.
            Writer = New StreamWriter(Environment.CurrentDirectory &
                                      "\UpdateStatus - " &
                                      Date.Now.ToLongDateString & ".csv")
            Writer.WriteLine("Update Name, Classification, Installed, Needed, Not Needed, Failed, Unknown, Last Updated")
            aw = New AdminProxy()

            'Connect To WSUS Server.
            server = AdminProxy.GetUpdateServer()

            ' The two approval flags are combined with Or, and MinValue to MaxValue spans every
            ' arrival date, so the date range excludes nothing.
            uc = server.GetUpdates(
                ApprovedStates.NotApproved Or ApprovedStates.LatestRevisionApproved,
                DateTime.MinValue,
                DateTime.MaxValue,
                Nothing,
                Nothing)

            For Each upd In uc
                ' Get Update Status Summary for all computers
                usum = upd.GetSummaryPerComputerTargetGroup()
                For Each retusum In usum
                    wsusid = retusum.ComputerTargetGroupId

                    ' Updates return one summary per target group; rows for any other group are
                    ' skipped to avoid duplicate lines per update.
                    If wsusid.Equals(ComputerTargetGroupId.AllComputers) Then
                        ' A LastUpdated equal to DateTime.MinValue is treated as no status ever
                        ' reported and is written as "Never" instead of a date.
                        If (retusum.LastUpdated.CompareTo(DateTime.MinValue) = 0) Then
                            ' The title is wrapped in quotes so commas inside it stay in one
                            ' column. Needed is downloaded plus not installed, for example 3 + 2
                            ' gives 5.
                            Writer.WriteLine("{0}{1}{2},{3},{4},{5},{6},{7},{8},{9}",
                                     ControlChars.Quote, upd.Title, ControlChars.Quote,
                                     upd.UpdateClassificationTitle,
                                     retusum.InstalledCount.ToString,
                                     (retusum.DownloadedCount +
                                     retusum.NotInstalledCount).ToString,
                                     retusum.NotApplicableCount.ToString,
                                     retusum.FailedCount.ToString,
                                     retusum.UnknownCount.ToString,
                                     "Never")
                        Else
                            Writer.WriteLine("{0}{1}{2},{3},{4},{5},{6},{7},{8},{9}",
                                     ControlChars.Quote, upd.Title, ControlChars.Quote,
                                     upd.UpdateClassificationTitle,
                                     retusum.InstalledCount.ToString,
                                     (retusum.DownloadedCount +
                                     retusum.NotInstalledCount).ToString,
                                     retusum.NotApplicableCount.ToString,
                                     retusum.FailedCount.ToString,
                                     retusum.UnknownCount.ToString,
                                     retusum.LastUpdated.ToShortDateString)
                        End If
                    End If
                Next
            Next
            Writer.Close()
            Console.WriteLine("Done. Results are written to the " &
                            "UpdateStatus - " & Date.Now.ToLongDateString &
                            ".csv file in the current folder")

        Catch ex As Exception
            Console.WriteLine("An error occured:" & vbCrLf &
            "Error text: " & ex.Message & vbCrLf &
            "Stack trace: " & ex.StackTrace() & vbCrLf)
            ' Writer is still Nothing if the StreamWriter constructor itself threw.
            If Writer IsNot Nothing Then
                Writer.Close()
            End If

            End

        End Try
    End Sub

End Module
