''' <summary>
''' Dialog form that collects values for a list of parameters shown in TLP_Main, one per row. Each
''' input sits inside a panel in column 1 and is tagged with its parameter. Browse buttons keep
''' their target input in Tag and fill it from a file or directory dialog run through Invoke. OK
''' checks every required input, colours its cell red or white, and closes with DialogResult.OK only
''' when none is missing. Reset puts every input back to its parameter's default value.
''' </summary>
Public Class VUserParameterInput

    Public Delegate Function DelegateFileDialog(Title As String, DefaultValue As String) As String


    ''' <summary>
    ''' Order must match the rows of TLP_Main, because the OK handler reads row N for the Nth entry;
    ''' Nothing or an empty list makes OK close the dialog as Cancel.
    ''' </summary>
    Public UCs As List(Of BL_USERConstants)
    ''' <summary>
    ''' Read only by Reset, through null-conditional access, to get the script passed to
    ''' GetDefaultValue, so it may be Nothing.
    ''' </summary>
    Public MyDXStatus As C_DXSTATUS_BaseClass

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Me.VScroll = True

    End Sub

    ''' <summary>
    ''' Column 1 is where the OK and Reset handlers look, and both expect the input to be the first
    ''' child of this panel.
    ''' </summary>
    Private Shared Sub addPanel(ByVal Mgrid As TableLayoutPanel, ByVal inputfieldControl As Control, ByVal Pos As Integer)
        Dim Oorig As New Panel

        Oorig.Dock = DockStyle.Fill
        With Oorig
            .Controls.Add(inputfieldControl)
            .AutoScroll = True
        End With
        Mgrid.Controls.Add(Oorig, 1, Pos)
        With inputfieldControl
            ' With Dock set to Fill, layout sizes the control to the panel, so the bounds set
            ' below hold only until the next layout pass.
            .Dock = DockStyle.Fill
            .Top = 10
            .Left = 0
            .Height = Oorig.Height \ 2
            .Width = Oorig.Width
        End With
    End Sub

    ''' <summary>
    ''' The button's Tag holds the input control, and that control's Tag holds its parameter, whose
    ''' caption becomes the dialog title; the current text is the starting value, and an empty
    ''' result leaves the text unchanged.
    ''' </summary>
    Sub ClickedButtonOpen(ByVal sender As Object, ByVal eventargs As EventArgs)
        Dim mybutton As Control = CType(sender, Control)
        Dim TargetControl As Control = CType(mybutton.Tag, Control)
        If TargetControl IsNot Nothing Then
            Dim RES As String = Me.Invoke(New DelegateFileDialog(AddressOf GetOpenFileDialog), CType(TargetControl.Tag, BL_USERConstants).Caption, TargetControl.Text).ToString
            If RES <> "" Then
                TargetControl.Text = RES
            Else
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as ClickedButtonOpen, but with a directory picker.
    ''' </summary>
    Sub ClickedButtonLocateDirectory(ByVal sender As Object, ByVal eventargs As EventArgs)
        Dim mybutton As Control = CType(sender, Control)
        Dim TargetControl As Control = CType(mybutton.Tag, Control)
        If TargetControl IsNot Nothing Then
            Dim RES As String = Me.Invoke(New DelegateFileDialog(AddressOf GetOpenDirectoryFiledialog), CType(TargetControl.Tag, BL_USERConstants).Caption, TargetControl.Text).ToString
            If RES <> "" Then
                TargetControl.Text = RES
            Else
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as ClickedButtonOpen, but with a save dialog.
    ''' </summary>
    Sub ClickedButtonSave(ByVal sender As Object, ByVal eventargs As EventArgs)
        Dim mybutton As Control = CType(sender, Control)
        Dim TargetControl As Control = CType(mybutton.Tag, Control)
        If TargetControl IsNot Nothing Then
            Dim RES As String = Me.Invoke(New DelegateFileDialog(AddressOf GetSaveFileDialog), CType(TargetControl.Tag, BL_USERConstants).Caption, TargetControl.Text).ToString
            If RES <> "" Then
                TargetControl.Text = RES
            Else
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' These three helpers match DelegateFileDialog, so the click handlers can pass them to Invoke;
    ''' both file dialogs use an all-files filter.
    ''' </summary>
    Shared Function GetOpenFileDialog(Title As String, ByVal DefaultValue As String) As String
        Return V_File_Utility.OpenFileName(Title, "All Files (*.*)|*.*", DefaultValue)
    End Function
    Shared Function GetOpenDirectoryFiledialog(Title As String, ByVal DefaultValue As String) As String
        Return V_File_Utility.LocateDirectory(Title, DefaultValue)
    End Function
    Shared Function GetSaveFileDialog(Title As String, ByVal DefaultValue As String) As String
        Return V_File_Utility.SaveFileName(Title, "All Files (*.*)|*.*", DefaultValue)

    End Function

    Private Sub SelectDGRow(ByVal DGV As DataGridView, ByVal Rowindex As Integer)
        DGV.ClearSelection()
        ' Selects only for an index from 0 to Rows.Count - 2: with 5 rows, index 4 or -1 just
        ' clears the selection.
        If (Rowindex > -1 And Rowindex < DGV.Rows.Count - 1) Then
            DGV.CurrentCell = DGV.Rows(Rowindex).Cells(0)
            DGV.Rows(Rowindex).Selected = True
        End If

    End Sub


    Private Sub ToolStripButtonOK_Click(sender As Object, e As EventArgs) Handles ToolStripButtonOK.Click
        ' Row index in TLP_Main, kept in step with the position in UCs.
        Dim Count As Integer = 0
        If UCs Is Nothing OrElse UCs.Count = 0 Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If
        Dim foundmissing = False
        For Each UC As BL_USERConstants In UCs

            Dim Missing As Boolean = False
            If UC.Required Then
                Try
                    Select Case UC.InputType
                        Case BL_USERConstants.EnumInputType.CheckBox
                            ' Checked and Unchecked both count as answered; only the Indeterminate
                            ' state counts as missing.
                            Missing = CheckState.Indeterminate = CType(TLP_Main.GetControlFromPosition(1, Count).Controls(0), CheckBox).CheckState
                        Case BL_USERConstants.EnumInputType.ConnectionString, BL_USERConstants.EnumInputType.Selection, BL_USERConstants.EnumInputType.SSCustomerUID
                            Missing = CType(TLP_Main.GetControlFromPosition(1, Count).Controls(0), ComboBox).Text = ""
                        Case BL_USERConstants.EnumInputType.SSConnectionUID
                            Missing = CType(TLP_Main.GetControlFromPosition(1, Count).Controls(0), ComboBox).Text = ""
                        Case Else
                            Missing = DXC.NZ(TLP_Main.GetControlFromPosition(1, Count).Controls(0).Text, "") = ""

                    End Select
                    If Missing Then
                        ' Colours the panel in the cell rather than the input itself.
                        TLP_Main.GetControlFromPosition(1, Count).BackColor = Color.Red
                        foundmissing = True
                    Else
                        TLP_Main.GetControlFromPosition(1, Count).BackColor = Color.White
                    End If
                Catch ex As Exception
                    ' A failing check is logged and leaves Missing False, so on its own it does
                    ' not keep the dialog open.
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Invalid state" + ex.Message, C_Message.InteractionLevel.TechnicalForceInteraction)
                End Try
            End If
            ' Advances for every parameter, required or not, so the row index stays aligned.
            Count += 1
        Next

        If foundmissing = True Then
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ToolStripButtonCancel_Click(sender As Object, e As EventArgs) Handles ToolStripButtonCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Each input (the first child in column 1, tagged with its parameter) shows its parameter's
    ''' default value again, the way BL_UserParameterInput shows a parameter without a run-time value.
    ''' </summary>
    Private Sub ToolStripButton_reset_Click(sender As Object, e As EventArgs) Handles ToolStripButton_reset.Click
        ' Takes the first child of every column-1 cell; each of those must carry a
        ' BL_USERConstants in its Tag, or the cast below throws.
        For Each InputControl As Control In From Cell As Control In TLP_Main.Controls Where TLP_Main.GetColumn(Cell) = 1 Select Cell.Controls(0)
            Dim UC As BL_USERConstants = CType(InputControl.Tag, BL_USERConstants)
            Dim DefaultValue As String = UC.GetDefaultValue(MyDXStatus?.MyOwner?.MyScript)
            Select Case True
                Case TypeOf InputControl Is CheckBox
                    ' Nothing gives Indeterminate; blank, "false" or "no" in any case gives
                    ' Unchecked; any other value, such as "yes", gives Checked.
                    CType(InputControl, CheckBox).CheckState = If(DefaultValue Is Nothing, CheckState.Indeterminate, If(DefaultValue.Trim = "" Or DefaultValue.ToUpper = "FALSE" Or DefaultValue.ToUpper = "NO", CheckState.Unchecked, CheckState.Checked))
                Case TypeOf InputControl Is ComboBox
                    ' Matches the item whose ComboObject string equals the default; with no match,
                    ' SelectedItem becomes Nothing and the selection is cleared.
                    CType(InputControl, ComboBox).SelectedItem = CType(InputControl, ComboBox).Items.Cast(Of CBI).FirstOrDefault(Function(x) CStr(x.ComboObject) = DefaultValue)
                Case TypeOf InputControl Is DateTimePicker
                    Dim dt As Date
                    ' ExtraProperties is the exact parse format; a blank or unparseable default
                    ' leaves the current value as it is.
                    If DXC.NZ(DefaultValue, "").Trim > "" AndAlso Date.TryParseExact(DefaultValue, UC.ExtraProperties, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, dt) Then CType(InputControl, DateTimePicker).Value = dt
                    ' For an optional picker, the checkbox is ticked only when the default is not
                    ' blank.
                    If Not UC.Required Then CType(InputControl, DateTimePicker).Checked = DXC.NZ(DefaultValue, "").Trim > ""
                Case Else
                    ' Secrets are shown decrypted, as when the dialog was built.
                    If DefaultValue IsNot Nothing AndAlso (UC.InputType = BL_USERConstants.EnumInputType.DXPassword Or UC.Key.StartsWith("ENCRYPTED", StringComparison.InvariantCultureIgnoreCase)) Then DefaultValue = BL_DXSecurityAES.DecryptPassword(DefaultValue, "DX", Nothing)
                    InputControl.Text = DefaultValue
            End Select
        Next
    End Sub

    Sub ActivatedXStatus(sender As Object, e As EventArgs) Handles Me.Activated
        ' Set on every activation, so the dialog stays above other windows while it is open.
        Me.TopMost = True
    End Sub

End Class
