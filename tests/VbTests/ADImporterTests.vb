Imports System.Diagnostics
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>The directory stand-in (stubs/ldap: slapd on 127.0.0.1:389 with the sample domain), started as the README starts it.</summary>
Public Class DirectoryServer
    Implements IDisposable

    ''' <summary>
    ''' A fresh temporary path for each instance, made unique by a GUID in "N" form (32 hex digits,
    ''' no dashes), is passed to ldap.sh on both start and stop, so that both calls act on the same
    ''' server instance.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wsus-ldap-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' HostsCollection lists DirectoryServer as a collection fixture, so xUnit builds one instance
    ''' for all the "Hosts" tests and disposes it, stopping the server, after the last of them.
    ''' </summary>
    Public Sub New()
        Order("start")
    End Sub

    Public Sub Order(ByVal startOrStop As String)
        ' Runs "sh ldap.sh <start|stop> <folder>" and blocks until the script returns, so the
        ' caller's next step runs only after the script has finished. The script's exit code is
        ' not read.
        Using p As Process = Process.Start(New ProcessStartInfo("sh", Path.Combine(Root, "stubs", "ldap", "ldap.sh") & " " & startOrStop & " " & Folder) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Order("stop")
    End Sub
End Class

''' <summary>ADImporter's own forms, against the directory stand-in and a copy of the sample update server.</summary>
<Collection("Hosts")>
Public Class ADImporterTests
    ''' <summary>
    ''' This is the shared fixture that xUnit injects into the constructor. Only the failure test
    ''' uses it, to stop the server and start it again.
    ''' </summary>
    Private ReadOnly Directory As DirectoryServer

    Public Sub New(ByVal directory As DirectoryServer)
        Me.Directory = directory
    End Sub

    Private Function Tree(ByVal form As Form, ByVal name As String) As TreeView
        Return Desktop.Find(Of TreeView)(form, name)
    End Function

    Private Function List(ByVal form As Form, ByVal name As String) As ListView
        Return Desktop.Find(Of ListView)(form, name)
    End Function

    ''' <summary>
    ''' Single throws when no child has this text, or when more than one does, so a renamed or
    ''' duplicated node fails the test at this point.
    ''' </summary>
    Private Function Node(ByVal nodes As TreeNodeCollection, ByVal text As String) As TreeNode
        Return nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = text)
    End Function

    ''' <summary>Selects the OU in the directory tree, then the computers with these names in its list.</summary>
    Private Sub Check(ByVal form As Form, ByVal ou As String, ByVal ParamArray computers As String())
        ' The OU is looked up among the children of the domain's root node. The loop then reads
        ' the list that this selection filled. Each item is checked only if its text is among the
        ' given names, so Check(form, "Servers") with no names selects the OU and leaves every
        ' item unchecked.
        Tree(form, "DSTreeView").SelectedNode = Node(Tree(form, "DSTreeView").Nodes(0).Nodes, ou)
        For Each item As ListViewItem In List(form, "DSComputersListView").Items
            item.Checked = computers.Contains(item.Text)
        Next
    End Sub

    ''' <summary>
    ''' The answerer is created before the click so that its timer is already running when the
    ''' handler opens a modal dialog. The dialog's nested message loop lets the timer tick and close
    ''' it. PerformClick returns only after the handler finishes. Disposing the answerer only stops
    ''' its timer, so the returned list stays filled.
    ''' </summary>
    Private Function Press(ByVal form As Form, ByVal button As String, ByVal ParamArray answers As Object()) As List(Of String)
        Using dialogs As New DialogAnswerer(answers)
            Desktop.Find(Of Button)(form, button).PerformClick()
            Return dialogs.Seen
        End Using
    End Function

    Private Function Rows(ByVal list As ListView) As IEnumerable(Of String)
        ' Every subitem's text is joined with " | ", and the first subitem is the item's own text.
        ' This is the same row format DialogAnswerer records, for example "srv02.contoso.com |
        ' Windows Server 2003 | 5.2 (3790)".
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(" | ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text)))
    End Function

    <Fact>
    Public Sub Start_ShowsTheDomainsOUsAndTheServersTargetGroups()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(NewFolder())
        Dim root As TreeNode = Tree(form, "DSTreeView").Nodes.Cast(Of TreeNode)().Single()
        Assert.Equal("contoso.com/", root.Text)
        ' The texts are sorted because the test checks which OUs appear, not the order in which
        ' the tree lists them.
        Assert.Equal({"Sales", "Servers"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).OrderBy(Function(t) t))
        Assert.Equal({"Finance", "Servers", "Unassigned Computers", "Workstations"}, Tree(form, "WUSTreeView").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).OrderBy(Function(t) t))
        form.Close()
    End Sub

    <Fact>
    Public Sub ExpandingAndSelectingOUs_ListsTheirChildOUsAndComputers()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(NewFolder())
        Dim sales As TreeNode = Node(Tree(form, "DSTreeView").Nodes(0).Nodes, "Sales")
        sales.Expand()
        Assert.Equal({"Laptops"}, sales.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
        Check(form, "Servers")
        Dim server As ListViewItem = List(form, "DSComputersListView").Items.Cast(Of ListViewItem)().Single()
        Assert.Equal("srv02.contoso.com | Windows Server 2003 | 5.2 (3790)", Rows(List(form, "DSComputersListView")).Single())
        Assert.Equal(3, server.ImageIndex)
        Check(form, "Sales")
        Assert.Equal({"ws01.contoso.com | Windows XP Professional | 5.1 (2600)", "ws03.contoso.com | Windows XP Professional | 5.1 (2600)"}, Rows(List(form, "DSComputersListView")).OrderBy(Function(r) r))
        Assert.All(List(form, "DSComputersListView").Items.Cast(Of ListViewItem)(), Sub(i) Assert.Equal(2, i.ImageIndex))
        form.Close()
    End Sub

    <Fact>
    Public Sub DoubleClickingAComputer_ShowsItsAttributes()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(NewFolder())
        Check(form, "Servers")
        Dim computers As ListView = List(form, "DSComputersListView")
        computers.Items(0).Selected = True
        Using dialogs As New DialogAnswerer("OK")
            ' OnDoubleClick is protected on Control, so reflection raises DoubleClick without a
            ' mouse. The first item is selected beforehand so the handler has a computer to show.
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(computers, {EventArgs.Empty})
            ' Seen.Single also asserts that exactly one dialog opened.
            Assert.Contains("dNSHostName: srv02.contoso.com", dialogs.Seen.Single())
            Assert.Contains("operatingSystem: Windows Server 2003", dialogs.Seen.Single())
        End Using
        form.Close()
    End Sub

    <Fact>
    Public Sub CreateWsusGroup_CreatesItOnTheServer_OrAsksForAName()
        Dim dir As String = NewFolder()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(dir)
        ' Tag marks a dialog that has already been answered once. The first time the name is left
        ' blank, which brings the "Please enter a target group name" message that the "OK" answer
        ' closes. The next time the name is "Lab". This relies on the same dialog instance coming
        ' back after the message.
        Dim name As Action(Of Form) = Sub(dialog)
                                          Desktop.Find(Of TextBox)(dialog, "txtGroupName").Text = If(dialog.Tag Is Nothing, "", "Lab")
                                          dialog.Tag = "named"
                                          DialogAnswerer.Click(dialog, "OK")
                                      End Sub
        Dim seen = Press(form, "NewGroupButton", name, "OK", name)
        Assert.Contains("Please enter a target group name", seen)
        ' The group must be written to the data file as well as appear in the tree.
        Assert.Contains("Lab", XDocument.Load(DataFile(dir)).Root.Elements("Group").Select(Function(g) g.Attribute("Name").Value))
        Assert.Contains("Lab", Tree(form, "WUSTreeView").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
        form.Close()
    End Sub

    <Fact>
    Public Sub AddComputers_StagesThemInTheSelectedGroup_MovingThemFromAnother()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(NewFolder())
        Check(form, "Servers", "srv02.contoso.com")
        ' With no update-server group selected, the add only reports the error.
        Assert.Equal({"Please select a WSUS Target Group"}, Press(form, "Button1", "OK"))
        Dim groups As TreeView = Tree(form, "WUSTreeView")
        groups.SelectedNode = Node(groups.Nodes, "Servers")
        ' The computer is checked again before each press, so the test does not depend on earlier
        ' checks surviving the group selection.
        Check(form, "Servers", "srv02.contoso.com")
        ' An empty Seen means a successful add opens no dialog.
        Assert.Empty(Press(form, "Button1"))
        Assert.Equal({"srv02.contoso.com | Servers | 5.2 (3790)"}, Rows(List(form, "WUSComputersListView")))
        groups.SelectedNode = Node(groups.Nodes, "Workstations")
        Check(form, "Servers", "srv02.contoso.com")
        ' A computer staged in another group is moved. The dialog's text is its label and its list
        ' row joined by a line feed, in the order DialogAnswerer records them.
        Dim seen = Press(form, "Button1", "OK")
        Assert.Equal("The following computers existed in another target group and were moved." & vbLf &
                     "srv02.contoso.com | Workstations | Computer was removed from Servers", seen.Single())
        groups.SelectedNode = Node(groups.Nodes, "Servers")
        Assert.Empty(List(form, "WUSComputersListView").Items)
        form.Close()
    End Sub

    <Fact>
    Public Sub Import_RegistersEveryStagedComputerInItsGroup()
        Dim dir As String = NewFolder()
        Dim form = Desktop.Open(Of ADImporter.MainForm)(dir)
        Dim groups As TreeView = Tree(form, "WUSTreeView")
        groups.SelectedNode = Node(groups.Nodes, "Servers")
        Check(form, "Servers", "srv02.contoso.com")
        Press(form, "Button1")
        groups.SelectedNode = Node(groups.Nodes, "Workstations")
        Check(form, "Sales", "ws01.contoso.com", "ws03.contoso.com")
        Press(form, "Button1")
        ' OrderBy on StartsWith("ws") puts false before true and is stable. The header and the
        ' srv02 row therefore keep their dialog order, followed by the two ws rows. ws01 fails
        ' because the data file already registers it.
        Dim seen = Press(form, "Import", "OK")
        Assert.Equal({"The following list shows the results of the import to the WSUS Server",
                      "srv02.contoso.com | Servers | Added successfully",
                      "ws01.contoso.com | Workstations | Failed: The computer ws01.contoso.com is already registered.",
                      "ws03.contoso.com | Workstations | Added successfully"}, seen.Single().Split(CChar(vbLf)).OrderBy(Function(l) l.StartsWith("ws")))
        ' ToDictionary throws on a duplicate computer name. CStr of a missing Groups attribute
        ' gives Nothing.
        Dim computers = XDocument.Load(DataFile(dir)).Root.Elements("Computer").ToDictionary(Function(c) c.Attribute("Name").Value, Function(c) CStr(c.Attribute("Groups")))
        ' srv02 must carry the same group id as the Servers approvals in the data file. ws03 must
        ' carry the Workstations group's id.
        Assert.Equal("9e000000-0000-4000-8000-000000000003", computers("srv02.contoso.com"))
        Assert.Equal("9e000000-0000-4000-8000-000000000001", computers("ws03.contoso.com"))
        ' A successful import clears the staged list.
        Assert.Empty(List(form, "WUSComputersListView").Items)
        form.Close()
    End Sub

    <Fact>
    Public Sub AFailure_ShowsTheErrorDialogWithItsDetailsPanel()
        Dim panel As New List(Of Boolean)
        ' details(button) builds an answer that records whether the details panel is visible and
        ' then clicks the button. Clicking "Details >>" or "Details <<" leaves the same dialog
        ' open, so later ticks handle it again: hidden, then shown, then hidden before "OK" closes
        ' it. That sequence gives {False, True, False}.
        Dim details As Func(Of String, Action(Of Form)) = Function(button) Sub(dialog)
                                                                                panel.Add(Desktop.Find(Of GroupBox)(dialog, "DetailsGroupBox").Visible)
                                                                                DialogAnswerer.Click(dialog, button)
                                                                            End Sub
        Dim form = Desktop.Open(Of ADImporter.MainForm)(NewFolder())
        ' Sales is expanded while the server is still up, so its Laptops child is already loaded.
        Dim sales As TreeNode = Node(Tree(form, "DSTreeView").Nodes(0).Nodes, "Sales")
        sales.Expand()
        ' The Finally block starts the server again even if an assertion fails, because later
        ' "Hosts" tests share it.
        Directory.Order("stop")
        Try
            Using dialogs As New DialogAnswerer(details("Details >>"), details("Details <<"), details("OK"), "OK")
                Check(form, "Servers")
                Assert.Equal(3, dialogs.Seen.Count)
                ' The three entries are the one error dialog handled three times, so they collapse
                ' to a single distinct message.
                Assert.NotEmpty(dialogs.Seen.Distinct().Single())
                ' Expanding Laptops reaches the stopped server and opens a fourth dialog, which
                ' the plain "OK" answers without recording the panel.
                sales.Nodes(0).Expand()
                Assert.Equal(4, dialogs.Seen.Count)
            End Using
        Finally
            Directory.Order("start")
        End Try
        ' The failed expand leaves the tree laying out the nodes that a later expand brings.
        sales.Collapse()
        sales.Expand()
        Assert.True(sales.Nodes(0).IsVisible)
        form.Close()
        Assert.Equal({False, True, False}, panel)
    End Sub
End Class
