Imports System.Xml.Linq

''' <summary>ApproveNeededUpdates against the sample server: KB900003 is needed by srv01 and NotApproved for Servers.</summary>
Public Class ApproveNeededUpdatesTests
    ''' <summary>
    ''' Tool.Run uses Part and Exe to find the built program under the repository root.
    ''' </summary>
    Private Const Part As String = "004_ApproveNeededUpdates"
    Private Const Exe As String = "ApproveNeededUpdates.exe"

    Private Function Approvals(ByVal dir As String, ByVal update As String) As List(Of String)
        ' Approvals keeps only entries whose Update id starts with the given prefix (for example
        ' "00000003" matches "00000003-0000-…"). It writes each as "revision group action" and
        ' sorts them, so the order of elements in the file does not matter.
        Return XDocument.Load(DataFile(dir)).Root.Elements("Approval").Where(Function(a) a.Attribute("Update").Value.StartsWith(update)) _
            .Select(Function(a) a.Attribute("Revision").Value & " " & a.Attribute("Group").Value & " " & a.Attribute("Action").Value).OrderBy(Function(s) s).ToList()
    End Function

    <Fact>
    Public Sub Yes_ReplacesNotApprovedByInstallForTheSameGroup()
        Dim dir As String = NewFolder()
        ' The input is written to the program's standard input as the answer to its confirmation
        ' prompt.
        Dim printed As String = Run(dir, Part, Exe, input:="Y" & vbLf)
        Assert.Contains("Update for Windows (KB900003)", printed)
        Assert.Equal({"300 9e000000-0000-4000-8000-000000000003 Install"}, Approvals(dir, "00000003"))
        ' A second run in the same folder reads the approval that the first run saved.
        Assert.Contains("There are no needed updates to be approved.", Run(dir, Part, Exe))
    End Sub

    <Theory>
    <InlineData("n")>
    <InlineData("")>
    Public Sub OtherAnswers_CancelAndChangeNothing(ByVal answer As String)
        Dim dir As String = NewFolder()
        Assert.Contains("Canceling approval", Run(dir, Part, Exe, input:=answer & vbLf))
        Assert.Equal({"300 9e000000-0000-4000-8000-000000000003 NotApproved"}, Approvals(dir, "00000003"))
    End Sub

    <Fact>
    Public Sub Yes_RefreshesStaleApprovalsFirst()
        ' KB900002's Install approval for All Computers sits on revision 200; give revision 201 a
        ' NotApproved entry for Servers and make the update needed.
        Dim dir As String = NewFolder()
        Dim data As XDocument = XDocument.Load(DataFile(dir))
        data.Root.Add(New XElement("Approval", New XAttribute("Update", "00000002-0000-4000-8000-000000000000"), New XAttribute("Revision", "201"),
            New XAttribute("Group", "9e000000-0000-4000-8000-000000000003"), New XAttribute("Action", "NotApproved")))
        data.Root.Elements("Computer").Last().Add(New XElement("State", New XAttribute("Update", "00000002-0000-4000-8000-000000000000"), "NotInstalled"))
        data.Save(DataFile(dir))
        Run(dir, Part, Exe, input:="y" & vbLf)
        ' Revision 201 now holds both approvals: the group's NotApproved entry became Install, and
        ' the All Computers Install moved up from revision 200.
        Assert.Equal({"201 9e000000-0000-4000-8000-000000000003 Install", "201 a11c0000-0000-4000-8000-000000000001 Install"}, Approvals(dir, "00000002"))
    End Sub
End Class
