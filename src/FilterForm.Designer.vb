<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilterForm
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
        Me.LabelFieldName = New System.Windows.Forms.Label()
        Me.ComboBoxOperator = New System.Windows.Forms.ComboBox()
        Me.TextBoxMyValue = New System.Windows.Forms.TextBox()
        Me.ButtonApply = New System.Windows.Forms.Button()
        Me.ButtonClear = New System.Windows.Forms.Button()
        Me.TextBoxMyValue2 = New System.Windows.Forms.TextBox()
        Me.CheckBoxNOT = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'LabelFieldName
        '
        Me.LabelFieldName.AutoSize = True
        Me.LabelFieldName.Location = New System.Drawing.Point(29, 22)
        Me.LabelFieldName.Name = "LabelFieldName"
        Me.LabelFieldName.Size = New System.Drawing.Size(85, 20)
        Me.LabelFieldName.TabIndex = 0
        Me.LabelFieldName.Text = "FieldName"
        '
        'ComboBoxOperator
        '
        Me.ComboBoxOperator.FormattingEnabled = True
        Me.ComboBoxOperator.Location = New System.Drawing.Point(118, 65)
        Me.ComboBoxOperator.Name = "ComboBoxOperator"
        Me.ComboBoxOperator.Size = New System.Drawing.Size(151, 28)
        Me.ComboBoxOperator.TabIndex = 1
        '
        'TextBoxMyValue
        '
        Me.TextBoxMyValue.Location = New System.Drawing.Point(33, 114)
        Me.TextBoxMyValue.Name = "TextBoxMyValue"
        Me.TextBoxMyValue.Size = New System.Drawing.Size(418, 26)
        Me.TextBoxMyValue.TabIndex = 2
        '
        'ButtonApply
        '
        Me.ButtonApply.Location = New System.Drawing.Point(338, 209)
        Me.ButtonApply.Name = "ButtonApply"
        Me.ButtonApply.Size = New System.Drawing.Size(113, 51)
        Me.ButtonApply.TabIndex = 4
        Me.ButtonApply.Text = "Apply"
        Me.ButtonApply.UseVisualStyleBackColor = True
        '
        'ButtonClear
        '
        Me.ButtonClear.Location = New System.Drawing.Point(33, 209)
        Me.ButtonClear.Name = "ButtonClear"
        Me.ButtonClear.Size = New System.Drawing.Size(113, 51)
        Me.ButtonClear.TabIndex = 4
        Me.ButtonClear.Text = "Clear"
        Me.ButtonClear.UseVisualStyleBackColor = True
        '
        'TextBoxMyValue2
        '
        Me.TextBoxMyValue2.Location = New System.Drawing.Point(33, 155)
        Me.TextBoxMyValue2.Name = "TextBoxMyValue2"
        Me.TextBoxMyValue2.Size = New System.Drawing.Size(418, 26)
        Me.TextBoxMyValue2.TabIndex = 2
        '
        'CheckBoxNOT
        '
        Me.CheckBoxNOT.AutoSize = True
        Me.CheckBoxNOT.Location = New System.Drawing.Point(33, 69)
        Me.CheckBoxNOT.Name = "CheckBoxNOT"
        Me.CheckBoxNOT.Size = New System.Drawing.Size(67, 24)
        Me.CheckBoxNOT.TabIndex = 5
        Me.CheckBoxNOT.Text = "NOT"
        Me.CheckBoxNOT.UseVisualStyleBackColor = True
        '
        'FilterForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(485, 287)
        Me.Controls.Add(Me.CheckBoxNOT)
        Me.Controls.Add(Me.ButtonClear)
        Me.Controls.Add(Me.ButtonApply)
        Me.Controls.Add(Me.TextBoxMyValue2)
        Me.Controls.Add(Me.TextBoxMyValue)
        Me.Controls.Add(Me.ComboBoxOperator)
        Me.Controls.Add(Me.LabelFieldName)
        Me.Name = "FilterForm"
        Me.Text = "FilterForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFieldName As Label
    Friend WithEvents ComboBoxOperator As ComboBox
    Friend WithEvents TextBoxMyValue As TextBox
    Friend WithEvents ButtonApply As Button
    Friend WithEvents ButtonClear As Button
    Friend WithEvents TextBoxMyValue2 As TextBox
    Friend WithEvents CheckBoxNOT As CheckBox
End Class
