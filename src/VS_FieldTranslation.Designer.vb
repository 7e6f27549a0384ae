<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VS_FieldTranslation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(VS_FieldTranslation))
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As DataGridViewCellStyle = New DataGridViewCellStyle()
        DataGridViewTranslations = New DataGridView()
        TargetField = New DataGridViewTextBoxColumn()
        SourceField_Expr = New DataGridViewTextBoxColumn()
        VTK1 = New DataGridViewTextBoxColumn()
        VTK2 = New DataGridViewTextBoxColumn()
        VTK3 = New DataGridViewTextBoxColumn()
        VTK4 = New DataGridViewTextBoxColumn()
        AdvancedOption = New DataGridViewComboBoxColumn()
        PostFilter = New DataGridViewTextBoxColumn()
        Documentation = New DataGridViewButtonColumn()
        MENU_TranslationContext = New ContextMenuStrip(components)
        ZoomToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        MENU_TranslationSourceViewFields = New ToolStripMenuItem()
        MENU_TranslationConstants = New ToolStripMenuItem()
        SQLExamplesToolStripMenuItem = New ToolStripMenuItem()
        Menu_Main = New MenuStrip()
        TranslationsToolStripMenuItem = New ToolStripMenuItem()
        UniqueValuesOnlyToolStripMenuItem = New ToolStripMenuItem()
        GroupingToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        ToolStripMenuItem1 = New ToolStripMenuItem()
        NoAutomaticTranslationToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator7 = New ToolStripSeparator()
        AutomaticSimpleMatchupToolStripMenuItem = New ToolStripMenuItem()
        AutomaticSampleValueRecordToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator4 = New ToolStripSeparator()
        MENU_SHOWSQL = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripMenuItem()
        ReportsToolStripMenuItem = New ToolStripMenuItem()
        MENU_Preview_all_data = New ToolStripMenuItem()
        ToolStripSeparator8 = New ToolStripSeparator()
        SourceDataJoinViewToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator6 = New ToolStripSeparator()
        FindDuplicatesToolStripMenuItem = New ToolStripMenuItem()
        MENU_TRANSLATIONS_Preview = New ToolStripMenuItem()
        StatusStrip1 = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        StatusLockButton = New ToolStripSplitButton()
        TabControl_tablefilter = New TabControl()
        TabPageTranslation = New TabPage()
        TabPageFilters = New TabPage()
        TableLayoutPanel2 = New TableLayoutPanel()
        DataGridViewSourceView = New DataGridView()
        TextBox_TableFilter = New TextBox()
        Label1 = New Label()
        TabPageDocumentation = New TabPage()
        TextBox_Documentation = New TextBox()
        MENU_SourceViewFiltersContext = New ContextMenuStrip(components)
        ZoomToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        MENU_SourceViewFilterFields = New ToolStripMenuItem()
        MENU_SourceViewFilterConstants = New ToolStripMenuItem()
        FilterExamplesToolStripMenuItem = New ToolStripMenuItem()
        DataGridViewTextBoxColumn1 = New DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn2 = New DataGridViewTextBoxColumn()
        AdditionalJoin = New DataGridViewTextBoxColumn()
        CType(DataGridViewTranslations, ComponentModel.ISupportInitialize).BeginInit()
        MENU_TranslationContext.SuspendLayout()
        Menu_Main.SuspendLayout()
        StatusStrip1.SuspendLayout()
        TabControl_tablefilter.SuspendLayout()
        TabPageTranslation.SuspendLayout()
        TabPageFilters.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        CType(DataGridViewSourceView, ComponentModel.ISupportInitialize).BeginInit()
        TabPageDocumentation.SuspendLayout()
        MENU_SourceViewFiltersContext.SuspendLayout()
        SuspendLayout()
        ' 
        ' DataGridViewTranslations
        ' 
        DataGridViewTranslations.AllowUserToAddRows = False
        DataGridViewTranslations.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = Color.WhiteSmoke
        DataGridViewCellStyle1.Font = New Font("Microsoft Sans Serif", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle1.WrapMode = DataGridViewTriState.True
        DataGridViewTranslations.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        DataGridViewTranslations.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewTranslations.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        DataGridViewTranslations.BackgroundColor = SystemColors.Control
        DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = SystemColors.Control
        DataGridViewCellStyle2.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle2.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = DataGridViewTriState.True
        DataGridViewTranslations.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        DataGridViewTranslations.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewTranslations.Columns.AddRange(New DataGridViewColumn() {TargetField, SourceField_Expr, VTK1, VTK2, VTK3, VTK4, AdvancedOption, PostFilter, Documentation})
        DataGridViewCellStyle7.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = SystemColors.Window
        DataGridViewCellStyle7.Font = New Font("Microsoft Sans Serif", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle7.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle7.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = DataGridViewTriState.True
        DataGridViewTranslations.DefaultCellStyle = DataGridViewCellStyle7
        DataGridViewTranslations.Dock = DockStyle.Fill
        DataGridViewTranslations.Location = New Point(4, 6)
        DataGridViewTranslations.Margin = New Padding(4, 6, 4, 6)
        DataGridViewTranslations.Name = "DataGridViewTranslations"
        DataGridViewCellStyle8.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = SystemColors.Control
        DataGridViewCellStyle8.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle8.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = DataGridViewTriState.True
        DataGridViewTranslations.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        DataGridViewTranslations.RowHeadersWidth = 62
        DataGridViewTranslations.Size = New Size(2196, 1285)
        DataGridViewTranslations.TabIndex = 12
        ' 
        ' TargetField
        ' 
        TargetField.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        TargetField.DataPropertyName = "TargetField"
        TargetField.DividerWidth = 2
        TargetField.Frozen = True
        TargetField.HeaderText = "Target Field"
        TargetField.MinimumWidth = 100
        TargetField.Name = "TargetField"
        TargetField.ReadOnly = True
        TargetField.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' SourceField_Expr
        ' 
        SourceField_Expr.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        SourceField_Expr.DataPropertyName = "SourceField_Expr"
        DataGridViewCellStyle9.WrapMode = DataGridViewTriState.True
        SourceField_Expr.DefaultCellStyle = DataGridViewCellStyle9
        SourceField_Expr.HeaderText = "Source Field or Expression"
        SourceField_Expr.MinimumWidth = 100
        SourceField_Expr.Name = "SourceField_Expr"
        SourceField_Expr.Resizable = DataGridViewTriState.True
        SourceField_Expr.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' VTK1
        ' 
        VTK1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        VTK1.DataPropertyName = "VTK1"
        VTK1.HeaderText = "Translation Key 1"
        VTK1.MinimumWidth = 50
        VTK1.Name = "VTK1"
        VTK1.Resizable = DataGridViewTriState.True
        VTK1.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' VTK2
        ' 
        VTK2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        VTK2.DataPropertyName = "VTK2"
        VTK2.HeaderText = "Translation Key 2"
        VTK2.MinimumWidth = 50
        VTK2.Name = "VTK2"
        VTK2.Resizable = DataGridViewTriState.True
        VTK2.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' VTK3
        ' 
        VTK3.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        VTK3.DataPropertyName = "VTK3"
        VTK3.HeaderText = "Translation Key 3"
        VTK3.MinimumWidth = 50
        VTK3.Name = "VTK3"
        VTK3.Resizable = DataGridViewTriState.True
        VTK3.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' VTK4
        ' 
        VTK4.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        VTK4.DataPropertyName = "VTK4"
        VTK4.HeaderText = "Translation Key 4"
        VTK4.MinimumWidth = 50
        VTK4.Name = "VTK4"
        VTK4.Resizable = DataGridViewTriState.True
        VTK4.SortMode = DataGridViewColumnSortMode.NotSortable
        ' 
        ' AdvancedOption
        ' 
        AdvancedOption.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        AdvancedOption.DataPropertyName = "AdvancedOption"
        AdvancedOption.FillWeight = 20F
        AdvancedOption.HeaderText = "Grouping"
        AdvancedOption.Items.AddRange(New Object() {"", "Sum", "Count", "Avg", "Min", "Max", "Group By", "Expression       "})
        AdvancedOption.MinimumWidth = 20
        AdvancedOption.Name = "AdvancedOption"
        ' 
        ' PostFilter
        ' 
        PostFilter.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        PostFilter.DataPropertyName = "PostFilter"
        PostFilter.FillWeight = 50F
        PostFilter.HeaderText = "Result Filter"
        PostFilter.MinimumWidth = 40
        PostFilter.Name = "PostFilter"
        ' 
        ' Documentation
        ' 
        Documentation.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Documentation.HeaderText = "Doc"
        Documentation.MinimumWidth = 8
        Documentation.Name = "Documentation"
        Documentation.Resizable = DataGridViewTriState.False
        Documentation.Text = "Doc"
        Documentation.Width = 33
        ' 
        ' MENU_TranslationContext
        ' 
        MENU_TranslationContext.ImageScalingSize = New Size(24, 24)
        MENU_TranslationContext.Items.AddRange(New ToolStripItem() {ZoomToolStripMenuItem, ToolStripSeparator2, MENU_TranslationSourceViewFields, MENU_TranslationConstants, SQLExamplesToolStripMenuItem})
        MENU_TranslationContext.Name = "MENU_SourceField_Expr"
        MENU_TranslationContext.Size = New Size(204, 98)
        MENU_TranslationContext.Text = "SourceField Expressions"
        ' 
        ' ZoomToolStripMenuItem
        ' 
        ZoomToolStripMenuItem.Name = "ZoomToolStripMenuItem"
        ZoomToolStripMenuItem.Size = New Size(203, 22)
        ZoomToolStripMenuItem.Text = "Zoom translation"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(200, 6)
        ' 
        ' MENU_TranslationSourceViewFields
        ' 
        MENU_TranslationSourceViewFields.Name = "MENU_TranslationSourceViewFields"
        MENU_TranslationSourceViewFields.Size = New Size(203, 22)
        MENU_TranslationSourceViewFields.Text = "Source Fields"
        ' 
        ' MENU_TranslationConstants
        ' 
        MENU_TranslationConstants.Name = "MENU_TranslationConstants"
        MENU_TranslationConstants.Size = New Size(203, 22)
        MENU_TranslationConstants.Text = "Scriplets and Parameters"
        ' 
        ' SQLExamplesToolStripMenuItem
        ' 
        SQLExamplesToolStripMenuItem.Name = "SQLExamplesToolStripMenuItem"
        SQLExamplesToolStripMenuItem.Size = New Size(203, 22)
        SQLExamplesToolStripMenuItem.Text = "SQL Examples"
        ' 
        ' Menu_Main
        ' 
        Menu_Main.ImageScalingSize = New Size(24, 24)
        Menu_Main.Items.AddRange(New ToolStripItem() {TranslationsToolStripMenuItem, ReportsToolStripMenuItem, MENU_TRANSLATIONS_Preview})
        Menu_Main.Location = New Point(0, 0)
        Menu_Main.Name = "Menu_Main"
        Menu_Main.Padding = New Padding(7, 2, 0, 2)
        Menu_Main.Size = New Size(2212, 47)
        Menu_Main.TabIndex = 14
        Menu_Main.Text = "Translation"
        ' 
        ' TranslationsToolStripMenuItem
        ' 
        TranslationsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {UniqueValuesOnlyToolStripMenuItem, GroupingToolStripMenuItem, ToolStripSeparator1, ToolStripMenuItem1, ToolStripSeparator4, MENU_SHOWSQL, ToolStripMenuItem2})
        TranslationsToolStripMenuItem.Image = My.Resources.SDResources.Translation
        TranslationsToolStripMenuItem.Name = "TranslationsToolStripMenuItem"
        TranslationsToolStripMenuItem.Size = New Size(122, 43)
        TranslationsToolStripMenuItem.Text = "Translation Settings"
        TranslationsToolStripMenuItem.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' UniqueValuesOnlyToolStripMenuItem
        ' 
        UniqueValuesOnlyToolStripMenuItem.CheckOnClick = True
        UniqueValuesOnlyToolStripMenuItem.Name = "UniqueValuesOnlyToolStripMenuItem"
        UniqueValuesOnlyToolStripMenuItem.Size = New Size(214, 22)
        UniqueValuesOnlyToolStripMenuItem.Text = "Return Unique Values Only"
        ' 
        ' GroupingToolStripMenuItem
        ' 
        GroupingToolStripMenuItem.CheckOnClick = True
        GroupingToolStripMenuItem.Name = "GroupingToolStripMenuItem"
        GroupingToolStripMenuItem.Size = New Size(214, 22)
        GroupingToolStripMenuItem.Text = "Enable Grouping"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(211, 6)
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {NoAutomaticTranslationToolStripMenuItem, ToolStripSeparator7, AutomaticSimpleMatchupToolStripMenuItem, AutomaticSampleValueRecordToolStripMenuItem})
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(214, 22)
        ToolStripMenuItem1.Text = "Dynamic Translations"
        ' 
        ' NoAutomaticTranslationToolStripMenuItem
        ' 
        NoAutomaticTranslationToolStripMenuItem.Name = "NoAutomaticTranslationToolStripMenuItem"
        NoAutomaticTranslationToolStripMenuItem.Size = New Size(246, 22)
        NoAutomaticTranslationToolStripMenuItem.Text = "No Dynamic Translation"
        ' 
        ' ToolStripSeparator7
        ' 
        ToolStripSeparator7.Name = "ToolStripSeparator7"
        ToolStripSeparator7.Size = New Size(243, 6)
        ' 
        ' AutomaticSimpleMatchupToolStripMenuItem
        ' 
        AutomaticSimpleMatchupToolStripMenuItem.Name = "AutomaticSimpleMatchupToolStripMenuItem"
        AutomaticSimpleMatchupToolStripMenuItem.Size = New Size(246, 22)
        AutomaticSimpleMatchupToolStripMenuItem.Text = "Simple Matchup"
        ' 
        ' AutomaticSampleValueRecordToolStripMenuItem
        ' 
        AutomaticSampleValueRecordToolStripMenuItem.Name = "AutomaticSampleValueRecordToolStripMenuItem"
        AutomaticSampleValueRecordToolStripMenuItem.Size = New Size(246, 22)
        AutomaticSampleValueRecordToolStripMenuItem.Text = "Sample Value for Each Field Only"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New Size(211, 6)
        ' 
        ' MENU_SHOWSQL
        ' 
        MENU_SHOWSQL.Name = "MENU_SHOWSQL"
        MENU_SHOWSQL.Size = New Size(214, 22)
        MENU_SHOWSQL.Text = "Show SQL statement"
        ' 
        ' ToolStripMenuItem2
        ' 
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(214, 22)
        ToolStripMenuItem2.Text = "Show Joins"
        ' 
        ' ReportsToolStripMenuItem
        ' 
        ReportsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {MENU_Preview_all_data, ToolStripSeparator8, SourceDataJoinViewToolStripMenuItem, ToolStripSeparator6, FindDuplicatesToolStripMenuItem})
        ReportsToolStripMenuItem.Image = My.Resources.SDResources.Translation
        ReportsToolStripMenuItem.Name = "ReportsToolStripMenuItem"
        ReportsToolStripMenuItem.Size = New Size(89, 43)
        ReportsToolStripMenuItem.Text = "Data Analysis"
        ReportsToolStripMenuItem.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' MENU_Preview_all_data
        ' 
        MENU_Preview_all_data.Name = "MENU_Preview_all_data"
        MENU_Preview_all_data.Size = New Size(313, 22)
        MENU_Preview_all_data.Text = "Preview All Translated Data"
        ' 
        ' ToolStripSeparator8
        ' 
        ToolStripSeparator8.Name = "ToolStripSeparator8"
        ToolStripSeparator8.Size = New Size(310, 6)
        ' 
        ' SourceDataJoinViewToolStripMenuItem
        ' 
        SourceDataJoinViewToolStripMenuItem.Name = "SourceDataJoinViewToolStripMenuItem"
        SourceDataJoinViewToolStripMenuItem.Size = New Size(313, 22)
        SourceDataJoinViewToolStripMenuItem.Text = "View Joined Source Data"
        ' 
        ' ToolStripSeparator6
        ' 
        ToolStripSeparator6.Name = "ToolStripSeparator6"
        ToolStripSeparator6.Size = New Size(310, 6)
        ' 
        ' FindDuplicatesToolStripMenuItem
        ' 
        FindDuplicatesToolStripMenuItem.Name = "FindDuplicatesToolStripMenuItem"
        FindDuplicatesToolStripMenuItem.Size = New Size(313, 22)
        FindDuplicatesToolStripMenuItem.Text = "Preview duplicates based on TargetTable keys"
        ' 
        ' MENU_TRANSLATIONS_Preview
        ' 
        MENU_TRANSLATIONS_Preview.Alignment = ToolStripItemAlignment.Right
        MENU_TRANSLATIONS_Preview.Image = My.Resources.SDResources.Translation
        MENU_TRANSLATIONS_Preview.Name = "MENU_TRANSLATIONS_Preview"
        MENU_TRANSLATIONS_Preview.Size = New Size(177, 43)
        MENU_TRANSLATIONS_Preview.Text = "Test Translation (Sample only)"
        MENU_TRANSLATIONS_Preview.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(24, 24)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabel, StatusLockButton})
        StatusStrip1.Location = New Point(0, 1372)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Padding = New Padding(2, 0, 23, 0)
        StatusStrip1.Size = New Size(2212, 30)
        StatusStrip1.TabIndex = 15
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(120, 25)
        StatusLabel.Text = "ToolStripStatusLabel1"
        StatusLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' StatusLockButton
        ' 
        StatusLockButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), Image)
        StatusLockButton.ImageTransparentColor = Color.Magenta
        StatusLockButton.Name = "StatusLockButton"
        StatusLockButton.Size = New Size(40, 28)
        StatusLockButton.Text = "ToolStripSplitButton1"
        ' 
        ' TabControl_tablefilter
        ' 
        TabControl_tablefilter.Controls.Add(TabPageTranslation)
        TabControl_tablefilter.Controls.Add(TabPageFilters)
        TabControl_tablefilter.Controls.Add(TabPageDocumentation)
        TabControl_tablefilter.Dock = DockStyle.Fill
        TabControl_tablefilter.Location = New Point(0, 47)
        TabControl_tablefilter.Margin = New Padding(4, 6, 4, 6)
        TabControl_tablefilter.Name = "TabControl_tablefilter"
        TabControl_tablefilter.SelectedIndex = 0
        TabControl_tablefilter.Size = New Size(2212, 1325)
        TabControl_tablefilter.TabIndex = 16
        ' 
        ' TabPageTranslation
        ' 
        TabPageTranslation.Controls.Add(DataGridViewTranslations)
        TabPageTranslation.Location = New Point(4, 24)
        TabPageTranslation.Margin = New Padding(4, 6, 4, 6)
        TabPageTranslation.Name = "TabPageTranslation"
        TabPageTranslation.Padding = New Padding(4, 6, 4, 6)
        TabPageTranslation.Size = New Size(2204, 1297)
        TabPageTranslation.TabIndex = 0
        TabPageTranslation.Text = "Translations"
        TabPageTranslation.UseVisualStyleBackColor = True
        ' 
        ' TabPageFilters
        ' 
        TabPageFilters.Controls.Add(TableLayoutPanel2)
        TabPageFilters.Location = New Point(4, 24)
        TabPageFilters.Margin = New Padding(4, 6, 4, 6)
        TabPageFilters.Name = "TabPageFilters"
        TabPageFilters.Padding = New Padding(4, 6, 4, 6)
        TabPageFilters.Size = New Size(2204, 1297)
        TabPageFilters.TabIndex = 2
        TabPageFilters.Text = "Source Table Filters"
        TabPageFilters.UseVisualStyleBackColor = True
        ' 
        ' TableLayoutPanel2
        ' 
        TableLayoutPanel2.ColumnCount = 2
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 6F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 94F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel2.Controls.Add(DataGridViewSourceView, 0, 0)
        TableLayoutPanel2.Controls.Add(TextBox_TableFilter, 1, 1)
        TableLayoutPanel2.Controls.Add(Label1, 0, 1)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(4, 6)
        TableLayoutPanel2.Margin = New Padding(3, 4, 3, 4)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 2
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 83.53057F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 16.46943F))
        TableLayoutPanel2.Size = New Size(2196, 1285)
        TableLayoutPanel2.TabIndex = 15
        ' 
        ' DataGridViewSourceView
        ' 
        DataGridViewSourceView.AllowUserToAddRows = False
        DataGridViewSourceView.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.WrapMode = DataGridViewTriState.True
        DataGridViewSourceView.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        DataGridViewSourceView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewSourceView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        DataGridViewSourceView.BackgroundColor = SystemColors.Control
        DataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = SystemColors.Control
        DataGridViewCellStyle4.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle4.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = DataGridViewTriState.True
        DataGridViewSourceView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        DataGridViewSourceView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewSourceView.Columns.AddRange(New DataGridViewColumn() {DataGridViewTextBoxColumn1, DataGridViewTextBoxColumn2, AdditionalJoin})
        TableLayoutPanel2.SetColumnSpan(DataGridViewSourceView, 2)
        DataGridViewCellStyle5.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = SystemColors.Window
        DataGridViewCellStyle5.Font = New Font("Microsoft Sans Serif", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle5.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = DataGridViewTriState.True
        DataGridViewSourceView.DefaultCellStyle = DataGridViewCellStyle5
        DataGridViewSourceView.Dock = DockStyle.Fill
        DataGridViewSourceView.Location = New Point(4, 6)
        DataGridViewSourceView.Margin = New Padding(4, 6, 4, 6)
        DataGridViewSourceView.Name = "DataGridViewSourceView"
        DataGridViewCellStyle6.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = SystemColors.Control
        DataGridViewCellStyle6.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle6.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = DataGridViewTriState.True
        DataGridViewSourceView.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        DataGridViewSourceView.RowHeadersWidth = 62
        DataGridViewSourceView.RowTemplate.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        DataGridViewSourceView.Size = New Size(2188, 1061)
        DataGridViewSourceView.TabIndex = 14
        ' 
        ' TextBox_TableFilter
        ' 
        TextBox_TableFilter.CausesValidation = False
        TextBox_TableFilter.Dock = DockStyle.Fill
        TextBox_TableFilter.Location = New Point(134, 1077)
        TextBox_TableFilter.Margin = New Padding(3, 4, 3, 4)
        TextBox_TableFilter.Multiline = True
        TextBox_TableFilter.Name = "TextBox_TableFilter"
        SetPlaceholderText(TextBox_TableFilter, "Enter Extra Filter Conditions here if necessary")
        TextBox_TableFilter.ScrollBars = ScrollBars.Both
        TextBox_TableFilter.Size = New Size(2059, 204)
        TextBox_TableFilter.TabIndex = 15
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Dock = DockStyle.Fill
        Label1.Location = New Point(3, 1073)
        Label1.Name = "Label1"
        Label1.Size = New Size(125, 212)
        Label1.TabIndex = 16
        Label1.Text = "Extra conditions"
        Label1.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' TabPageDocumentation
        ' 
        TabPageDocumentation.Controls.Add(TextBox_Documentation)
        TabPageDocumentation.Location = New Point(4, 24)
        TabPageDocumentation.Margin = New Padding(3, 4, 3, 4)
        TabPageDocumentation.Name = "TabPageDocumentation"
        TabPageDocumentation.Padding = New Padding(3, 4, 3, 4)
        TabPageDocumentation.Size = New Size(2204, 1297)
        TabPageDocumentation.TabIndex = 3
        TabPageDocumentation.Text = "Documentation"
        TabPageDocumentation.UseVisualStyleBackColor = True
        ' 
        ' TextBox_Documentation
        ' 
        TextBox_Documentation.CausesValidation = False
        TextBox_Documentation.Dock = DockStyle.Fill
        TextBox_Documentation.Location = New Point(3, 4)
        TextBox_Documentation.Margin = New Padding(3, 4, 3, 4)
        TextBox_Documentation.Multiline = True
        TextBox_Documentation.Name = "TextBox_Documentation"
        TextBox_Documentation.Size = New Size(2198, 1289)
        TextBox_Documentation.TabIndex = 3
        TextBox_Documentation.Visible = False
        ' 
        ' MENU_SourceViewFiltersContext
        ' 
        MENU_SourceViewFiltersContext.ImageScalingSize = New Size(24, 24)
        MENU_SourceViewFiltersContext.Items.AddRange(New ToolStripItem() {ZoomToolStripMenuItem1, ToolStripSeparator3, MENU_SourceViewFilterFields, MENU_SourceViewFilterConstants, FilterExamplesToolStripMenuItem})
        MENU_SourceViewFiltersContext.Name = "MENU_SourceField_Expr"
        MENU_SourceViewFiltersContext.Size = New Size(204, 98)
        MENU_SourceViewFiltersContext.Text = "SourceField Expressions"
        ' 
        ' ZoomToolStripMenuItem1
        ' 
        ZoomToolStripMenuItem1.Name = "ZoomToolStripMenuItem1"
        ZoomToolStripMenuItem1.Size = New Size(203, 22)
        ZoomToolStripMenuItem1.Text = "Zoom Filter"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(200, 6)
        ' 
        ' MENU_SourceViewFilterFields
        ' 
        MENU_SourceViewFilterFields.Name = "MENU_SourceViewFilterFields"
        MENU_SourceViewFilterFields.Size = New Size(203, 22)
        MENU_SourceViewFilterFields.Text = "SourceView Fields"
        ' 
        ' MENU_SourceViewFilterConstants
        ' 
        MENU_SourceViewFilterConstants.Name = "MENU_SourceViewFilterConstants"
        MENU_SourceViewFilterConstants.Size = New Size(203, 22)
        MENU_SourceViewFilterConstants.Text = "Scriplets and Parameters"
        ' 
        ' FilterExamplesToolStripMenuItem
        ' 
        FilterExamplesToolStripMenuItem.Name = "FilterExamplesToolStripMenuItem"
        FilterExamplesToolStripMenuItem.Size = New Size(203, 22)
        FilterExamplesToolStripMenuItem.Text = "Filter Examples"
        ' 
        ' DataGridViewTextBoxColumn1
        ' 
        DataGridViewTextBoxColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        DataGridViewTextBoxColumn1.DataPropertyName = "FieldName"
        DataGridViewCellStyle10.WrapMode = DataGridViewTriState.True
        DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle10
        DataGridViewTextBoxColumn1.DividerWidth = 2
        DataGridViewTextBoxColumn1.Frozen = True
        DataGridViewTextBoxColumn1.HeaderText = "Source Field"
        DataGridViewTextBoxColumn1.MinimumWidth = 300
        DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        DataGridViewTextBoxColumn1.ReadOnly = True
        DataGridViewTextBoxColumn1.ToolTipText = "Source Field to Filter"
        DataGridViewTextBoxColumn1.Width = 300
        ' 
        ' DataGridViewTextBoxColumn2
        ' 
        DataGridViewTextBoxColumn2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        DataGridViewTextBoxColumn2.DataPropertyName = "Filter"
        DataGridViewCellStyle11.WrapMode = DataGridViewTriState.True
        DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle11
        DataGridViewTextBoxColumn2.HeaderText = "Filter"
        DataGridViewTextBoxColumn2.MinimumWidth = 100
        DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        DataGridViewTextBoxColumn2.Resizable = DataGridViewTriState.True
        ' 
        ' AdditionalJoin
        ' 
        AdditionalJoin.DataPropertyName = "Joinname"
        AdditionalJoin.HeaderText = "Joins"
        AdditionalJoin.MinimumWidth = 8
        AdditionalJoin.Name = "AdditionalJoin"
        ' 
        ' VS_FieldTranslation
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        AutoSize = True
        ClientSize = New Size(2212, 1402)
        Controls.Add(TabControl_tablefilter)
        Controls.Add(Menu_Main)
        Controls.Add(StatusStrip1)
        MainMenuStrip = Menu_Main
        Margin = New Padding(4, 6, 4, 6)
        MinimizeBox = False
        Name = "VS_FieldTranslation"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Field Translations"
        CType(DataGridViewTranslations, ComponentModel.ISupportInitialize).EndInit()
        MENU_TranslationContext.ResumeLayout(False)
        Menu_Main.ResumeLayout(False)
        Menu_Main.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        TabControl_tablefilter.ResumeLayout(False)
        TabPageTranslation.ResumeLayout(False)
        TabPageFilters.ResumeLayout(False)
        TableLayoutPanel2.ResumeLayout(False)
        TableLayoutPanel2.PerformLayout()
        CType(DataGridViewSourceView, ComponentModel.ISupportInitialize).EndInit()
        TabPageDocumentation.ResumeLayout(False)
        TabPageDocumentation.PerformLayout()
        MENU_SourceViewFiltersContext.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents DataGridViewTranslations As DataGridView
    Friend WithEvents MENU_TranslationContext As ContextMenuStrip
    Friend WithEvents Menu_Main As MenuStrip
    Friend WithEvents TranslationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_TranslationSourceViewFields As ToolStripMenuItem
    Friend WithEvents MENU_TranslationConstants As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents TabControl_tablefilter As TabControl
    Friend WithEvents TabPageTranslation As TabPage
    Friend WithEvents TabPageFilters As TabPage
    Friend WithEvents ReportsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UniqueValuesOnlyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GroupingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents MENU_SourceViewFiltersContext As ContextMenuStrip
    Friend WithEvents MENU_SourceViewFilterConstants As ToolStripMenuItem
    Friend WithEvents MENU_SourceViewFilterFields As ToolStripMenuItem
    Friend WithEvents DataGridViewSourceView As DataGridView
    Friend WithEvents ZoomToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZoomToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents SQLExamplesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FilterExamplesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TabPageDocumentation As TabPage
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents MENU_SHOWSQL As ToolStripMenuItem
    Friend WithEvents MENU_Preview_all_data As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents FindDuplicatesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AutomaticSimpleMatchupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutomaticSampleValueRecordToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NoAutomaticTranslationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents SourceDataJoinViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents TextBox_Documentation As TextBox
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents TextBox_TableFilter As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents MENU_TRANSLATIONS_Preview As ToolStripMenuItem
    Friend WithEvents TargetField As DataGridViewTextBoxColumn
    Friend WithEvents SourceField_Expr As DataGridViewTextBoxColumn
    Friend WithEvents VTK1 As DataGridViewTextBoxColumn
    Friend WithEvents VTK2 As DataGridViewTextBoxColumn
    Friend WithEvents VTK3 As DataGridViewTextBoxColumn
    Friend WithEvents VTK4 As DataGridViewTextBoxColumn
    Friend WithEvents AdvancedOption As DataGridViewComboBoxColumn
    Friend WithEvents PostFilter As DataGridViewTextBoxColumn
    Friend WithEvents Documentation As DataGridViewButtonColumn
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents AdditionalJoin As DataGridViewTextBoxColumn
End Class
