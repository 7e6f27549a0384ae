<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ProjectPage
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        PanelLeft = New Panel()
        ButtonProcessDirectory = New Button()
        ButtonCloudLinks = New Button()
        PanelLeft.SuspendLayout()
        SuspendLayout()
        ' 
        ' PanelLeft
        ' 
        PanelLeft.Controls.Add(ButtonCloudLinks)
        PanelLeft.Controls.Add(ButtonProcessDirectory)
        PanelLeft.Dock = DockStyle.Top
        PanelLeft.Location = New Point(0, 0)
        PanelLeft.Name = "PanelLeft"
        PanelLeft.Size = New Size(1500, 199)
        PanelLeft.TabIndex = 0
        ' 
        ' ButtonProcessDirectory
        ' 
        ButtonProcessDirectory.Dock = DockStyle.Top
        ButtonProcessDirectory.FlatAppearance.BorderSize = 0
        ButtonProcessDirectory.FlatStyle = FlatStyle.Flat
        ButtonProcessDirectory.ImageAlign = ContentAlignment.MiddleLeft
        ButtonProcessDirectory.Location = New Point(0, 0)
        ButtonProcessDirectory.Name = "ButtonProcessDirectory"
        ButtonProcessDirectory.Padding = New Padding(12, 0, 0, 0)
        ButtonProcessDirectory.Size = New Size(1500, 48)
        ButtonProcessDirectory.TabIndex = 0
        ButtonProcessDirectory.Text = "Process Directory"
        ButtonProcessDirectory.TextAlign = ContentAlignment.MiddleLeft
        ButtonProcessDirectory.UseVisualStyleBackColor = True
        ' 
        ' ButtonCloudLinks
        ' 
        ButtonCloudLinks.Dock = DockStyle.Top
        ButtonCloudLinks.FlatAppearance.BorderSize = 0
        ButtonCloudLinks.FlatStyle = FlatStyle.Flat
        ButtonCloudLinks.ImageAlign = ContentAlignment.MiddleLeft
        ButtonCloudLinks.Location = New Point(0, 48)
        ButtonCloudLinks.Name = "ButtonCloudLinks"
        ButtonCloudLinks.Padding = New Padding(12, 0, 0, 0)
        ButtonCloudLinks.Size = New Size(1500, 48)
        ButtonCloudLinks.TabIndex = 1
        ButtonCloudLinks.Text = "Cloud Links"
        ButtonCloudLinks.TextAlign = ContentAlignment.MiddleLeft
        ButtonCloudLinks.UseVisualStyleBackColor = True
        ' 
        ' ProjectPage
        ' 
        AutoScaleMode = AutoScaleMode.Inherit
        AutoSize = True
        Controls.Add(PanelLeft)
        Name = "ProjectPage"
        Size = New Size(1500, 988)
        PanelLeft.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents PanelLeft As Panel
    Friend WithEvents ButtonProcessDirectory As Button
    Friend WithEvents ButtonCloudLinks As Button
End Class
