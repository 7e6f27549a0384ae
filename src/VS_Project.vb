''' <summary>
''' Shows and edits one project item in a form. DXDisplay must run first: it stores the item that
''' most handlers read, binds the script type box to it, loads its documentation and registers this
''' form and its status strip with the item's status object. RefreshScreenSync then fills the link
''' labels and toolbar caption from the item. DXClose undoes this: it clears the binding, writes the
''' documentation back and unregisters both controls. The link labels open property grids for the
''' item itself or for its process, which is fetched asynchronously.
''' </summary>
Public Class VS_Project
    Implements _VS_ConfigForm_Interface
    Private Property MyBL As BL_Project
    Private _locked As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    Public Sub RefreshScreenSync()
        LinkLabel_ScriptProperties.Text = $"{ MyBL.ObjectName}"
        LinkLabel_ProcessProperties.Text = $"{MyBL.MyLocalProcess.MyProcessKey.UID} ({DXC.AISize(MyBL.DXstatus.DataSize)})"
        ToolStripButtonProject.Text = MyBL.ObjectName
    End Sub

    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose
        ' The binding is cleared first so the combo box stops writing ScriptType into the item
        ' once the form closes.
        ComboBox_ScriptType.DataBindings.Clear()
        MyBL.Documentation = RichTextBoxDocumentation.Text

        MyBL.DXstatus.RemoveControl(StatusStripProject)
        MyBL.DXstatus.RemoveControl(Me)
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)
    End Sub

    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock

        MiscUIUtilities.CheckLock(Me, MyBL, _locked)

    End Sub
    Private Sub LinkLabelProcessDirectory_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            Dim MyP As New Process
            MyP.StartInfo.FileName = CScriptWorker.ScriptWorkerCurrentDirectory
            ' UseShellExecute lets the shell open the directory path rather than run it as a
            ' program, and any failure is shown as a message.
            MyP.StartInfo.UseShellExecute = True
            MyP.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    Private Sub LinkLabel_ScriptProperties_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel_ScriptProperties.LinkClicked
        VPropertyGrid.EditMe(Me.MyBL)
    End Sub

    Private Sub RichTextBoxDocumentation_Leave(sender As Object, e As EventArgs) Handles RichTextBoxDocumentation.Leave
        ' Documentation is copied back here as well as in DXClose, so edits reach the item without
        ' closing the form.
        MyBL.Documentation = RichTextBoxDocumentation.Text
    End Sub

    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        MyBL = p_MyBL

        ' OnPropertyChanged pushes each change of the combo text into ScriptType at once.
        ComboBox_ScriptType.DataBindings.Add("Text", Me.MyBL, "ScriptType", True, DataSourceUpdateMode.OnPropertyChanged)
        RichTextBoxDocumentation.Text = MyBL.Documentation

        MyBL.DXstatus.UpdateControl(StatusStripProject)
        MyBL.DXstatus.UpdateControl(Me)

        RefreshScreenSync()
        Me.Show()
        Return True

    End Function


    Private Async Sub LinkLabel_ProcessProperties_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel_ProcessProperties.LinkClicked
        ' LocalOrCloud allows the process to be resolved locally or from the cloud, and the grid
        ' opens only after the await.
        Dim L_SDProjectProcess As SDCustomerProcess = Await MyBL.MyLocalProcess.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        VPropertyGrid.EditMe(L_SDProjectProcess, False)
    End Sub

End Class
