' Edits one group item (BL_Group): its condition text, documentation, optional loop table, and two
' error-behaviour choices. DXDisplay must run first. It stores the item in MyBL, loads loop data
' when needed, binds the text boxes, fills the combo boxes, registers the form with the item's
' status object and shows it. Commit handlers write combo choices back to MyBL, and RefreshScreen
' shows the loop row state. DXClose undoes the bindings and status registrations. FormIsLoading
' keeps the binding-driven text changes in DXDisplay from stamping ConfigLastChanged.
Partial Public Class VS_Group
    Implements _VS_ConfigForm_Interface
    ''' <summary>
    ''' Starts True so text set during construction or binding is not treated as a user edit.
    ''' </summary>
    Dim FormIsLoading As Boolean = True
    Private _locked As Boolean
    Private MyBL As BL_Group
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub VS_Group_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Load fires on the first Show, at the end of DXDisplay, so MyBL is already set here;
        ' every constant and scriplet entry routes its click to ContextConditionConstants.
        BL_DXMenuBuilder.Add_Parameters(MENU_ConditionConstants, MyBL.MyScript.UserConstants, AddressOf ContextConditionConstants)
        BL_DXMenuBuilder.Add_Scriplets(MENU_ConditionConstants, MyBL.MyScript.Scriplets, MyBL.MyScript.NORSANORScriplets, AddressOf ContextConditionConstants)

    End Sub
    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose

        ' Clearing the bindings stops these controls from reading or writing the item's properties
        ' once the form closes.
        RichTextBox_documentation.DataBindings.Clear()
        TextBox_Condition.DataBindings.Clear()
        Label_currentindex.DataBindings.Clear()


        ' MyBL stays Nothing if DXDisplay never ran, so the status removal is skipped then.
        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(Me)
            MyBL.DXstatus.RemoveControl(StatusStrip1)
        End If
    End Sub
    Private Sub ContextConditionConstants(Sender As Object, e As EventArgs)

        ' The menu item's Tag holds the text to insert at the caret position.
        Dim ConstantName As String = DirectCast(Sender, ToolStripMenuItem).Tag
        Dim Pos = TextBox_Condition.SelectionStart

        ' Assigning Text raises TextChanged, which stamps ConfigLastChanged unless the form is
        ' still loading.
        TextBox_Condition.Text = BL_DXMenuBuilder.InsertChosenMenuItemIntoScript(TextBox_Condition.Text, Pos, ConstantName)

    End Sub
    Private Sub RefreshScreen()
        If MyBL.LoopTable Is Nothing Then

            Button_LoopIndex.Visible = False
            Label_currentindex.Visible = False
            ComboBoxExitLoop.Visible = False
            LabelExitLoop.Visible = False

        Else
            Button_LoopIndex.Visible = True
            Label_currentindex.Visible = True
            ComboBoxExitLoop.Visible = True
            LabelExitLoop.Visible = True

            ' The first true case wins: DataRows Nothing shows no selection; 0 rows shows empty;
            ' CurrentRowIndex 3 with 10 rows gives "Current Index: 3 out of 10"; index 0 with 10
            ' rows falls to the last case.
            Select Case True

                Case MyBL.DXstatus.DataRows Is Nothing

                    Label_currentindex.Text = "No LoopTable record is currently selected"

                Case 0 = MyBL.DXstatus.DataRows

                    Label_currentindex.Text = "LoopTable has no records"

                Case 0 < MyBL.DXstatus.CurrentRowIndex

                    Label_currentindex.Text = $"Current Index: {MyBL.DXstatus.CurrentRowIndex} out of {MyBL.DXstatus.DataRows}"

                Case 0 < MyBL.DXstatus.DataRows

                    Label_currentindex.Text = $"No LoopTable Record selected (Out of {MyBL.DXstatus.DataRows} records)"

            End Select


        End If
    End Sub
    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)
    End Sub

    Private Sub ComboBox_LoopTable_SelectedValueChanged(sender As Object, e As EventArgs) Handles ComboBox_LoopTable.SelectedValueChanged
        ' Visibility follows MyBL.LoopTable, which only the commit handler below changes.
        RefreshScreen()

    End Sub
    Private Sub ComboBox_LoopTable_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox_LoopTable.SelectionChangeCommitted
        ' Only user commits write back; the blank first entry carries Nothing, so picking it
        ' clears LoopTable.
        MyBL.LoopTable = DirectCast(DirectCast(ComboBox_LoopTable.SelectedValue, CBI).ComboObject, _BLT_Table_BaseClass)
    End Sub
    Private Sub TextBox_Condition_MouseDown(sender As Object, e As MouseEventArgs) Handles TextBox_Condition.MouseDown

        If e.Button = MouseButtons.Right Then
            ' The menu opens at the click point, in the text box's coordinates.
            MENU_ConditionContext.Show(TextBox_Condition, New Point(e.X, e.Y))
        End If

    End Sub

    Private Sub ZoomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomToolStripMenuItem.Click
        ' The editor's returned text replaces the condition and flows to MyBL through the binding.
        TextBox_Condition.Text = NiceTextEditorForm.ShowMe(TextBox_Condition.Text, "Condition", False, New DXLanguageSQLCondition, MyBL)
    End Sub

    Private Sub Button_LoopIndex_Click(sender As Object, e As EventArgs) Handles Button_LoopIndex.Click

        ' The prompt is prefilled with the current index; Cancel and blank or non-numeric input
        ' all leave the index unchanged.
        Dim NewIndex = InputBox("Current Index (Enter 0 to initialize): ", "Setting New LoopTable Index", MyBL.DXstatus.CurrentRowIndex.ToString)

        ' Check if the dialog was canceled, or the input empty or not a number
        If NewIndex Is Nothing OrElse NewIndex.Trim() = "" OrElse Not IsNumeric(NewIndex) Then
            ' User clicked Cancel or entered nothing or no number, do nothing and return.
            Exit Sub
        End If

        ' CInt rounds non-integers to even: "2.5" becomes 2 and "3.5" becomes 4.
        MyBL.DXstatus.CurrentRowIndex = CInt(NewIndex)

        RefreshScreen()

    End Sub
    Private Sub ComboBoxGroupErrorIgnoreBehavior_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBoxGroupErrorBehavior.SelectionChangeCommitted

        ' With ValueMember set to ComboObject, SelectedValue is the enum value itself.
        MyBL.ErrorBehavior = CType(ComboBoxGroupErrorBehavior.SelectedValue, C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior)

    End Sub
    Private Sub ComboBoxLoopErrorIgnoreBehavior_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBoxExitLoop.SelectionChangeCommitted

        MyBL.ContinueLoopErrorBehavior = CType(ComboBoxExitLoop.SelectedValue, C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior)

    End Sub
    Private Sub TextBox_Condition_TextChanged(sender As Object, e As EventArgs) Handles TextBox_Condition.TextChanged
        If TextBox_Condition.Text Is Nothing Then Exit Sub
        If FormIsLoading Then Exit Sub
        ' The change time is stored in UTC.
        MyBL.ConfigLastChanged = Now.ToUniversalTime()
    End Sub

    Private Async Sub Button_CheckCondition_Click(sender As Object, e As EventArgs) Handles Button_CheckCondition.Click

        Dim End_error As String
        Try

            ' An empty condition is not checked; only the colour is reset.
            If TextBox_Condition.Text = "" Then
                TextBox_Condition.BackColor = Color.White
            Else

                ' The condition is first resolved through DXCP at DXStatementsOnly depth; an empty
                ' error string from the check means it is valid.
                End_error = MyBL.MyScript.MyIntDataConn.CheckExpression(MyBL, MyBL.DXCP(TextBox_Condition.Text, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), _BLCI_Connection_Interface.EnumExpressionType.Condition)

                If End_error = "" Then
                    ToolTip1.SetToolTip(TextBox_Condition, "OK")
                    TextBox_Condition.BackColor = Color.White
                    ' Only after the check passes is the condition evaluated and its result shown.
                    MessageBox.Show($"Condition is {Await MyBL.MyScript.MyIntDataConn.GetControlCondition(MyBL, MyBL.DXCP(TextBox_Condition.Text, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))}")
                Else
                    ToolTip1.SetToolTip(TextBox_Condition, End_error)
                    TextBox_Condition.BackColor = Color.Pink
                End If
            End If
        Catch ex As Exception
            ' Any exception from checking or evaluating is shown in the tooltip, the pink colour
            ' and a message box.
            ToolTip1.SetToolTip(TextBox_Condition, ex.Message)
            TextBox_Condition.BackColor = Color.Pink
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        FormIsLoading = True

        MyBL = CType(p_MyBL, BL_Group)
        RefreshScreen()

        ' Row index 0 marks uninitialised loop data, so the table is loaded, LastExecuted cleared
        ' and the status re-analysed; And evaluates both operands, so DXstatus is read even
        ' without a loop table.
        If MyBL.LoopTable IsNot Nothing And MyBL.DXstatus.CurrentRowIndex = 0 Then
            Await DirectCast(MyBL.DXstatus, C_DXSTATUS_Group).GetLoopDataTable(MyBL.LoopTable)

            DirectCast(MyBL.DXstatus, C_DXSTATUS_Group).LastExecuted = Nothing
            MyBL.DXstatus.Analyze()

        End If
        RichTextBox_documentation.DataBindings.Add("Text", MyBL, "Documentation")
        TextBox_Condition.DataBindings.Add("Text", MyBL, "Condition")

        Dim TableChoices As New List(Of CBI)
        ' The blank first entry lets the user choose no loop table.
        Dim cbi0 As New CBI With {.ComboName = "", .ComboObject = Nothing}
        TableChoices.Add(cbi0)
        TableChoices.AddRange(MyBL.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Select(Function(x) New CBI With {.ComboName = x.ObjectName, .ComboObject = x}))

        ComboBox_LoopTable.DataSource = TableChoices
        ComboBox_LoopTable.DisplayMember = "ComboName"


        Dim ChoicesX As New List(Of CBI)
        ChoicesX.Add(New CBI With {.ComboName = "Exit on any User or Technical Errors", .ComboObject = C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.StopOnAnyErrors})
        ChoicesX.Add(New CBI With {.ComboName = "Exit on Technical Errors only", .ComboObject = C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllUserErrors})
        ChoicesX.Add(New CBI With {.ComboName = "Exit on Abort Message only", .ComboObject = C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllErrors})

        ' A separate list copy keeps the two combo boxes from sharing one binding position, which
        ' would make their selections move together.
        Dim ChoicesY = ChoicesX.ToList

        ComboBoxGroupErrorBehavior.DataSource = ChoicesX
        ComboBoxGroupErrorBehavior.DisplayMember = "ComboName"
        ComboBoxGroupErrorBehavior.ValueMember = "ComboObject"
        ' The stored enum is matched as an integer; with no match FindIndex gives -1, which clears
        ' the selection.
        ComboBoxGroupErrorBehavior.SelectedIndex = ChoicesX.FindIndex(Function(x) CInt(x.ComboObject) = MyBL.ErrorBehavior)

        ComboBoxExitLoop.DataSource = ChoicesY
        ComboBoxExitLoop.DisplayMember = "ComboName"
        ComboBoxExitLoop.ValueMember = "ComboObject"
        ComboBoxExitLoop.SelectedIndex = ChoicesY.FindIndex(Function(x) CInt(x.ComboObject) = MyBL.ContinueLoopErrorBehavior)

        If MyBL.LoopTable IsNot Nothing Then
            ' The table entry is matched by reference to the item's LoopTable object.
            ComboBox_LoopTable.SelectedItem = TableChoices.Find(Function(x) x.ComboObject Is MyBL.LoopTable)
            ComboBoxExitLoop.Visible = True
            LabelExitLoop.Visible = True
        Else
            ComboBoxExitLoop.Visible = False
            LabelExitLoop.Visible = False
        End If


        ' These registrations are what DXClose removes.
        MyBL.DXstatus.UpdateControl(StatusStrip1)
        MyBL.DXstatus.UpdateControl(Me)

        Me.Show()


        ' Reset only after every control is filled, so later edits do stamp ConfigLastChanged.
        FormIsLoading = False
        Return True

    End Function

End Class
