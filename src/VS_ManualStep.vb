''' <summary>
''' Shows and edits the instructions text of a manual step in a docked configuration form. DXDisplay
''' stores the step, registers the status strip and form with the step's status tracker, binds the
''' rich text box to Instructions and shows the form. DXClose removes the binding and both
''' registrations. A flag stays false until the user enters the text box, so that text set by
''' binding does not update the step's last-change time.
''' </summary>
Public Class VS_ManualStep
    Implements _VS_ConfigForm_Interface

    Private Sub Label1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub RichTextBox_description_LostFocus(sender As Object, e As EventArgs) Handles RichTextBox_description.LostFocus

    End Sub


    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose

        ' Cleared before the binding is removed, so text changes raised meanwhile are not counted
        ' as user edits.
        ControlReadyForUserChanges = False
        Me.RichTextBox_description.DataBindings.Clear()


        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(Me)
            MyBL.DXstatus.RemoveControl(Me.StatusStrip1)

        End If

    End Sub

    Private Sub VS_ManualStep_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)
    End Sub


    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)
    End Sub


    Private Sub ButtonProperties_Click(sender As Object, e As EventArgs) Handles ButtonProperties.Click
        VPropertyGrid.EditMe(MyBL)
    End Sub



    Private Sub RichTextBox_description_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox_description.TextChanged

        ' Only text changes after the box was entered stamp the change time, in UTC.
        If ControlReadyForUserChanges Then MyBL.ConfigLastChanged() = Now.ToUniversalTime()


    End Sub

    Private Sub RichTextBox_description_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBox_description.MouseDown
        ' Under Mono a click into the box of this docked (not top-level) form does not give it the
        ' keyboard focus.
        If Not RichTextBox_description.Focused Then RichTextBox_description.Focus()
    End Sub

    Private Sub RichTextBox_description_Enter(sender As Object, e As EventArgs) Handles RichTextBox_description.Enter
        ' Entering the box marks all later text changes as user edits.
        ControlReadyForUserChanges = True

    End Sub

    Public Overloads Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay

        ' Reset before binding, because filling the box raises TextChanged.
        ControlReadyForUserChanges = False


        MyBL = p_MyBL


        Me.MyBL.DXstatus.UpdateControl(StatusStrip1)

        Me.ToolStripButtonProject.Text = Me.MyBL.ObjectName

        ' The binding copies Instructions into the box and writes edits back when the box
        ' validates.
        Me.RichTextBox_description.DataBindings.Add("Text", MyBL, "Instructions")

        Me.Show()

        Me.MyBL.DXstatus.UpdateControl(Me)


        Return True

    End Function

    Dim ControlReadyForUserChanges As Boolean = False

    Dim MyBL As BLS_ManualStep
    Private _locked As Boolean
End Class
