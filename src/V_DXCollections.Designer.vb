Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class V_DXCollections
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(V_DXCollections))
        MENU_DXObjects = New ContextMenuStrip(components)
        MENU_Edit = New ToolStripMenuItem()
        MENU_DELETE = New ToolStripMenuItem()
        MENU_CLONE = New ToolStripMenuItem()
        RenameToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        ToolStripMenuItemWhereUsed = New ToolStripMenuItem()
        DatabaseofConnectionToolStripMenuItem = New ToolStripMenuItem()
        CreateDatabaseToolStripMenuItem = New ToolStripMenuItem()
        DeleteDatabaseToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        ImportDatabaseToolStripMenuItem = New ToolStripMenuItem()
        ExportDatabaseToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        ItemStatusToolStripMenuItem = New ToolStripMenuItem()
        ListViewDXObjects = New ListView()
        ObjName = New ColumnHeader()
        TypeGroup = New ColumnHeader()
        TypeName = New ColumnHeader()
        ImageListDXitems = New ImageList(components)
        ToolTip1 = New ToolTip(components)
        MenuStrip1 = New MenuStrip()
        ScriptObjectToolStripMenuItem = New ToolStripMenuItem()
        AddToolStripMenuItem = New ToolStripMenuItem()
        DeleteUnusedToolStripMenuItem = New ToolStripMenuItem()
        ViewToolStripMenuItem = New ToolStripMenuItem()
        AllObjectsToolStripMenuItem = New ToolStripMenuItem()
        ConnectionsToolStripMenuItem = New ToolStripMenuItem()
        TablesToolStripMenuItem = New ToolStripMenuItem()
        StepsToolStripMenuItem = New ToolStripMenuItem()
        ViewToolStripMenuItem1 = New ToolStripMenuItem()
        DetailToolStripMenuItem = New ToolStripMenuItem()
        TilesToolStripMenuItem = New ToolStripMenuItem()
        LargeIconToolStripMenuItem = New ToolStripMenuItem()
        EditInputParametersToolStripMenuItem = New ToolStripMenuItem()
        MENU_DXObjects.SuspendLayout()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' MENU_DXObjects
        ' 
        MENU_DXObjects.Items.AddRange(New ToolStripItem() {MENU_Edit, EditInputParametersToolStripMenuItem, MENU_DELETE, MENU_CLONE, RenameToolStripMenuItem, ToolStripSeparator2, ToolStripMenuItemWhereUsed, DatabaseofConnectionToolStripMenuItem, ToolStripSeparator1, ItemStatusToolStripMenuItem})
        MENU_DXObjects.Name = "ContextMenuStripDXConnections"
        MENU_DXObjects.Size = New Size(202, 214)
        ' 
        ' MENU_Edit
        ' 
        MENU_Edit.Name = "MENU_Edit"
        MENU_Edit.Size = New Size(201, 22)
        MENU_Edit.Text = "Edit"
        ' 
        ' MENU_DELETE
        ' 
        MENU_DELETE.Name = "MENU_DELETE"
        MENU_DELETE.Size = New Size(201, 22)
        MENU_DELETE.Text = "Delete"
        ' 
        ' MENU_CLONE
        ' 
        MENU_CLONE.Name = "MENU_CLONE"
        MENU_CLONE.Size = New Size(201, 22)
        MENU_CLONE.Text = "Clone"
        ' 
        ' RenameToolStripMenuItem
        ' 
        RenameToolStripMenuItem.Name = "RenameToolStripMenuItem"
        RenameToolStripMenuItem.Size = New Size(201, 22)
        RenameToolStripMenuItem.Text = "Rename"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(198, 6)
        ' 
        ' ToolStripMenuItemWhereUsed
        ' 
        ToolStripMenuItemWhereUsed.Name = "ToolStripMenuItemWhereUsed"
        ToolStripMenuItemWhereUsed.Size = New Size(201, 22)
        ToolStripMenuItemWhereUsed.Text = "Where Used"
        ' 
        ' DatabaseofConnectionToolStripMenuItem
        ' 
        DatabaseofConnectionToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {CreateDatabaseToolStripMenuItem, DeleteDatabaseToolStripMenuItem, ToolStripSeparator3, ImportDatabaseToolStripMenuItem, ExportDatabaseToolStripMenuItem})
        DatabaseofConnectionToolStripMenuItem.Name = "DatabaseofConnectionToolStripMenuItem"
        DatabaseofConnectionToolStripMenuItem.Size = New Size(201, 22)
        DatabaseofConnectionToolStripMenuItem.Text = "Database of Connection"
        ' 
        ' CreateDatabaseToolStripMenuItem
        ' 
        CreateDatabaseToolStripMenuItem.Name = "CreateDatabaseToolStripMenuItem"
        CreateDatabaseToolStripMenuItem.Size = New Size(110, 22)
        CreateDatabaseToolStripMenuItem.Text = "Create"
        ' 
        ' DeleteDatabaseToolStripMenuItem
        ' 
        DeleteDatabaseToolStripMenuItem.Name = "DeleteDatabaseToolStripMenuItem"
        DeleteDatabaseToolStripMenuItem.Size = New Size(110, 22)
        DeleteDatabaseToolStripMenuItem.Text = "Delete"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(107, 6)
        ' 
        ' ImportDatabaseToolStripMenuItem
        ' 
        ImportDatabaseToolStripMenuItem.Name = "ImportDatabaseToolStripMenuItem"
        ImportDatabaseToolStripMenuItem.Size = New Size(110, 22)
        ImportDatabaseToolStripMenuItem.Text = "Import"
        ' 
        ' ExportDatabaseToolStripMenuItem
        ' 
        ExportDatabaseToolStripMenuItem.Name = "ExportDatabaseToolStripMenuItem"
        ExportDatabaseToolStripMenuItem.Size = New Size(110, 22)
        ExportDatabaseToolStripMenuItem.Text = "Export"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(198, 6)
        ' 
        ' ItemStatusToolStripMenuItem
        ' 
        ItemStatusToolStripMenuItem.Name = "ItemStatusToolStripMenuItem"
        ItemStatusToolStripMenuItem.Size = New Size(201, 22)
        ItemStatusToolStripMenuItem.Text = "Item Status"
        ' 
        ' ListViewDXObjects
        ' 
        ListViewDXObjects.Activation = ItemActivation.OneClick
        ListViewDXObjects.Columns.AddRange(New ColumnHeader() {ObjName, TypeGroup, TypeName})
        ListViewDXObjects.ContextMenuStrip = MENU_DXObjects
        ListViewDXObjects.Dock = DockStyle.Fill
        ListViewDXObjects.Font = New Drawing.Font("Segoe UI", 12F, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CByte(0))
        ListViewDXObjects.FullRowSelect = True
        ListViewDXObjects.GridLines = True
        ListViewDXObjects.HoverSelection = True
        ListViewDXObjects.LargeImageList = ImageListDXitems
        ListViewDXObjects.Location = New Drawing.Point(0, 24)
        ListViewDXObjects.Margin = New Padding(0)
        ListViewDXObjects.MultiSelect = False
        ListViewDXObjects.Name = "ListViewDXObjects"
        ListViewDXObjects.ShowGroups = False
        ListViewDXObjects.Size = New Drawing.Size(1633, 735)
        ListViewDXObjects.SmallImageList = ImageListDXitems
        ListViewDXObjects.TabIndex = 7
        ListViewDXObjects.UseCompatibleStateImageBehavior = False
        ListViewDXObjects.View = View.Details
        ' 
        ' ObjName
        ' 
        ObjName.Text = "Name"
        ' 
        ' TypeGroup
        ' 
        TypeGroup.Text = "Category"
        ' 
        ' TypeName
        ' 
        TypeName.Text = "Type"
        ' 
        ' ImageListDXitems
        ' 
        ImageListDXitems.ColorDepth = ColorDepth.Depth32Bit
        ImageListDXitems.ImageSize = New Drawing.Size(32, 32)
        ImageListDXitems.TransparentColor = Drawing.Color.Transparent
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {ScriptObjectToolStripMenuItem, ViewToolStripMenuItem, ViewToolStripMenuItem1})
        MenuStrip1.Location = New Drawing.Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Drawing.Size(1633, 24)
        MenuStrip1.TabIndex = 8
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' ScriptObjectToolStripMenuItem
        ' 
        ScriptObjectToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {AddToolStripMenuItem, DeleteUnusedToolStripMenuItem})
        ScriptObjectToolStripMenuItem.Name = "ScriptObjectToolStripMenuItem"
        ScriptObjectToolStripMenuItem.Size = New Size(92, 20)
        ScriptObjectToolStripMenuItem.Text = "Script Objects"
        ' 
        ' AddToolStripMenuItem
        ' 
        AddToolStripMenuItem.Name = "AddToolStripMenuItem"
        AddToolStripMenuItem.Size = New Size(150, 22)
        AddToolStripMenuItem.Text = "Add New"
        ' 
        ' DeleteUnusedToolStripMenuItem
        ' 
        DeleteUnusedToolStripMenuItem.Enabled = False
        DeleteUnusedToolStripMenuItem.Name = "DeleteUnusedToolStripMenuItem"
        DeleteUnusedToolStripMenuItem.Size = New Size(150, 22)
        DeleteUnusedToolStripMenuItem.Text = "Delete Unused"
        DeleteUnusedToolStripMenuItem.Visible = False
        ' 
        ' ViewToolStripMenuItem
        ' 
        ViewToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {AllObjectsToolStripMenuItem, ConnectionsToolStripMenuItem, TablesToolStripMenuItem, StepsToolStripMenuItem})
        ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        ViewToolStripMenuItem.Size = New Size(83, 20)
        ViewToolStripMenuItem.Text = "Object Filter"
        ViewToolStripMenuItem.Visible = False
        ' 
        ' AllObjectsToolStripMenuItem
        ' 
        AllObjectsToolStripMenuItem.Name = "AllObjectsToolStripMenuItem"
        AllObjectsToolStripMenuItem.Size = New Size(141, 22)
        AllObjectsToolStripMenuItem.Text = "All Objects"
        ' 
        ' ConnectionsToolStripMenuItem
        ' 
        ConnectionsToolStripMenuItem.Name = "ConnectionsToolStripMenuItem"
        ConnectionsToolStripMenuItem.Size = New Size(141, 22)
        ConnectionsToolStripMenuItem.Text = "Connections"
        ' 
        ' TablesToolStripMenuItem
        ' 
        TablesToolStripMenuItem.Name = "TablesToolStripMenuItem"
        TablesToolStripMenuItem.Size = New Size(141, 22)
        TablesToolStripMenuItem.Text = "Tables"
        ' 
        ' StepsToolStripMenuItem
        ' 
        StepsToolStripMenuItem.Name = "StepsToolStripMenuItem"
        StepsToolStripMenuItem.Size = New Size(141, 22)
        StepsToolStripMenuItem.Text = "Steps"
        ' 
        ' ViewToolStripMenuItem1
        ' 
        ViewToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {DetailToolStripMenuItem, TilesToolStripMenuItem, LargeIconToolStripMenuItem})
        ViewToolStripMenuItem1.Name = "ViewToolStripMenuItem1"
        ViewToolStripMenuItem1.Size = New Size(44, 20)
        ViewToolStripMenuItem1.Text = "View"
        ' 
        ' DetailToolStripMenuItem
        ' 
        DetailToolStripMenuItem.Name = "DetailToolStripMenuItem"
        DetailToolStripMenuItem.Size = New Size(126, 22)
        DetailToolStripMenuItem.Text = "Detail"
        ' 
        ' TilesToolStripMenuItem
        ' 
        TilesToolStripMenuItem.Name = "TilesToolStripMenuItem"
        TilesToolStripMenuItem.Size = New Size(126, 22)
        TilesToolStripMenuItem.Text = "Tiles"
        TilesToolStripMenuItem.Visible = False
        ' 
        ' LargeIconToolStripMenuItem
        ' 
        LargeIconToolStripMenuItem.Name = "LargeIconToolStripMenuItem"
        LargeIconToolStripMenuItem.Size = New Size(126, 22)
        LargeIconToolStripMenuItem.Text = "LargeIcon"
        ' 
        ' EditInputParametersToolStripMenuItem
        ' 
        EditInputParametersToolStripMenuItem.Name = "EditInputParametersToolStripMenuItem"
        EditInputParametersToolStripMenuItem.Size = New Size(201, 22)
        EditInputParametersToolStripMenuItem.Text = "Edit Input Parameters"
        ' 
        ' V_DXCollections
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(1633, 759)
        Controls.Add(ListViewDXObjects)
        Controls.Add(MenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Drawing.Icon)
        MainMenuStrip = MenuStrip1
        Margin = New Padding(0)
        MinimizeBox = False
        Name = "V_DXCollections"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "DX Project"
        MENU_DXObjects.ResumeLayout(False)
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents MENU_DXObjects As ContextMenuStrip
    Friend WithEvents MENU_Edit As ToolStripMenuItem
    Friend WithEvents MENU_DELETE As ToolStripMenuItem
    Friend WithEvents RenameToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListViewDXObjects As ListView
    Friend WithEvents ImageListDXitems As ImageList
    Friend WithEvents DatabaseofConnectionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CreateDatabaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteDatabaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ItemStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ImportDatabaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExportDatabaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents MENU_CLONE As ToolStripMenuItem
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ScriptObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteUnusedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConnectionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TablesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StepsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TypeGroup As ColumnHeader
    Friend WithEvents TypeName As ColumnHeader
    Friend WithEvents ObjName As ColumnHeader
    Friend WithEvents ViewToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents DetailToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TilesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LargeIconToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemWhereUsed As ToolStripMenuItem
    Friend WithEvents EditInputParametersToolStripMenuItem As ToolStripMenuItem
End Class
