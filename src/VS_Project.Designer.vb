<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VS_Project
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_Project))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStripProject = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.ComboBox_ScriptType = New System.Windows.Forms.ComboBox()
        Me.Label_scripttype = New System.Windows.Forms.Label()
        Me.miniToolStrip = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonProject = New System.Windows.Forms.ToolStripLabel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label_VersionLocal = New System.Windows.Forms.Label()
        Me.Label_ProcessProperties = New System.Windows.Forms.Label()
        Me.RichTextBoxDocumentation = New System.Windows.Forms.RichTextBox()
        Me.Label_Documentation = New System.Windows.Forms.Label()
        Me.LinkLabel_ScriptProperties = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel_ProcessProperties = New System.Windows.Forms.LinkLabel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.StatusStripProject.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStripProject
        '
        Me.StatusStripProject.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStripProject.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton})
        Me.StatusStripProject.Location = New System.Drawing.Point(0, 791)
        Me.StatusStripProject.Name = "StatusStripProject"
        Me.StatusStripProject.Size = New System.Drawing.Size(630, 30)
        Me.StatusStripProject.TabIndex = 44
        Me.StatusStripProject.Text = "StatusStripProject"
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(70, 25)
        Me.StatusLabel.Text = "Status Label"
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), System.Drawing.Image)
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(40, 28)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        '
        'ComboBox_ScriptType
        '
        Me.ComboBox_ScriptType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ComboBox_ScriptType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_ScriptType.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.ComboBox_ScriptType.FormattingEnabled = True
        Me.ComboBox_ScriptType.Items.AddRange(New Object() {"Cloud", "Local"})
        Me.ComboBox_ScriptType.Location = New System.Drawing.Point(173, 42)
        Me.ComboBox_ScriptType.Margin = New System.Windows.Forms.Padding(2)
        Me.ComboBox_ScriptType.Name = "ComboBox_ScriptType"
        Me.ComboBox_ScriptType.Size = New System.Drawing.Size(455, 33)
        Me.ComboBox_ScriptType.TabIndex = 32
        '
        'Label_scripttype
        '
        Me.Label_scripttype.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label_scripttype.AutoSize = True
        Me.Label_scripttype.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label_scripttype.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.Label_scripttype.Location = New System.Drawing.Point(2, 46)
        Me.Label_scripttype.Margin = New System.Windows.Forms.Padding(2)
        Me.Label_scripttype.Name = "Label_scripttype"
        Me.Label_scripttype.Size = New System.Drawing.Size(104, 25)
        Me.Label_scripttype.TabIndex = 33
        Me.Label_scripttype.Text = "Script Type"
        Me.Label_scripttype.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'miniToolStrip
        '
        Me.miniToolStrip.AccessibleName = "New item selection"
        Me.miniToolStrip.AccessibleRole = System.Windows.Forms.AccessibleRole.ButtonDropDown
        Me.miniToolStrip.AutoSize = False
        Me.miniToolStrip.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.miniToolStrip.CanOverflow = False
        Me.miniToolStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.miniToolStrip.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.miniToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.miniToolStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.miniToolStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.miniToolStrip.Location = New System.Drawing.Point(119, 9)
        Me.miniToolStrip.Name = "miniToolStrip"
        Me.miniToolStrip.Size = New System.Drawing.Size(630, 38)
        Me.miniToolStrip.Stretch = True
        Me.miniToolStrip.TabIndex = 13
        '
        'ToolStripButtonProject
        '
        Me.ToolStripButtonProject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripButtonProject.Image = My.Resources.SDResources.Script
        Me.ToolStripButtonProject.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonProject.Name = "ToolStripButtonProject"
        Me.ToolStripButtonProject.Size = New System.Drawing.Size(119, 24)
        Me.ToolStripButtonProject.Text = "Project File"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel3.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.Label_scripttype, 0, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.ComboBox_ScriptType, 1, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_VersionLocal, 0, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_ProcessProperties, 0, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.RichTextBoxDocumentation, 1, 8)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_Documentation, 0, 8)
        Me.TableLayoutPanel3.Controls.Add(Me.LinkLabel_ScriptProperties, 1, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.LinkLabel_ProcessProperties, 1, 7)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(2)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 9
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(630, 791)
        Me.TableLayoutPanel3.TabIndex = 37
        '
        'Label_VersionLocal
        '
        Me.Label_VersionLocal.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label_VersionLocal.AutoSize = True
        Me.Label_VersionLocal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label_VersionLocal.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.Label_VersionLocal.Location = New System.Drawing.Point(2, 79)
        Me.Label_VersionLocal.Margin = New System.Windows.Forms.Padding(2)
        Me.Label_VersionLocal.Name = "Label_VersionLocal"
        Me.Label_VersionLocal.Size = New System.Drawing.Size(151, 25)
        Me.Label_VersionLocal.TabIndex = 29
        Me.Label_VersionLocal.Text = "Script Properties"
        Me.Label_VersionLocal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label_ProcessProperties
        '
        Me.Label_ProcessProperties.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label_ProcessProperties.AutoSize = True
        Me.Label_ProcessProperties.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label_ProcessProperties.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.Label_ProcessProperties.Location = New System.Drawing.Point(2, 108)
        Me.Label_ProcessProperties.Margin = New System.Windows.Forms.Padding(2)
        Me.Label_ProcessProperties.Name = "Label_ProcessProperties"
        Me.Label_ProcessProperties.Size = New System.Drawing.Size(167, 25)
        Me.Label_ProcessProperties.TabIndex = 29
        Me.Label_ProcessProperties.Text = "Process Properties"
        Me.Label_ProcessProperties.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'RichTextBoxDocumentation
        '
        Me.RichTextBoxDocumentation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RichTextBoxDocumentation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBoxDocumentation.Location = New System.Drawing.Point(173, 137)
        Me.RichTextBoxDocumentation.Margin = New System.Windows.Forms.Padding(2)
        Me.RichTextBoxDocumentation.Name = "RichTextBoxDocumentation"
        Me.RichTextBoxDocumentation.Size = New System.Drawing.Size(455, 652)
        Me.RichTextBoxDocumentation.TabIndex = 34
        Me.RichTextBoxDocumentation.Text = ""
        '
        'Label_Documentation
        '
        Me.Label_Documentation.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label_Documentation.AutoSize = True
        Me.Label_Documentation.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label_Documentation.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.Label_Documentation.Location = New System.Drawing.Point(2, 450)
        Me.Label_Documentation.Margin = New System.Windows.Forms.Padding(2)
        Me.Label_Documentation.Name = "Label_Documentation"
        Me.Label_Documentation.Size = New System.Drawing.Size(142, 25)
        Me.Label_Documentation.TabIndex = 35
        Me.Label_Documentation.Text = "Documentation"
        Me.Label_Documentation.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LinkLabel_ScriptProperties
        '
        Me.LinkLabel_ScriptProperties.AutoSize = True
        Me.LinkLabel_ScriptProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LinkLabel_ScriptProperties.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.LinkLabel_ScriptProperties.Location = New System.Drawing.Point(174, 77)
        Me.LinkLabel_ScriptProperties.Name = "LinkLabel_ScriptProperties"
        Me.LinkLabel_ScriptProperties.Size = New System.Drawing.Size(453, 29)
        Me.LinkLabel_ScriptProperties.TabIndex = 36
        Me.LinkLabel_ScriptProperties.TabStop = True
        Me.LinkLabel_ScriptProperties.Text = "LinkLabel_ScriptProperties"
        '
        'LinkLabel_ProcessProperties
        '
        Me.LinkLabel_ProcessProperties.AutoSize = True
        Me.LinkLabel_ProcessProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LinkLabel_ProcessProperties.Font = New System.Drawing.Font("Segoe UI", 14.25!)
        Me.LinkLabel_ProcessProperties.Location = New System.Drawing.Point(174, 106)
        Me.LinkLabel_ProcessProperties.Name = "LinkLabel_ProcessProperties"
        Me.LinkLabel_ProcessProperties.Size = New System.Drawing.Size(453, 29)
        Me.LinkLabel_ProcessProperties.TabIndex = 37
        Me.LinkLabel_ProcessProperties.TabStop = True
        Me.LinkLabel_ProcessProperties.Text = "LinkLabel_ProcessProperties"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.ToolStrip1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonProject})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(630, 27)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 13
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'VS_Project
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(630, 821)
        Me.ControlBox = False
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Controls.Add(Me.StatusStripProject)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "VS_Project"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Details"
        Me.StatusStripProject.ResumeLayout(False)
        Me.StatusStripProject.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents StatusStripProject As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButtonProject As ToolStripLabel
    Friend WithEvents Label_scripttype As Label
    Friend WithEvents ComboBox_ScriptType As ComboBox
    Friend WithEvents miniToolStrip As ToolStrip
    Friend WithEvents Label_VersionLocal As Label
    Friend WithEvents RichTextBoxDocumentation As RichTextBox
    Friend WithEvents Label_ProcessProperties As Label
    Friend WithEvents Label_Documentation As Label
    Friend WithEvents LinkLabel_ScriptProperties As LinkLabel
    Friend WithEvents LinkLabel_ProcessProperties As LinkLabel
End Class
