Imports System.DirectoryServices
Imports System.Text
Imports Microsoft.UpdateServices.Administration
Imports ActiveDs

''' <summary>
''' Main window. The upper half browses directory OUs and their computers. The lower half holds
''' update-server target groups, each node tagged with a TargetGroupMembers that keeps the computers
''' waiting to be registered in that group.
''' </summary>
Public Class MainForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Declarations
    Dim RootOUnode As New TreeNode("OUs")
    Dim Server As IUpdateServer
    Dim WusServerGroupsandMembers As New Collection

    ''' <summary>
    ''' Adds only groups whose name is not yet a root node, so existing nodes keep their Tag and
    ''' pending computers. Server must already be set by GetWUSTargetGroups.
    ''' </summary>
    Public Sub RefreshWUSTargetGroups()
        Dim RootTargetGroupNode As TreeNode
        Dim FoundTreeNode As Boolean

        Try
            WUSTreeView.BeginUpdate()
            'Check for Windows Update Services Target groups
            FoundTreeNode = False
            For Each TargetGroup As IComputerTargetGroup In Server.GetComputerTargetGroups
                If TargetGroup.Id.Equals(ComputerTargetGroupId.AllComputers) Then
                    'ignore all computers node
                    FoundTreeNode = True
                Else
                    ' Matching is by display name only; the flag is reset after each group so one
                    ' match does not hide the next group.
                    For Each RootTargetGroupNode In WUSTreeView.Nodes
                        If RootTargetGroupNode.Text = TargetGroup.Name Then
                            FoundTreeNode = True
                        End If
                    Next
                End If
                'Check if we need to create a new node in the WSUS Target Group treeview
                If FoundTreeNode = False Then
                    'Add new WUS target group node
                    Dim TargetGroupNode As New TreeNode()
                    With TargetGroupNode
                        .Text = TargetGroup.Name
                        ' Import and the add button cast every root node's Tag to
                        ' TargetGroupMembers, so each group node must carry one.
                        .Tag = New TargetGroupMembers()
                        .Tag.TargetGroup = TargetGroup
                    End With
                    WUSTreeView.Nodes.Add(TargetGroupNode)
                End If
                'Reset the flag
                FoundTreeNode = False
            Next
            WUSTreeView.EndUpdate()
        Catch ex As Exception
            WUSTreeView.EndUpdate()
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds every group with no duplicate check, so it suits only the first load. Later reloads go
    ''' through RefreshWUSTargetGroups.
    ''' </summary>
    Public Sub GetWUSTargetGroups()
        Dim localWUSAdmin As AdminProxy
        Dim TargetGroupNode As TreeNode
        Try
            WUSTreeView.BeginUpdate()
            localWUSAdmin = New AdminProxy
            ' The parameterless overload connects to the update server on this machine; every
            ' other handler uses Server, which stays Nothing until this line succeeds.
            Server = AdminProxy.GetUpdateServer
            'Inintialize WSUS Target Groups
            For Each TargetGroup As IComputerTargetGroup In Server.GetComputerTargetGroups
                If TargetGroup.Id.Equals(ComputerTargetGroupId.AllComputers) Then
                    'ignore all computers node
                Else
                    'Add new Windows Update Services Node
                    TargetGroupNode = New TreeNode()
                    With TargetGroupNode
                        .Text = TargetGroup.Name
                        .Tag = New TargetGroupMembers()
                        .Tag.TargetGroup = TargetGroup
                    End With
                    WUSTreeView.Nodes.Add(TargetGroupNode)
                End If
            Next
            WUSTreeView.EndUpdate()
        Catch ex As Exception
            WUSTreeView.EndUpdate()
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the first-level OUs and the canonical root name are read from the designer's
    ''' search root before any tree handler reassigns DirectorySearcher.SearchRoot.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ADObj As DirectoryEntry
        Dim OUnode As TreeNode
        Dim Trans As NameTranslate
        Dim CN As String

        Try
            'Initialize AD Tree
            DSTreeView.Nodes.Add(RootOUnode)

            'Initial search for parent OU's            
            DirectorySearcher.Filter = "(OU=*)"
            ' One level only; deeper OUs are loaded on demand in BeforeExpand.
            DirectorySearcher.SearchScope = SearchScope.OneLevel
            Dim OUSearchResults As SearchResult
            For Each OUSearchResults In DirectorySearcher.FindAll
                'Create an ADSI of the object
                ADObj = OUSearchResults.GetDirectoryEntry
                'Retrieve the common name (i.e. OU)
                If ADObj.Name.StartsWith("OU=") Then
                    ' Strips the three-character prefix, e.g. "OU=Sales" becomes "Sales".
                    CN = ADObj.Name.Substring(3)
                Else
                    CN = ADObj.Name
                End If
                'Create a tree node using the common name
                OUnode = New TreeNode()
                With OUnode
                    .Text = CN
                    ' The tag holds the entry so BeforeExpand and AfterSelect can search under it.
                    ' The dummy child added next gives the node an expand button before its
                    ' children exist.
                    .Tag = ADObj
                End With

                'Add a dummy node to the aded node
                OUnode.Nodes.Add("Dummy Node")
                'Add the new node to the root OU node
                RootOUnode.Nodes.Add(OUnode)
            Next

            'Convert distinguished name to canonical name
            Trans = New NameTranslateClass
            Trans.Init(3, "")
            Trans.Set(1, Mid(DirectorySearcher.SearchRoot.Path, 8))
            RootOUnode.Text = Trans.Get(2)
            'Cleanup AD naming translation
            Trans = Nothing

            'Initialize Windows Update Services Target Group
            GetWUSTargetGroups()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the checked directory computers into the selected target group. The copy's second
    ''' column, which held the operating system, is overwritten with the OU name to match the "Souce
    ''' OU" column of the lower list.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            'Check that we have an active WSUS Target Group
            If Me.WUSTreeView.SelectedNode Is Nothing = True Then
                ' Later steps read SelectedNode.Tag, so nothing runs without a selected group.
                MessageBox.Show("Please select a WSUS Target Group")
                Exit Sub
            End If
            'Get new instance of the results form
            Dim ResultsForm As New ResultsForm


            'Loop through AD Computer Objects
            For Each ADComputerItem As ListViewItem In Me.DSComputersListView.Items
                'We have a checked computer
                If ADComputerItem.Checked Then
                    For Each GroupNode As TreeNode In WUSTreeView.Nodes
                        If GroupNode Is WUSTreeView.SelectedNode Then
                            'skip the node already selected
                        Else
                            'Removes the computer if it exists in another target group
                            Dim TargetNodeMembers As TargetGroupMembers = GroupNode.Tag
                            'The group holds clones, so the computer is found by its name
                            Dim StagedItem As ListViewItem = TargetNodeMembers.Computers.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(Staged) Staged.Text = ADComputerItem.Text)
                            'Check if the computer exists in this group
                            If StagedItem IsNot Nothing Then
                                'Remove the computer from the collection
                                TargetNodeMembers.Computers.Items.Remove(StagedItem)
                                Dim ListViewItem As New ListViewItem
                                With ListViewItem
                                    .Text = ADComputerItem.Text
                                    ' Second column is the destination group, third names the
                                    ' group it left.
                                    .SubItems.Add(WUSTreeView.SelectedNode.Tag.TargetGroup.Name)
                                    .SubItems.Add("Computer was removed from " + TargetNodeMembers.TargetGroup.Name)
                                End With

                                ' A failed add is swallowed so one report row cannot stop the
                                ' move.
                                Try
                                    'Report if the computer was removed from another group
                                    ResultsForm.ResultsListView.Items.Add(ListViewItem)
                                Catch
                                    'Error if the added item is already in the results listview
                                End Try
                            End If
                        End If
                    Next

                    'Retrieve the selected computer including all properties - its advised that they are cloned rather than passed as reference
                    Dim _CheckedADComputerItem As ListViewItem = ADComputerItem.Clone

                    'Set the new source OU
                    _CheckedADComputerItem.SubItems(1).Text = Me.DSTreeView.SelectedNode.Text

                    'Add the AD computer object to the WSUS computer listview with the correct OU set
                    WUSComputersListView.Items.Add(_CheckedADComputerItem)

                    'Add this object to the _WUSTargetGroupComputers collection (makes moving it back to the listview hassle free - just add it back to the collection)
                    WUSTreeView.SelectedNode.Tag.Computers.Items.Add(_CheckedADComputerItem.Clone)

                End If
            Next

            'Check if we have a list of computers which were moved from a target group
            If ResultsForm.ResultsListView.Items.Count > 0 Then
                ' The dialog appears only when at least one computer changed group.
                ResultsForm.ResultsLabel.Text = "The following computers existed in another target group and were moved."
                ResultsForm.ShowDialog()
            End If

            'Deselect all checked items in AD listview
            For Each item As ListViewItem In Me.DSComputersListView.Items
                ' Unchecking keeps the next click from adding the same computers again.
                item.Checked = False
            Next

        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every expand clears the node and queries the directory again, so children are always rebuilt
    ''' from scratch.
    ''' </summary>
    Private Sub DSTreeView_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles DSTreeView.BeforeExpand
        Dim ADObj As DirectoryEntry
        Dim CN As String
        Dim OUnode As TreeNode
        Try
            If e.Action = TreeViewAction.Expand Then
                If e.Node Is RootOUnode Then
                    ' The root's children are already loaded in MainForm_Load and its Tag is not a
                    ' directory entry.
                    Exit Sub
                End If
                e.Node.Nodes.Add("Searching...")
                DSTreeView.BeginUpdate()

                ' Removes the dummy or placeholder child and any earlier results before the new
                ' search.
                e.Node.Nodes.Clear()
                DirectorySearcher.SearchRoot = e.Node.Tag
                DirectorySearcher.Filter = "(OU=*)"
                DirectorySearcher.SearchScope = SearchScope.OneLevel
                Dim OUSearchResults As SearchResult
                Dim OUResults As SearchResultCollection = DirectorySearcher.FindAll
                For Each OUSearchResults In OUResults
                    'Create an ADSI of the object
                    ADObj = OUSearchResults.GetDirectoryEntry
                    If ADObj.Name.StartsWith("OU=") Then
                        CN = ADObj.Name.Substring(3)
                    Else
                        CN = ADObj.Name
                    End If
                    OUnode = New TreeNode()
                    ' Each child gets a placeholder so it shows an expand button; an OU with no
                    ' sub-OUs just ends up empty when expanded.
                    OUnode.Nodes.Add("Searching...")
                    With OUnode
                        .Text = CN
                        .Tag = ADObj
                    End With
                    e.Node.Nodes.Add(OUnode)
                Next
                OUResults.Dispose()
            End If
            DSTreeView.EndUpdate()
        Catch ex As Exception
            DSTreeView.EndUpdate()
            ReportError(ex)
        End Try
    End Sub

    Private Sub DSTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles DSTreeView.AfterSelect
        Dim ADObj As DirectoryEntry
        Dim DNS As String
        Dim _ADComputerItem As ListViewItem
        Dim _OperatingSystem As String
        Dim _OperatingSystemVersion As String
        Dim SearchResult As SearchResult
        Dim Attribute As String
        Try
            If e.Action <> TreeViewAction.Expand Then
                _ADComputerItem = New ListViewItem
                DNS = "Unknown"
                _OperatingSystem = "Unknown"
                _OperatingSystemVersion = "Unknown"

                DSComputersListView.Items.Clear()
                ' A checkbox-free placeholder row is forced to paint because the search below
                ' blocks the UI thread.
                DSComputersListView.CheckBoxes = False
                _ADComputerItem.Text = "Searching for computers..."
                DSComputersListView.Items.Add(_ADComputerItem)
                DSComputersListView.Refresh()

                DSComputersListView.BeginUpdate()
                DSComputersListView.Items.Clear()
                DSComputersListView.CheckBoxes = True

                DirectorySearcher.SearchRoot = DSTreeView.SelectedNode.Tag
                DirectorySearcher.Filter = "(objectClass=computer)"
                DirectorySearcher.SearchScope = SearchScope.OneLevel
                Dim ComputerResults As SearchResultCollection = DirectorySearcher.FindAll
                For Each SearchResult In ComputerResults
                    'Reset the values for this computer
                    DNS = "Unknown"
                    _OperatingSystem = "Unknown"
                    _OperatingSystemVersion = "Unknown"
                    'Create an ADSI object of the resulting object
                    ADObj = SearchResult.GetDirectoryEntry
                    ' Only attributes present on the entry are listed; absent ones stay "Unknown",
                    ' and values that fail conversion are skipped.
                    For Each Attribute In ADObj.Properties.PropertyNames
                        Try
                            Select Case Attribute
                                Case "operatingSystem"
                                    _OperatingSystem = CStr(ADObj.Properties.Item(Attribute)(0))
                                Case "operatingSystemVersion"
                                    _OperatingSystemVersion = CStr(ADObj.Properties.Item(Attribute)(0))
                                Case "dNSHostName"
                                    DNS = CStr(ADObj.Properties.Item(Attribute)(0))
                            End Select
                        Catch
                        End Try
                    Next

                    'Clear object and assign required properties
                    _ADComputerItem = New ListViewItem
                    With _ADComputerItem
                        ' Import registers each computer by this text.
                        .Text = DNS
                        .Tag = ADObj
                        'Column details - condense down to one list items
                        .SubItems.Add(_OperatingSystem) 'Operating System
                        .SubItems.Add(_OperatingSystemVersion) 'OS Version
                    End With
                    ' Only these two exact strings get the server icon; any other value, including
                    ' "Unknown", falls to Case Else.
                    Select Case _OperatingSystem
                        Case "Windows Server 2003"
                            'Set image to server icon
                            _ADComputerItem.ImageIndex = 3
                        Case "Windows 2000 Server"
                            'Set image to server icon
                            _ADComputerItem.ImageIndex = 3
                        Case Else
                            'Set image to computer icon
                            _ADComputerItem.ImageIndex = 2
                    End Select

                    DSComputersListView.Items.Add(_ADComputerItem)

                Next
                ComputerResults.Dispose()
            End If
            DSComputersListView.EndUpdate()
        Catch ex As Exception
            DSComputersListView.EndUpdate()
            ReportError(ex)
        End Try
    End Sub

    Private Sub DSComputersListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DSComputersListView.DoubleClick
        Try
            Dim ADObj As DirectoryEntry
            Dim AttributeName As String

            Dim ComputerDetails As New StringBuilder
            ' Throws when nothing is selected; the outer handler reports it.
            ADObj = DSComputersListView.SelectedItems.Item(0).Tag

            'Iterate through the item properties
            For Each AttributeName In ADObj.Properties.PropertyNames
                'Attempt to extract the attrbute value
                Try
                    ' Only the first value of a multi-valued attribute is shown. Values that
                    ' cannot convert to text get the fallback line.
                    ComputerDetails.Append(AttributeName & ": " & CStr(ADObj.Properties.Item(AttributeName)(0)) & vbCrLf)
                Catch
                    ComputerDetails.Append(AttributeName & ": " & "No text representation" & vbCrLf)
                End Try
            Next

            'Show the results
            MessageBox.Show(ComputerDetails.ToString)

        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private Sub WUSTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles WUSTreeView.AfterSelect
        Dim ListViewItem As ListViewItem
        Try
            WUSComputersListView.Items.Clear()
            For Each ListViewItem In e.Node.Tag.Computers.Items
                If WUSComputersListView.Items.Contains(ListViewItem) = True Then
                    Continue For
                Else
                    ' A clone is added because the original stays in the group's collection.
                    WUSComputersListView.Items.Add(ListViewItem.Clone)
                End If

            Next
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers every pending computer in every group, one at a time on the UI thread, then
    ''' empties all pending lists.
    ''' </summary>
    Private Sub Import_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Import.Click
        Dim FoundWSUSComputer As Boolean
        Dim WUSComputerCount As Integer

        Dim NewWusComputer As IComputerTarget

        Try
            FoundWSUSComputer = True
            Dim ResultsForm As New ResultsForm
            Dim ProgressWindow As New ProgressForm
            'Determine how many WUS computer objects we have
            For Each WUSTreeNode As TreeNode In WUSTreeView.Nodes
                'Cast the target group to an object
                Dim WUSNodeMember As TargetGroupMembers = WUSTreeNode.Tag
                'Add item count to the total
                WUSComputerCount += WUSNodeMember.Computers.Items.Count
            Next

            ProgressWindow.ProgressBar.Minimum = 0
            ' With no pending computers the maximum is 0, the loops do nothing and an empty result
            ' list is shown.
            ProgressWindow.ProgressBar.Maximum = WUSComputerCount
            ProgressWindow.ProgressLabel.Text = "Registering " + WUSComputerCount.ToString + " computers."
            'Show the form so we can track our activities
            ProgressWindow.Show()
            ProgressWindow.Refresh()

            'Iterate through each group and add the computers
            For Each NodeGroup As TreeNode In WUSTreeView.Nodes
                Dim WUSNodeMember As TargetGroupMembers = NodeGroup.Tag

                'Retrieve the computers under that node
                For Each WUSComputer As ListViewItem In WUSNodeMember.Computers.Items
                    Dim ResultsListViewItem As ListViewItem
                    Dim OutputString As String
                    Try
                        ' Failures from either call are caught per computer so the rest continue.
                        ' If registration succeeds and the group add fails, the row still reads
                        ' "Failed".
                        NewWusComputer = Server.RegisterComputer(WUSComputer.Text)
                        'Add computer to target group server
                        WUSNodeMember.TargetGroup.AddComputerTarget(NewWusComputer)
                        OutputString = "Added successfully"
                    Catch ex As Exception
                        OutputString = "Failed: " & ex.Message
                    End Try
                    'Assign output to listview
                    ResultsListViewItem = New ListViewItem
                    With ResultsListViewItem
                        .Text = WUSComputer.Text
                        .SubItems.Add(WUSNodeMember.TargetGroup.Name)
                        .SubItems.Add(OutputString)
                    End With
                    'Add the item to the listview
                    ResultsForm.ResultsListView.Items.Add(ResultsListViewItem)
                    'Increment the progress bar
                    ProgressWindow.ProgressBar.Increment(1)
                    ' Forced repaint, since no messages are pumped during the loop.
                    ProgressWindow.Refresh()
                Next

                'Clear any items in the helper collection
                WUSNodeMember.Computers.Clear()
            Next

            'Clear the WUS listview
            Me.WUSComputersListView.Items.Clear()
            'Close the progress window
            ProgressWindow.Close()
            'Show the outcomes
            ResultsForm.ResultsLabel.Text = "The following list shows the results of the import to the WSUS Server"
            ResultsForm.ShowDialog()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every handler routes its exceptions here; the modal dialog blocks until dismissed.
    ''' </summary>
    Public Sub ReportError(ByVal ex As Exception)
        Dim ErrorForm As New ErrorForm
        ErrorForm.exDetails = ex
        ErrorForm.ShowDialog()
    End Sub


    Private Sub NewGroupButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewGroupButton.Click
        Dim NewGroupForm As New frmAddGroup
        NewGroupForm.Server = Server
        NewGroupForm.OwnerForm = Me
        NewGroupForm.ShowDialog()
        ' Refresh rather than a full reload, so existing group nodes and their pending computers
        ' survive.
        RefreshWUSTargetGroups()
    End Sub
End Class
