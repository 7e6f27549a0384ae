<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VPropertyGrid
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VPropertyGrid))
        PropertyGridDX = New PropertyGrid()
        StatusStrip1 = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        StatusLockButton = New ToolStripSplitButton()
        StatusStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' PropertyGridDX
        ' 
        ' PropertyGrid.CommandsBorderColor is set at run time where it exists: Mono's Windows Forms has no such property.
        GetType(PropertyGrid).GetProperty("CommandsBorderColor")?.SetValue(PropertyGridDX, SystemColors.Control)
        PropertyGridDX.Dock = DockStyle.Fill
        PropertyGridDX.LineColor = SystemColors.Window
        PropertyGridDX.Location = New Point(0, 0)
        PropertyGridDX.Margin = New Padding(4)
        PropertyGridDX.Name = "PropertyGridDX"
        PropertyGridDX.PropertySort = PropertySort.Categorized
        PropertyGridDX.SelectedObject = PropertyGridDX
        PropertyGridDX.Size = New Size(917, 780)
        PropertyGridDX.TabIndex = 0
        PropertyGridDX.ToolbarVisible = False
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(24, 24)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabel, StatusLockButton})
        StatusStrip1.Location = New Point(0, 780)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(917, 32)
        StatusStrip1.TabIndex = 16
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(101, 25)
        StatusLabel.Text = "StatusLabel"
        StatusLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' StatusLockButton
        ' 
        StatusLockButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), Image)
        StatusLockButton.ImageTransparentColor = Color.Magenta
        StatusLockButton.Name = "StatusLockButton"
        StatusLockButton.Size = New Size(45, 29)
        StatusLockButton.Text = "ToolStripSplitButton1"
        ' 
        ' V_PropertyGrid
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(917, 812)
        Controls.Add(PropertyGridDX)
        Controls.Add(StatusStrip1)
        Font = New Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ForeColor = SystemColors.ButtonHighlight
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(4)
        MinimizeBox = False
        Name = "V_PropertyGrid"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "PropertyGrid"
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents PropertyGridDX As PropertyGrid
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
End Class
