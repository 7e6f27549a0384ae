<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VS_Group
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_Group))
        Me.TranslationTranslation = New System.Windows.Forms.TextBox()
        Me.TranslationFieldName = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.progressBarCompletion = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LabelDocumentation = New System.Windows.Forms.Label()
        Me.RichTextBox_documentation = New System.Windows.Forms.RichTextBox()
        Me.TextBox_Condition = New System.Windows.Forms.TextBox()
        Me.ComboBox_LoopTable = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button_LoopIndex = New System.Windows.Forms.Button()
        Me.Label_currentindex = New System.Windows.Forms.Label()
        Me.LabelGroupErrorBehavior = New System.Windows.Forms.Label()
        Me.ComboBoxGroupErrorBehavior = New System.Windows.Forms.ComboBox()
        Me.ComboBoxExitLoop = New System.Windows.Forms.ComboBox()
        Me.LabelExitLoop = New System.Windows.Forms.Label()
        Me.Button_CheckCondition = New System.Windows.Forms.Button()
        Me.DXImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.MENU_ConditionContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ZoomToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TranslationSourceViewFields = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_ConditionConstants = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.MENU_ConditionContext.SuspendLayout()
        Me.SuspendLayout()
        '
        'TranslationTranslation
        '
        Me.TranslationTranslation.AcceptsReturn = True
        Me.TranslationTranslation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TranslationTranslation.Location = New System.Drawing.Point(218, 2)
        Me.TranslationTranslation.Multiline = True
        Me.TranslationTranslation.Name = "TranslationTranslation"
        Me.TranslationTranslation.Size = New System.Drawing.Size(655, 93)
        Me.TranslationTranslation.TabIndex = 3
        '
        'TranslationFieldName
        '
        Me.TranslationFieldName.BackColor = System.Drawing.SystemColors.HotTrack
        Me.TranslationFieldName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TranslationFieldName.Location = New System.Drawing.Point(3, 3)
        Me.TranslationFieldName.MaximumSize = New System.Drawing.Size(10, 10)
        Me.TranslationFieldName.Name = "TranslationFieldName"
        Me.TranslationFieldName.Size = New System.Drawing.Size(10, 10)
        Me.TranslationFieldName.TabIndex = 2
        Me.TranslationFieldName.Text = "gdfgfdgffdsgfdsgfdg"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel3.ColumnCount = 5
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.950331!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 42.767822!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 1.1001371!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 29.841211!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.340502!))
        Me.TableLayoutPanel3.Controls.Add(Me.progressBarCompletion, 1, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label1, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelDocumentation, 0, 10)
        Me.TableLayoutPanel3.Controls.Add(Me.RichTextBox_documentation, 1, 11)
        Me.TableLayoutPanel3.Controls.Add(Me.TextBox_Condition, 1, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.ComboBox_LoopTable, 1, 8)
        Me.TableLayoutPanel3.Controls.Add(Me.Label3, 0, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.Label2, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.Button_LoopIndex, 3, 9)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_currentindex, 1, 9)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelGroupErrorBehavior, 0, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.ComboBoxGroupErrorBehavior, 1, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.ComboBoxExitLoop, 3, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelExitLoop, 2, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.Button_CheckCondition, 3, 3)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 12
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 62.5!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 33.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 37.5!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(729, 876)
        Me.TableLayoutPanel3.TabIndex = 37
        '
        'progressBarCompletion
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.progressBarCompletion, 3)
        Me.progressBarCompletion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progressBarCompletion.Location = New System.Drawing.Point(82, 58)
        Me.progressBarCompletion.Name = "progressBarCompletion"
        Me.progressBarCompletion.Size = New System.Drawing.Size(530, 14)
        Me.progressBarCompletion.TabIndex = 1
        Me.progressBarCompletion.Value = 50
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label1, 2)
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Location = New System.Drawing.Point(3, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(384, 20)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Completion"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelDocumentation
        '
        Me.LabelDocumentation.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelDocumentation, 2)
        Me.LabelDocumentation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelDocumentation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDocumentation.Location = New System.Drawing.Point(3, 630)
        Me.LabelDocumentation.Name = "LabelDocumentation"
        Me.LabelDocumentation.Size = New System.Drawing.Size(384, 33)
        Me.LabelDocumentation.TabIndex = 16
        Me.LabelDocumentation.Text = "Documentation"
        Me.LabelDocumentation.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'RichTextBox_documentation
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.RichTextBox_documentation, 3)
        Me.RichTextBox_documentation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBox_documentation.Location = New System.Drawing.Point(82, 666)
        Me.RichTextBox_documentation.Name = "RichTextBox_documentation"
        Me.RichTextBox_documentation.Size = New System.Drawing.Size(530, 207)
        Me.RichTextBox_documentation.TabIndex = 17
        Me.RichTextBox_documentation.Text = ""
        '
        'TextBox_Condition
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.TextBox_Condition, 3)
        Me.TextBox_Condition.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_Condition.Location = New System.Drawing.Point(82, 118)
        Me.TextBox_Condition.Multiline = True
        Me.TextBox_Condition.Name = "TextBox_Condition"
        Me.TextBox_Condition.Size = New System.Drawing.Size(530, 349)
        Me.TextBox_Condition.TabIndex = 19
        '
        'ComboBox_LoopTable
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.ComboBox_LoopTable, 3)
        Me.ComboBox_LoopTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ComboBox_LoopTable.FormattingEnabled = True
        Me.ComboBox_LoopTable.Location = New System.Drawing.Point(82, 553)
        Me.ComboBox_LoopTable.Name = "ComboBox_LoopTable"
        Me.ComboBox_LoopTable.Size = New System.Drawing.Size(530, 23)
        Me.ComboBox_LoopTable.TabIndex = 20
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label3, 4)
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(3, 530)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(609, 20)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Loop Table"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label2, 2)
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(384, 40)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Group Condition"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button_LoopIndex
        '
        Me.Button_LoopIndex.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button_LoopIndex.Location = New System.Drawing.Point(401, 593)
        Me.Button_LoopIndex.Name = "Button_LoopIndex"
        Me.Button_LoopIndex.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Button_LoopIndex.Size = New System.Drawing.Size(211, 34)
        Me.Button_LoopIndex.TabIndex = 22
        Me.Button_LoopIndex.Text = "Set Index"
        Me.Button_LoopIndex.UseVisualStyleBackColor = True
        '
        'Label_currentindex
        '
        Me.Label_currentindex.AutoSize = True
        Me.Label_currentindex.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_currentindex.Location = New System.Drawing.Point(82, 590)
        Me.Label_currentindex.Name = "Label_currentindex"
        Me.Label_currentindex.Size = New System.Drawing.Size(305, 40)
        Me.Label_currentindex.TabIndex = 23
        Me.Label_currentindex.Text = "No record selected"
        Me.Label_currentindex.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelGroupErrorBehavior
        '
        Me.LabelGroupErrorBehavior.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelGroupErrorBehavior, 2)
        Me.LabelGroupErrorBehavior.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelGroupErrorBehavior.Location = New System.Drawing.Point(3, 470)
        Me.LabelGroupErrorBehavior.Name = "LabelGroupErrorBehavior"
        Me.LabelGroupErrorBehavior.Size = New System.Drawing.Size(136, 15)
        Me.LabelGroupErrorBehavior.TabIndex = 25
        Me.LabelGroupErrorBehavior.Text = "Exit the Group when"
        '
        'ComboBoxGroupErrorBehavior
        '
        Me.ComboBoxGroupErrorBehavior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ComboBoxGroupErrorBehavior.FormattingEnabled = True
        Me.ComboBoxGroupErrorBehavior.Location = New System.Drawing.Point(82, 493)
        Me.ComboBoxGroupErrorBehavior.Name = "ComboBoxGroupErrorBehavior"
        Me.ComboBoxGroupErrorBehavior.Size = New System.Drawing.Size(305, 23)
        Me.ComboBoxGroupErrorBehavior.TabIndex = 26
        '
        'ComboBoxExitLoop
        '
        Me.ComboBoxExitLoop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ComboBoxExitLoop.FormattingEnabled = True
        Me.ComboBoxExitLoop.Location = New System.Drawing.Point(401, 493)
        Me.ComboBoxExitLoop.Name = "ComboBoxExitLoop"
        Me.ComboBoxExitLoop.Size = New System.Drawing.Size(211, 23)
        Me.ComboBoxExitLoop.TabIndex = 28
        '
        'LabelExitLoop
        '
        Me.LabelExitLoop.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelExitLoop, 2)
        Me.LabelExitLoop.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelExitLoop.Location = New System.Drawing.Point(393, 470)
        Me.LabelExitLoop.Name = "LabelExitLoop"
        Me.LabelExitLoop.Size = New System.Drawing.Size(107, 15)
        Me.LabelExitLoop.TabIndex = 29
        Me.LabelExitLoop.Text = "Exit Loop When"
        '
        'Button_CheckCondition
        '
        Me.Button_CheckCondition.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Button_CheckCondition.Location = New System.Drawing.Point(401, 78)
        Me.Button_CheckCondition.Name = "Button_CheckCondition"
        Me.Button_CheckCondition.Size = New System.Drawing.Size(211, 34)
        Me.Button_CheckCondition.TabIndex = 30
        Me.Button_CheckCondition.Text = "Check Condition"
        Me.Button_CheckCondition.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.Button_CheckCondition.UseVisualStyleBackColor = True
        '
        'DXImageList
        '
        Me.DXImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.DXImageList.ImageSize = New System.Drawing.Size(32, 32)
        Me.DXImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 876)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(729, 26)
        Me.StatusStrip1.TabIndex = 45
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(70, 21)
        Me.StatusLabel.Text = "Status Label"
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), System.Drawing.Image)
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(36, 24)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        '
        'MENU_ConditionContext
        '
        Me.MENU_ConditionContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MENU_ConditionContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZoomToolStripMenuItem, Me.ToolStripSeparator2, Me.MENU_TranslationSourceViewFields, Me.MENU_ConditionConstants})
        Me.MENU_ConditionContext.Name = "MENU_SourceField_Expr"
        Me.MENU_ConditionContext.Size = New System.Drawing.Size(159, 76)
        Me.MENU_ConditionContext.Text = "Condition"
        '
        'ZoomToolStripMenuItem
        '
        Me.ZoomToolStripMenuItem.Name = "ZoomToolStripMenuItem"
        Me.ZoomToolStripMenuItem.ShowShortcutKeys = False
        Me.ZoomToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.ZoomToolStripMenuItem.Text = "Zoom translation"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(155, 6)
        '
        'MENU_TranslationSourceViewFields
        '
        Me.MENU_TranslationSourceViewFields.Name = "MENU_TranslationSourceViewFields"
        Me.MENU_TranslationSourceViewFields.ShowShortcutKeys = False
        Me.MENU_TranslationSourceViewFields.Size = New System.Drawing.Size(158, 22)
        Me.MENU_TranslationSourceViewFields.Text = "Source Fields"
        '
        'MENU_ConditionConstants
        '
        Me.MENU_ConditionConstants.Name = "MENU_ConditionConstants"
        Me.MENU_ConditionConstants.Size = New System.Drawing.Size(158, 22)
        Me.MENU_ConditionConstants.Text = "Constants"
        '
        'ToolStrip2
        '
        Me.ToolStrip2.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(729, 25)
        Me.ToolStrip2.TabIndex = 0
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'VS_Group
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(729, 902)
        Me.Controls.Add(Me.ToolStrip2)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "VS_Group"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Details"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MENU_ConditionContext.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TranslationTranslation As TextBox
    Friend WithEvents TranslationFieldName As TextBox
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents DXImageList As ImageList
    Friend WithEvents progressBarCompletion As ProgressBar
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Label1 As Label
    Friend WithEvents LabelDocumentation As Label
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents RichTextBox_documentation As RichTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TextBox_Condition As TextBox
    Friend WithEvents ComboBox_LoopTable As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents MENU_ConditionContext As ContextMenuStrip
    Friend WithEvents ZoomToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents MENU_TranslationSourceViewFields As ToolStripMenuItem
    Friend WithEvents MENU_ConditionConstants As ToolStripMenuItem
    Friend WithEvents ToolStrip2 As ToolStrip
    Friend WithEvents Button_LoopIndex As Button
    Friend WithEvents Label_currentindex As Label
    Friend WithEvents LabelGroupErrorBehavior As Label
    Friend WithEvents ComboBoxGroupErrorBehavior As ComboBox
    Friend WithEvents ComboBoxExitLoop As ComboBox
    Friend WithEvents LabelExitLoop As Label
    Friend WithEvents Button_CheckCondition As Button
End Class
