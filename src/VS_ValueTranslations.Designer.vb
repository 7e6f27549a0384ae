<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VS_ValueTranslations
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
        Dim dataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.DataGridViewValueTranslations = New DataGridView()
        Me.TK1 = New DataGridViewTextBoxColumn()
        Me.TK2 = New DataGridViewTextBoxColumn()
        Me.TK3 = New DataGridViewTextBoxColumn()
        Me.TK4 = New DataGridViewTextBoxColumn()
        Me.VALUE = New DataGridViewTextBoxColumn()
        Me.MenuStrip1 = New MenuStrip()
        Me.ValueTranslationsToolStripMenuItem = New ToolStripMenuItem()
        Me.RetrieveToolStripMenuItem = New ToolStripMenuItem()
        Me.RemoveDuplicatesToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.PasteFromClipboardToolStripMenuItem = New ToolStripMenuItem()
        CType(Me.DataGridViewValueTranslations, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' DataGridViewValueTranslations
        ' 
        Me.DataGridViewValueTranslations.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewValueTranslations.Columns.AddRange(New DataGridViewColumn() {Me.TK1, Me.TK2, Me.TK3, Me.TK4, Me.VALUE})
        Me.DataGridViewValueTranslations.Dock = DockStyle.Fill
        Me.DataGridViewValueTranslations.Location = New Point(0, 33)
        Me.DataGridViewValueTranslations.Margin = New Padding(4, 6, 4, 6)
        Me.DataGridViewValueTranslations.Name = "DataGridViewValueTranslations"
        Me.DataGridViewValueTranslations.RowHeadersWidth = 62
        Me.DataGridViewValueTranslations.Size = New Size(1558, 721)
        Me.DataGridViewValueTranslations.TabIndex = 0
        ' 
        ' TK1
        ' 
        Me.TK1.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TK1.DataPropertyName = "TK1"
        Me.TK1.Frozen = True
        Me.TK1.HeaderText = "TranslationKey1"
        Me.TK1.MinimumWidth = 8
        Me.TK1.Name = "TK1"
        Me.TK1.Width = 170
        ' 
        ' TK2
        ' 
        Me.TK2.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TK2.DataPropertyName = "TK2"
        Me.TK2.Frozen = True
        Me.TK2.HeaderText = "TranslationKey2"
        Me.TK2.MinimumWidth = 8
        Me.TK2.Name = "TK2"
        Me.TK2.Visible = False
        Me.TK2.Width = 150
        ' 
        ' TK3
        ' 
        Me.TK3.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TK3.DataPropertyName = "TK3"
        Me.TK3.Frozen = True
        Me.TK3.HeaderText = "TranslationKey3"
        Me.TK3.MinimumWidth = 8
        Me.TK3.Name = "TK3"
        Me.TK3.Visible = False
        Me.TK3.Width = 150
        ' 
        ' TK4
        ' 
        Me.TK4.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TK4.DataPropertyName = "TK4"
        Me.TK4.Frozen = True
        Me.TK4.HeaderText = "TranslationKey4"
        Me.TK4.MinimumWidth = 8
        Me.TK4.Name = "TK4"
        Me.TK4.Visible = False
        Me.TK4.Width = 150
        ' 
        ' VALUE
        ' 
        Me.VALUE.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.VALUE.DataPropertyName = "VALUE"
        dataGridViewCellStyle1.BackColor = Color.FromArgb(CByte(192), CByte(255), CByte(255))
        Me.VALUE.DefaultCellStyle = dataGridViewCellStyle1
        Me.VALUE.Frozen = True
        Me.VALUE.HeaderText = "Value"
        Me.VALUE.MinimumWidth = 8
        Me.VALUE.Name = "VALUE"
        Me.VALUE.Width = 90
        ' 
        ' MenuStrip1
        ' 
        Me.MenuStrip1.ImageScalingSize = New Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New ToolStripItem() {Me.ValueTranslationsToolStripMenuItem})
        Me.MenuStrip1.Location = New Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New Padding(7, 2, 0, 2)
        Me.MenuStrip1.Size = New Size(1558, 33)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        ' 
        ' ValueTranslationsToolStripMenuItem
        ' 
        Me.ValueTranslationsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.RetrieveToolStripMenuItem, Me.RemoveDuplicatesToolStripMenuItem, Me.ToolStripSeparator1, Me.PasteFromClipboardToolStripMenuItem})
        Me.ValueTranslationsToolStripMenuItem.Name = "ValueTranslationsToolStripMenuItem"
        Me.ValueTranslationsToolStripMenuItem.Size = New Size(167, 29)
        Me.ValueTranslationsToolStripMenuItem.Text = "Value Translations"
        ' 
        ' RetrieveToolStripMenuItem
        ' 
        Me.RetrieveToolStripMenuItem.Name = "RetrieveToolStripMenuItem"
        Me.RetrieveToolStripMenuItem.Size = New Size(339, 34)
        Me.RetrieveToolStripMenuItem.Text = "Get all Combinations"
        ' 
        ' RemoveDuplicatesToolStripMenuItem
        ' 
        Me.RemoveDuplicatesToolStripMenuItem.Name = "RemoveDuplicatesToolStripMenuItem"
        Me.RemoveDuplicatesToolStripMenuItem.Size = New Size(339, 34)
        Me.RemoveDuplicatesToolStripMenuItem.Text = "Remove Duplicates and Sort"
        ' 
        ' ToolStripSeparator1
        ' 
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New Size(336, 6)
        ' 
        ' PasteFromClipboardToolStripMenuItem
        ' 
        Me.PasteFromClipboardToolStripMenuItem.Name = "PasteFromClipboardToolStripMenuItem"
        Me.PasteFromClipboardToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl-V"
        Me.PasteFromClipboardToolStripMenuItem.Size = New Size(339, 34)
        Me.PasteFromClipboardToolStripMenuItem.Text = "Paste from Clipboard"
        ' 
        ' VS_ValueTranslations
        ' 
        Me.AutoScaleDimensions = New SizeF(96F, 96F)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.ClientSize = New Size(1558, 754)
        Me.Controls.Add(Me.DataGridViewValueTranslations)
        Me.Controls.Add(Me.MenuStrip1)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New Padding(4, 6, 4, 6)
        Me.MinimizeBox = False
        Me.Name = "VS_ValueTranslations"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "VS_ValueTranslations"
        CType(Me.DataGridViewValueTranslations, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents DataGridViewValueTranslations As DataGridView
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ValueTranslationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RetrieveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PasteFromClipboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveDuplicatesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents TK1 As DataGridViewTextBoxColumn
    Friend WithEvents TK2 As DataGridViewTextBoxColumn
    Friend WithEvents TK3 As DataGridViewTextBoxColumn
    Friend WithEvents TK4 As DataGridViewTextBoxColumn
    Friend WithEvents VALUE As DataGridViewTextBoxColumn
End Class
