<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VDXPassWord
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VDXPassWord))
        Me.TextBoxPassword = New System.Windows.Forms.TextBox()
        Me.Label_Password = New System.Windows.Forms.Label()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.TextBoxVerifyPassword = New System.Windows.Forms.TextBox()
        Me.LabelVerifyPassword = New System.Windows.Forms.Label()
        Me.LabelDoNotMatch = New System.Windows.Forms.Label()
        Me.TextBox_UserName = New System.Windows.Forms.TextBox()
        Me.Label_UserName = New System.Windows.Forms.Label()
        Me.TableLayoutPanel_PW = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel_PW.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBoxPassword
        '
        Me.TextBoxPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxPassword.Location = New System.Drawing.Point(91, 29)
        Me.TextBoxPassword.Margin = New System.Windows.Forms.Padding(0)
        Me.TextBoxPassword.Name = "TextBoxPassword"
        Me.TextBoxPassword.Size = New System.Drawing.Size(273, 23)
        Me.TextBoxPassword.TabIndex = 0
        Me.TextBoxPassword.UseSystemPasswordChar = True
        '
        'Label_Password
        '
        Me.Label_Password.AutoSize = True
        Me.Label_Password.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_Password.Location = New System.Drawing.Point(0, 29)
        Me.Label_Password.Margin = New System.Windows.Forms.Padding(0)
        Me.Label_Password.Name = "Label_Password"
        Me.Label_Password.Size = New System.Drawing.Size(91, 29)
        Me.Label_Password.TabIndex = 1
        Me.Label_Password.Text = "Password"
        Me.Label_Password.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ButtonOK
        '
        Me.ButtonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonOK.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonOK.Location = New System.Drawing.Point(364, 87)
        Me.ButtonOK.Margin = New System.Windows.Forms.Padding(0)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(91, 31)
        Me.ButtonOK.TabIndex = 2
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'TextBoxVerifyPassword
        '
        Me.TextBoxVerifyPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxVerifyPassword.Location = New System.Drawing.Point(91, 58)
        Me.TextBoxVerifyPassword.Margin = New System.Windows.Forms.Padding(0)
        Me.TextBoxVerifyPassword.Name = "TextBoxVerifyPassword"
        Me.TextBoxVerifyPassword.Size = New System.Drawing.Size(273, 23)
        Me.TextBoxVerifyPassword.TabIndex = 3
        Me.TextBoxVerifyPassword.UseSystemPasswordChar = True
        '
        'LabelVerifyPassword
        '
        Me.LabelVerifyPassword.AutoSize = True
        Me.LabelVerifyPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelVerifyPassword.Location = New System.Drawing.Point(0, 58)
        Me.LabelVerifyPassword.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelVerifyPassword.Name = "LabelVerifyPassword"
        Me.LabelVerifyPassword.Size = New System.Drawing.Size(91, 29)
        Me.LabelVerifyPassword.TabIndex = 4
        Me.LabelVerifyPassword.Text = "Verify Password"
        Me.LabelVerifyPassword.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabelDoNotMatch
        '
        Me.LabelDoNotMatch.AutoSize = True
        Me.LabelDoNotMatch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelDoNotMatch.ForeColor = System.Drawing.Color.Red
        Me.LabelDoNotMatch.Location = New System.Drawing.Point(91, 87)
        Me.LabelDoNotMatch.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelDoNotMatch.Name = "LabelDoNotMatch"
        Me.LabelDoNotMatch.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelDoNotMatch.Size = New System.Drawing.Size(273, 31)
        Me.LabelDoNotMatch.TabIndex = 5
        Me.LabelDoNotMatch.Text = "Ok"
        '
        'TextBox_UserName
        '
        Me.TextBox_UserName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox_UserName.Location = New System.Drawing.Point(91, 0)
        Me.TextBox_UserName.Margin = New System.Windows.Forms.Padding(0)
        Me.TextBox_UserName.Name = "TextBox_UserName"
        SetPlaceholderText(Me.TextBox_UserName, "<SmartData Username>")
        Me.TextBox_UserName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextBox_UserName.Size = New System.Drawing.Size(273, 23)
        Me.TextBox_UserName.TabIndex = 1
        '
        'Label_UserName
        '
        Me.Label_UserName.AutoSize = True
        Me.Label_UserName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_UserName.Location = New System.Drawing.Point(0, 0)
        Me.Label_UserName.Margin = New System.Windows.Forms.Padding(0)
        Me.Label_UserName.Name = "Label_UserName"
        Me.Label_UserName.Size = New System.Drawing.Size(91, 29)
        Me.Label_UserName.TabIndex = 1
        Me.Label_UserName.Text = "Username"
        Me.Label_UserName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TableLayoutPanel_PW
        '
        Me.TableLayoutPanel_PW.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel_PW.ColumnCount = 3
        Me.TableLayoutPanel_PW.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel_PW.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60.0!))
        Me.TableLayoutPanel_PW.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel_PW.Controls.Add(Me.Label_UserName, 0, 0)
        Me.TableLayoutPanel_PW.Controls.Add(Me.ButtonOK, 2, 3)
        Me.TableLayoutPanel_PW.Controls.Add(Me.Label_Password, 0, 1)
        Me.TableLayoutPanel_PW.Controls.Add(Me.TextBoxVerifyPassword, 1, 2)
        Me.TableLayoutPanel_PW.Controls.Add(Me.LabelVerifyPassword, 0, 2)
        Me.TableLayoutPanel_PW.Controls.Add(Me.TextBox_UserName, 1, 0)
        Me.TableLayoutPanel_PW.Controls.Add(Me.TextBoxPassword, 1, 1)
        Me.TableLayoutPanel_PW.Controls.Add(Me.LabelDoNotMatch, 1, 3)
        Me.TableLayoutPanel_PW.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel_PW.GrowStyle = System.Windows.Forms.TableLayoutPanelGrowStyle.FixedSize
        Me.TableLayoutPanel_PW.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel_PW.Margin = New System.Windows.Forms.Padding(27, 13, 27, 13)
        Me.TableLayoutPanel_PW.Name = "TableLayoutPanel_PW"
        Me.TableLayoutPanel_PW.RowCount = 4
        Me.TableLayoutPanel_PW.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel_PW.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel_PW.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel_PW.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel_PW.Size = New System.Drawing.Size(455, 118)
        Me.TableLayoutPanel_PW.TabIndex = 6
        '
        'V_DXPassWord
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(455, 118)
        Me.Controls.Add(Me.TableLayoutPanel_PW)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(41, 26, 41, 26)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "V_DXPassWord"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Project Password"
        Me.TableLayoutPanel_PW.ResumeLayout(False)
        Me.TableLayoutPanel_PW.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TextBoxPassword As TextBox
    Friend WithEvents Label_Password As Label
    Friend WithEvents ButtonOK As Button
    Friend WithEvents TextBoxVerifyPassword As TextBox
    Friend WithEvents LabelVerifyPassword As Label
    Friend WithEvents LabelDoNotMatch As Label
    Friend WithEvents TextBox_UserName As TextBox
    Friend WithEvents Label_UserName As Label
    Friend WithEvents TableLayoutPanel_PW As TableLayoutPanel
End Class
