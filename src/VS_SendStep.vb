''' <summary>
''' Lets the user choose which kind of send a step performs and then edit that send's settings.
''' DXDisplay must run first: it binds the form to the step, registers the form and status strip
''' with the step's status tracker, and fills the send-type combo once. Changing the combo asks for
''' confirmation when the step already has a send object, then passes the chosen entry to
''' SetSendtype. DXClose unregisters the two controls that DXDisplay registered.
''' </summary>
Public Class VS_SendStep
    Implements _VS_ConfigForm_Interface

    Private MyBL As BLS_SendStep
    Private _locked As Boolean
    Private Class ComboItem
        Public Property Text As String
        Public Property Value As _BLS_SENDObject_BaseClass
    End Class

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Wraps a send object so that the combo shows its Name as text and returns the object itself
    ''' as SelectedValue.
    ''' </summary>
    Private Function AddSOS(SOS As _BLS_SENDObject_BaseClass) As ComboItem
        Dim NewCB As New ComboItem
        NewCB.Text = SOS.Name
        NewCB.Value = SOS
        Return NewCB
    End Function

    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose
        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(Me)
            MyBL.DXstatus.RemoveControl(StatusStrip1)
        End If


    End Sub
    Private Sub SendCategory_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles SendCategory.SelectionChangeCommitted
        ' The blank entry has no value, so choosing it compares as Undefined.
        Dim ThisSendType As _BLS_SENDObject_BaseClass.SendTypes = _BLS_SENDObject_BaseClass.SendTypes.Undefined

        If SendCategory.SelectedValue IsNot Nothing Then
            ThisSendType = CType(SendCategory.SelectedValue, _BLS_SENDObject_BaseClass).Type
        End If
        ' Re-selecting the current type does nothing, so no confirmation is asked.
        If MyBL.SendType = ThisSendType Then Exit Sub
        If MyBL.SendType <> ThisSendType And MyBL.SendObject IsNot Nothing Then
            If System.Windows.Forms.MessageBox.Show("Are you sure you want to change the Send Type? This will delete any data you have in the step", "Confirm change of Send Type", MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                ' On refusal, the combo is put back on the entry whose text equals the current
                ' object's Name. If no entry matches, FindStringExact returns -1, which clears the
                ' selection.
                SendCategory.SelectedIndex = SendCategory.FindStringExact(MyBL.SendObject.Name)
                Exit Sub
            End If
        End If

        ' Passes the instance held in the combo list, or Nothing for the blank entry.
        MyBL.SetSendtype(CType(SendCategory.SelectedValue, _BLS_SENDObject_BaseClass))

    End Sub
    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)
    End Sub

    Private Sub LinkLabel1_Click(sender As Object, e As EventArgs) Handles LinkLabel1.Click
        If MyBL.SendObject Is Nothing Then
            System.Windows.Forms.MessageBox.Show("You need to choose a Send Type First")
        Else
            VPropertyGrid.EditMe(CType(MyBL.SendObject, _BL_GENERICITem_BaseClass))
        End If


    End Sub

    Private Sub SendCategory_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles SendCategory.Validating

    End Sub
    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)
    End Sub

    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        MyBL = p_MyBL
        MyBL.DXstatus.UpdateControl(StatusStrip1)
        MyBL.DXstatus.UpdateControl(Me)
        ToolStripButtonProject.Text = MyBL.ObjectName
        ' The list is built only on the first display, so later calls reuse the same items and
        ' send instances.
        If SendCategory.Items.Count = 0 Then
            SendCategory.DisplayMember = "Text"
            SendCategory.ValueMember = "Value"
            Dim Items As New List(Of ComboItem)
            Dim Thing As New ComboItem With {.Text = "", .Value = Nothing}
            Items.Add(Thing)
            Items.Add(AddSOS(New BLS_Send_Email))
            Items.Add(AddSOS(New BLS_Send_WebAutomationSelenium))
            Items.Add(AddSOS(New BLS_Send_S3))
            Items.Add(AddSOS(New BLS_Send_ODBC_SQL))
            Items.Add(AddSOS(New BLS_Send_SFTPFile))

            SendCategory.DataSource = Items


        End If

        If MyBL.SendObject IsNot Nothing Then
            ' Selection is matched by display text, so the send object's Name must equal one of
            ' the list names exactly.
            SendCategory.SelectedIndex = SendCategory.FindStringExact(MyBL.SendObject.Name)

        Else
            ' Index 0 is the blank entry that was added first.
            SendCategory.SelectedIndex = 0
        End If

        Show()
        Return True

    End Function

End Class
