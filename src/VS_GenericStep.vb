' Shows one step's settings in an editable property grid and keeps the form tied to that step's
' status tracker. DXDisplay must run first: it preloads graph dropdown values when needed, stores
' the step, registers the form and its status strip, binds the grid and shows the form. DXClose
' later unregisters both controls, and each grid edit that really changes a value stamps the
' step's change time.
Imports System.ComponentModel
Public Class VS_GenericStep
    Implements _VS_ConfigForm_Interface
    Dim MyBL As _BLS_StepType_BaseClass
    Dim _locked As Boolean
    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose
        ' MyBL is only assigned in DXDisplay, so closing a form that was never displayed skips the
        ' unregistering.
        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(Me)
            MyBL.DXstatus.RemoveControl(StatusStrip1)
        End If
    End Sub
    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)
    End Sub
    Private Sub SendCategory_Validating(sender As Object, e As CancelEventArgs)

    End Sub
    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)
    End Sub
    Private Sub PropertyGrid1_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PropertyGrid1.PropertyValueChanged
        ' Both values are compared as serialized JSON text, so re-entering an equal value counts
        ' as no change and leaves ConfigLastChanged alone.
        If DXJSON.MSerialize(e.OldValue) <> DXJSON.MSerialize(e.ChangedItem.Value) Then
            MyBL.ConfigLastChanged = Now.ToUniversalTime
        End If
    End Sub

    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay


        Dim My_BLType As String = p_MyBL.TypeName
        Select Case My_BLType
            Case "SendGraph"
                ' For SendGraph steps with a connection, the dropdown values are loaded before the
                ' step is bound to the grid, under a connection timeout token that is disposed
                ' once loading ends.
                If CType(p_MyBL, BLS_NewSend_GraphFile).GraphConn IsNot Nothing Then
                    Using CT = DX.GetCT(DX.CancellationTimeOut.Connection)
                        Await V_PropertyGridCombo_Graph_DropDowns.InitializeValuesAsync(CType(p_MyBL, BLS_NewSend_GraphFile).GraphConn, CT.Token)
                    End Using
                End If
        End Select
        ' The step is stored before status registration, which DXClose relies on to remove the
        ' same controls.
        MyBL = p_MyBL
        MyBL.DXstatus.UpdateControl(StatusStrip1)
        MyBL.DXstatus.UpdateControl(Me)
        ToolStripButtonProject.Text = MyBL.ObjectName
        PropertyGrid1.SelectedObject = MyBL

        Show()
        Return True

    End Function
End Class
