Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MainForm))

        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.DirectoryEntry = New System.DirectoryServices.DirectoryEntry
        Me.DirectorySearcher = New System.DirectoryServices.DirectorySearcher
        Me.Button1 = New System.Windows.Forms.Button
        Me.DSComputersListView = New System.Windows.Forms.ListView
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.DSTreeView = New System.Windows.Forms.TreeView
        Me.WUSTreeView = New System.Windows.Forms.TreeView
        Me.WUSComputersListView = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.Import = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Label2 = New System.Windows.Forms.Label
        Me.NewGroupButton = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList
        '
        Me.ImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Button1.Location = New System.Drawing.Point(596, 244)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(236, 23)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Add Computers to WSUS Target Group"
        '
        'DSComputersListView
        '
        Me.DSComputersListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DSComputersListView.CheckBoxes = True
        Me.DSComputersListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.ColumnHeader2, Me.ColumnHeader4})
        Me.DSComputersListView.FullRowSelect = True
        Me.DSComputersListView.Location = New System.Drawing.Point(268, 20)
        Me.DSComputersListView.Name = "DSComputersListView"
        Me.DSComputersListView.Size = New System.Drawing.Size(568, 220)
        Me.DSComputersListView.SmallImageList = Me.ImageList
        Me.DSComputersListView.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.DSComputersListView.TabIndex = 3
        Me.DSComputersListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "DNS Name"
        Me.ColumnHeader3.Width = 300
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Operating System"
        Me.ColumnHeader2.Width = 150
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "OS Version"
        Me.ColumnHeader4.Width = 90
        '
        'DSTreeView
        '
        Me.DSTreeView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DSTreeView.ImageList = Me.ImageList
        Me.DSTreeView.Location = New System.Drawing.Point(5, 20)
        Me.DSTreeView.Name = "DSTreeView"
        Me.DSTreeView.SelectedImageIndex = 1
        Me.DSTreeView.Size = New System.Drawing.Size(259, 220)
        Me.DSTreeView.Sorted = True
        Me.DSTreeView.TabIndex = 2
        '
        'WUSTreeView
        '
        Me.WUSTreeView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WUSTreeView.ImageList = Me.ImageList
        Me.WUSTreeView.Location = New System.Drawing.Point(5, 296)
        Me.WUSTreeView.Name = "WUSTreeView"
        Me.WUSTreeView.SelectedImageIndex = 1
        Me.WUSTreeView.Size = New System.Drawing.Size(259, 220)
        Me.WUSTreeView.Sorted = True
        Me.WUSTreeView.TabIndex = 6
        '
        'WUSComputersListView
        '
        Me.WUSComputersListView.AllowDrop = True
        Me.WUSComputersListView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WUSComputersListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader5})
        Me.WUSComputersListView.FullRowSelect = True
        Me.WUSComputersListView.LargeImageList = Me.ImageList
        Me.WUSComputersListView.Location = New System.Drawing.Point(268, 296)
        Me.WUSComputersListView.Name = "WUSComputersListView"
        Me.WUSComputersListView.Size = New System.Drawing.Size(564, 220)
        Me.WUSComputersListView.SmallImageList = Me.ImageList
        Me.WUSComputersListView.TabIndex = 5
        Me.WUSComputersListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Computer Name"
        Me.ColumnHeader1.Width = 300
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Souce OU"
        Me.ColumnHeader5.Width = 200
        '
        'Import
        '
        Me.Import.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Import.Image = CType(resources.GetObject("Import.Image"), System.Drawing.Image)
        Me.Import.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Import.Location = New System.Drawing.Point(648, 520)
        Me.Import.Name = "Import"
        Me.Import.Size = New System.Drawing.Size(184, 23)
        Me.Import.TabIndex = 8
        Me.Import.Text = "Import Computers to WSUS"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(836, 16)
        Me.Panel1.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.Label1.Location = New System.Drawing.Point(5, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Active Directory"
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Location = New System.Drawing.Point(0, 276)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(836, 16)
        Me.Panel2.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.Label2.Location = New System.Drawing.Point(5, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(111, 15)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "WSUS Server"
        '
        'NewGroupButton
        '
        Me.NewGroupButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NewGroupButton.Image = CType(resources.GetObject("NewGroupButton.Image"), System.Drawing.Image)
        Me.NewGroupButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.NewGroupButton.Location = New System.Drawing.Point(484, 520)
        Me.NewGroupButton.Name = "NewGroupButton"
        Me.NewGroupButton.Size = New System.Drawing.Size(156, 23)
        Me.NewGroupButton.TabIndex = 11
        Me.NewGroupButton.Text = "Create WSUS Group"
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(836, 549)
        Me.Controls.Add(Me.NewGroupButton)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Import)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.DSComputersListView)
        Me.Controls.Add(Me.DSTreeView)
        Me.Controls.Add(Me.WUSTreeView)
        Me.Controls.Add(Me.WUSComputersListView)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.Text = "WUS AD Importer"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DirectoryEntry As System.DirectoryServices.DirectoryEntry
    Friend WithEvents DirectorySearcher As System.DirectoryServices.DirectorySearcher
    Friend WithEvents ImageList As System.Windows.Forms.ImageList
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents DSTreeView As System.Windows.Forms.TreeView
    Friend WithEvents DSComputersListView As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents WUSComputersListView As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Import As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents NewGroupButton As System.Windows.Forms.Button
    Public WithEvents WUSTreeView As System.Windows.Forms.TreeView
End Class
