''' <summary>
''' Displays a BLS_ManualStep item's Instructions in a rich text box bound to that item. DXDisplay
''' must run first: it stores the item, registers the form and its status strip with the item's
''' DXstatus, and adds the binding. DXClose removes the binding and that registration.
''' ConfigLastChanged is stamped only after the text box has been entered, so text set while loading
''' is not counted as an edit.
''' </summary>
Public Class VS_AI
    Implements _VS_ConfigForm_Interface
    Private ControlReadyForUserChanges As Boolean = False
    Private MyBL As BLS_ManualStep
    Private _locked As Boolean

    Private Sub Label1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub RichTextBox_description_LostFocus(sender As Object, e As EventArgs) Handles RichTextBox_description.LostFocus

    End Sub


    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose
        ' Reset first so that no text change during teardown counts as a user edit.
        ControlReadyForUserChanges = False
        RichTextBox_description.DataBindings.Clear()
        ' MyBL is still Nothing if DXDisplay never ran.
        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(Me)
            MyBL.DXstatus.RemoveControl(StatusStrip1)
        End If

    End Sub

    Private Sub VS_AI_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)

    End Sub


    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        MiscUIUtilities.EnableControls(Me, False)
        V_STATUS.ShowMe(MyBL)
    End Sub


    Private Sub ButtonProperties_Click(sender As Object, e As EventArgs) Handles ButtonProperties.Click
        VPropertyGrid.EditMe(MyBL)

    End Sub


    Private Sub RichTextBox_description_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox_description.TextChanged
        If ControlReadyForUserChanges Then
            ' The time is stored in UTC.
            MyBL.ConfigLastChanged = Now.ToUniversalTime
        End If
    End Sub

    Private Sub RichTextBox_description_Enter(sender As Object, e As EventArgs) Handles RichTextBox_description.Enter
        ControlReadyForUserChanges = True
    End Sub

    Private Sub Label1_Click_1(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        Me.ControlReadyForUserChanges = False
        ' CType throws InvalidCastException if the item is not a BLS_ManualStep.
        MyBL = CType(p_MyBL, BLS_ManualStep)

        MyBL.DXstatus.UpdateControl(Me.StatusStrip1)
        ToolStripButtonProject.Text = MyBL.ObjectName

        MyBL.DXstatus.UpdateControl(Me)


        ' Adding the binding sets the text and fires TextChanged while ControlReadyForUserChanges
        ' is still False.
        RichTextBox_description.DataBindings.Add("Text", MyBL, "Instructions")

        Me.Show()
        Return True

    End Function


End Class
