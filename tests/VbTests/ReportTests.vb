Imports System.Xml.Linq

''' <summary>The VB report tools, each run as a user starts it in an empty folder.</summary>
Public Class ReportTests
    Private Function Attr(ByVal e As XElement, ByVal name As String) As String
        ' A missing attribute throws here, which fails the test.
        Return e.Attribute(name).Value
    End Function

    <Fact>
    Public Sub ComputerStatusToXML_WritesEachComputersUpdateStates()
        Dim dir As String = NewFolder()
        ' With no input, the program writes its report into the working folder dir. Output then
        ' requires exactly one file matching the wildcard pattern.
        Run(dir, "001_ComputerStatusToXML", "ComputerStatusToXML.exe")
        Dim doc As XDocument = XDocument.Load(Output(dir, "ComputerStatus *.xml"))
        Dim computers = doc.Root.Elements("Computer").ToList()
        ' The computers appear in the order the data file lists them, so index 2 below is srv01.
        Assert.Equal({"ws01.contoso.com", "ws02.contoso.com", "srv01.contoso.com", "old01.contoso.com"}, computers.Select(Function(c) Attr(c, "Name")))
        Dim srv01 = computers(2).Element("UpdateStatus").Elements("Update").ToDictionary(Function(u) Attr(u, "Title"), Function(u) Attr(u, "Status"))
        Assert.Equal("Failed", srv01("Security Update for Windows (KB900001)"))
        Assert.Equal("NotInstalled", srv01("Update for Windows (KB900003)"))
        ' The declined update is not listed.
        Assert.False(srv01.ContainsKey("Update for Windows (KB900005)"))
    End Sub

    <Fact>
    Public Sub ApprovedUpdatesToXML_ListsApprovalsAndStaleRevisionApprovals()
        Dim dir As String = NewFolder()
        Dim printed As String = Run(dir, "003_ApprovedUpdatesToXML", "ApprovedUpdatesToXML.exe")
        Dim updates = XDocument.Load(Output(dir, "ApprovedUpdates *.xml")).Root.Elements("Update").ToList()
        ' Only two updates have approvals in the sample data.
        Assert.Equal(2, updates.Count)
        Dim own As XElement = updates(0).Element("Approvals").Element("Approval")
        Assert.Equal("Workstations", Attr(own, "TargetGroup"))
        Assert.Equal("Install", Attr(own, "Approval"))
        ' The update's own approval carries a deadline, unlike the stale one below.
        Assert.NotEqual("None", Attr(own, "Deadline"))
        ' KB900002's only approval sits on its older revision.
        Dim stale As XElement = updates(1).Element("Approvals").Element("Approval")
        Assert.Equal("All Computers", Attr(stale, "TargetGroup"))
        Assert.Equal("None", Attr(stale, "Deadline"))
        Assert.Contains("stale deployments", printed)
    End Sub

    <Fact>
    Public Sub ApprovedUpdatesToXML_RenamesScanAndBlockOnly()
        Dim dir As String = NewFolder()
        Dim data As XDocument = XDocument.Load(DataFile(dir))
        ' The loop adds a Scan approval for one group and a Block approval for another, both on
        ' revision 101 of the first update.
        For Each action In {"Scan", "Block"}
            data.Root.Add(New XElement("Approval", New XAttribute("Update", "00000001-0000-4000-8000-000000000000"), New XAttribute("Revision", "101"),
                New XAttribute("Group", If(action = "Scan", "9e000000-0000-4000-8000-000000000002", "9e000000-0000-4000-8000-000000000003")), New XAttribute("Action", action)))
        Next
        data.Save(DataFile(dir))
        Run(dir, "003_ApprovedUpdatesToXML", "ApprovedUpdatesToXML.exe")
        Dim actions = XDocument.Load(Output(dir, "ApprovedUpdates *.xml")).Descendants("Approval").Select(Function(a) Attr(a, "Approval"))
        ' Scan is written as "Detection" and Block as "Not Approved", while the sample's Install
        ' approvals stay "Install".
        Assert.Equal({"Install", "Detection", "Not Approved", "Install"}, actions)
    End Sub

    <Fact>
    Public Sub UpdateStatusToCSV_WritesAllComputersCounts()
        Dim dir As String = NewFolder()
        Run(dir, "005_UpdateStatusToCSV", "UpdateStatusToCSV.exe")
        ' The header has a space after each comma and the rows do not. Titles are quoted, written
        ' as doubled quotes in the VB literal. The last row has no reports, so all four computers
        ' count as Unknown.
        Dim lines As String() = File.ReadAllLines(Output(dir, "UpdateStatus - *.csv"))
        ' Needed is downloaded plus not installed; an update nobody reported on was updated Never.
        Assert.Equal({"Update Name, Classification, Installed, Needed, Not Needed, Failed, Unknown, Last Updated",
                      """Security Update for Windows (KB900001)"",Security Updates,1,1,0,1,0,12/14/2026",
                      """Update for Windows (KB900003)"",Updates,1,1,0,0,2,12/14/2026",
                      """Update for Windows (KB900004)"",Updates,0,0,0,0,4,Never"}, lines)
    End Sub

    <Fact>
    Public Sub UpdateStatusToXML_WritesEveryComputersStatePerUpdate()
        Dim dir As String = NewFolder()
        Run(dir, "007_UpdateStatusToXML", "UpdateStatusToXML.exe")
        ' Only the first update element is checked, with its computers' statuses in the order the
        ' report lists them.
        Dim first As XElement = XDocument.Load(Output(dir, "UpdateStatus *.xml")).Root.Element("update")
        Assert.Equal("Security Update for Windows (KB900001)", Attr(first, "updateTitle"))
        Assert.Equal({"Installed", "InstalledPendingReboot", "Failed", "NotInstalled"},
                     first.Element("computerStatus").Elements("computer").Select(Function(c) Attr(c, "status")))
    End Sub
End Class
