''' <summary>
''' Builds a modal parameter-entry form at run time from a list of BL_USERConstants, one
''' label-and-input row per non-output constant. It shows the form on the main form's thread and
''' copies the edited values back into each constant's _RunTimeValue. The four public GetInput
''' overloads accept a list of ParameterKeyPair, a single pair, a list of constants or a single
''' constant, and turn each into the list that ParameterUserInput expects. The two pair overloads
''' then copy the results back into each pair's Value. ParameterUserInput uses AddFilePanel and
''' addPanel to place each input in column 1 of TLP_Main, at the row index it later reads back with
''' GetControlFromPosition. The build loop and the read-back loop must therefore advance the row
''' counter in exactly the same way.
''' </summary>
Public Class BL_UserParameterInput

    ''' <summary>
    ''' Builds a two-column sub-panel split 85/15 that holds a text box prefilled with the old or
    ''' default value and a Find button. It places the panel at column 1, row Pos of Mgrid and
    ''' returns the text box, not the panel. The button's Tag points at the text box, so the form's
    ''' handler can write the chosen path into it. File uses ClickedButtonOpen and Directory uses
    ''' ClickedButtonLocateDirectory; any other InputType gets a button with no click handler.
    ''' </summary>
    Private Shared Function AddFilePanel(MainForm As VUserParameterInput, Mgrid As TableLayoutPanel, InputType As BL_USERConstants.EnumInputType, MyOldOrDefaultValue As String, Pos As Integer) As Control
        Dim FilePanel As New TableLayoutPanel
        FilePanel.ColumnCount = 2
        FilePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 85))
        FilePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        FilePanel.CellBorderStyle = TableLayoutPanelCellBorderStyle.Single
        FilePanel.Dock = DockStyle.Fill

        Dim FNTxtBox As New TextBox
        FNTxtBox.Text = MyOldOrDefaultValue
        FNTxtBox.BackColor = Color.Azure
        FNTxtBox.Multiline = True
        FNTxtBox.WordWrap = True
        ' The text box is added before the button, so it is Controls(0) of this panel, which is
        ' how the read-back loop in ParameterUserInput reaches the entered path.
        FilePanel.Controls.Add(FNTxtBox, 0, 0)
        Dim but As New Button
        FilePanel.Controls.Add(but, 1, 0)
        but.Dock = DockStyle.Fill
        but.Text = "Find"
        Select Case InputType
            Case BL_USERConstants.EnumInputType.File
                AddHandler but.Click, AddressOf MainForm.ClickedButtonOpen
            Case BL_USERConstants.EnumInputType.Directory
                AddHandler but.Click, AddressOf MainForm.ClickedButtonLocateDirectory
        End Select
        but.Tag = FNTxtBox
        Mgrid.Controls.Add(FilePanel, 1, Pos)

        FNTxtBox.Dock = DockStyle.Fill

        Return FNTxtBox
    End Function

    ''' <summary>
    ''' Wraps one input control in an auto-scrolling Panel placed at column 1, row Pos of Mgrid, so
    ''' the grid cell holds a container whose Controls(0) is the input; the read-back loop depends
    ''' on that shape.
    ''' </summary>
    Private Shared Sub addPanel(Mgrid As TableLayoutPanel, inputfieldControl As Control, Pos As Integer)
        Dim pa As Panel

        pa = New Panel
        pa.Dock = DockStyle.Fill
        With pa
            .Controls.Add(inputfieldControl)
            .AutoScroll = True
        End With
        Mgrid.Controls.Add(pa, 1, Pos)
        inputfieldControl.Dock = DockStyle.Fill
        ' Dock was set to Fill just above, so the docking layout decides the control's final
        ' bounds; these explicit values only describe its starting geometry.
        inputfieldControl.Top = 10
        inputfieldControl.Left = 0
        inputfieldControl.Height = pa.Height \ 2
        inputfieldControl.Width = pa.Width
    End Sub

    ''' <summary>
    ''' Converts each ParameterKeyPair into a BL_USERConstants through SDParameterMetadata and runs
    ''' the dialog. On success it writes each constant's _RunTimeValue back into the pair whose Name
    ''' equals the constant's Key. Only the copy-back step is inside the Try, so exceptions raised
    ''' while converting or showing the dialog reach the caller.
    ''' </summary>
    Public Shared Async Function GetInput(Partition As String, Parameters As List(Of ParameterKeyPair),
                                    DisplayOnly As Boolean, Optional DXStatus As C_DXSTATUS_BaseClass = Nothing) As Task(Of Boolean)
        Dim UCs As List(Of BL_USERConstants)

        UCs = Parameters.Select(Function(x) SDParameterMetadata.GetDXConstantFromParameterKeyPair(x)).ToList
        If Await ParameterUserInput(Partition, UCs, DisplayOnly, DXStatus) Then
            'Copy Data between Input parameters in VUserparameter to Script Parameters
            Try
                For Each UC As BL_USERConstants In UCs
                    Dim ParamPair As ParameterKeyPair
                    ' Pairs are matched by Name; when names repeat, FirstOrDefault means only the
                    ' first matching pair receives the value.
                    ParamPair = Parameters.FirstOrDefault(Function(x) x.Name = UC.Key)
                    ' A constant with no matching pair is reported as an abort message below and
                    ' turns the whole result into False.
                    If ParamPair Is Nothing Then Throw New Exception("Parameter inconsistency")
                    ParamPair.Value = UC._RunTimeValue
                Next
                Return True
            Catch ex As Exception
                ' Errors are logged to the global DX.ScriptWorker.DXStatus rather than to the
                ' DXStatus argument.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Single-pair form: the pair is wrapped in a one-element list, and Value is updated only when
    ''' the dialog returns True; any exception is logged as an abort and mapped to False.
    ''' </summary>
    Public Shared Async Function GetInput(Partition As String, Parameter As ParameterKeyPair,
                    DisplayOnly As Boolean, Optional DXStatus As C_DXSTATUS_BaseClass = Nothing) As Task(Of Boolean)
        Dim UCs As List(Of BL_USERConstants)

        Dim Res As Boolean
        Try
            UCs = New List(Of BL_USERConstants)
            UCs.Add(SDParameterMetadata.GetDXConstantFromParameterKeyPair(Parameter))
            Res = Await ParameterUserInput(Partition, UCs, DisplayOnly, DXStatus)
            If Res Then Parameter.Value = UCs.First._RunTimeValue
            Return Res
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The caller's own list is passed through, so the caller's constants receive the edited
    ''' _RunTimeValue values in place.
    ''' </summary>
    Public Shared Async Function GetInput(Partition As String, UCs As List(Of BL_USERConstants),
                        DisplayOnly As Boolean, Optional DXStatus As C_DXSTATUS_BaseClass = Nothing) As Task(Of Boolean)
        Try
            Return Await ParameterUserInput(Partition, UCs, DisplayOnly, DXStatus)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Single-constant form; the constant object itself is updated in place by ParameterUserInput.
    ''' </summary>
    Public Shared Async Function GetInput(Partition As String, UC As BL_USERConstants,
                        DisplayOnly As Boolean, Optional DXStatus As C_DXSTATUS_BaseClass = Nothing) As Task(Of Boolean)
        Dim UCs As List(Of BL_USERConstants)
        Try
            UCs = New List(Of BL_USERConstants)
            UCs.Add(UC)
            Return Await ParameterUserInput(Partition, UCs, DisplayOnly, DXStatus)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one grid row per input constant, shows the dialog, and on OK reads every row back
    ''' into the constants. It returns False on Cancel, on OK in display-only mode, or when the
    ''' customer connection lookup fails before the dialog is shown. Any other dialog result skips
    ''' the read-back but still reaches Return True. Exceptions are rethrown after the form is
    ''' disposed and the script status is analyzed.
    ''' </summary>
    Private Shared Async Function ParameterUserInput(Partition As String, UserConstants As List(Of BL_USERConstants),
                                        DisplayOnly As Boolean, Optional DXStatus As C_DXSTATUS_BaseClass = Nothing) As Task(Of Boolean)
        Dim UCs As List(Of BL_USERConstants)
        Dim ConnCache As List(Of C_Message)
        Dim FormHeight As Integer
        Dim UScount As Integer
        Dim VUserInput As New VUserParameterInput
        ' Output constants are filtered out, and row numbers refer to positions in this filtered
        ' list, not in UserConstants.
        UCs = UserConstants.Where(Function(x) Not x.IsOutput).ToList
        ConnCache = New List(Of C_Message)

        ' Without an explicit status object, messages go to the script worker's shared status.
        If DXStatus Is Nothing Then DXStatus = DX.ScriptWorker.DXStatus
        Try
            Dim labelFont As Font = New Font(VUserInput.Font, FontStyle.Bold)

            VUserInput.UCs = UCs
            VUserInput.MyDXStatus = DXStatus
            VUserInput.Text = "Script Parameters"
            ' Height grows by 50 px per row plus a fixed 123 px; for example, three parameters
            ' give 50*3+123 = 273 px.
            FormHeight = 50 * UCs.Count + 123
            VUserInput.Height = FormHeight
            VUserInput.Width = 850

            Dim Mgrid As TableLayoutPanel
            Mgrid = VUserInput.TLP_Main
            ' The label column is fixed at 200 px, and the input column takes the remaining width.
            Mgrid.ColumnStyles(0).Width = 200
            Mgrid.ColumnStyles(0).SizeType = SizeType.Absolute
            Mgrid.ColumnCount = 2
            Mgrid.RowCount = UCs.Count
            UScount = 0
            With Mgrid
                .Padding = New Padding With {.All = 20}
                .VerticalScroll.Enabled = True
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.OutsetPartial
            End With

            For Each UC As BL_USERConstants In UCs
                ' A constant without a runtime value falls back to its default, resolved against
                ' the owning script when the status chain leads to one, otherwise with Nothing.
                Dim RunTimeValue As String = UC._RunTimeValue
                If RunTimeValue Is Nothing Then
                    If DXStatus IsNot Nothing AndAlso DXStatus.MyOwner IsNot Nothing AndAlso DXStatus.MyOwner.MyScript IsNot Nothing Then
                        RunTimeValue = UC.GetDefaultValue(DXStatus.MyOwner.MyScript)
                    Else
                        RunTimeValue = UC.GetDefaultValue(Nothing)
                    End If
                End If
                ' Row styles that already exist on the grid are reused and reset; missing ones are
                ' added. Either way, every row ends up with an absolute height of 50 px.
                If Mgrid.RowStyles.Count <= UScount Then ' Row styles have not already been set
                    Mgrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
                Else
                    Mgrid.RowStyles(UScount).Height = 50
                    Mgrid.RowStyles(UScount).SizeType = SizeType.Absolute
                End If

                Dim labelPar As Label = New Label()
                ' The caption falls back to Key when Caption is Nothing.
                labelPar.Text = If(UC.Caption, UC.Key)
                labelPar.TextAlign = ContentAlignment.MiddleRight
                labelPar.Dock = DockStyle.Fill
                Mgrid.Controls.Add(labelPar, 0, UScount)
                ' Required parameters get the bold label font.
                labelPar.Font = If(UC.Required, labelFont, VUserInput.Font)

                Dim MultiLine As Boolean
                Dim inputfield As Control
                Select Case UC.InputType
                    Case BL_USERConstants.EnumInputType.None, BL_USERConstants.EnumInputType.ScripletDefaulted, BL_USERConstants.EnumInputType.Text, BL_USERConstants.EnumInputType.DXPassword
                        ' Password-type constants and keys starting with "ENCRYPTED" in any case,
                        ' such as "EncryptedToken", get a masked box. Their stored value is
                        ' decrypted for display, and the read-back step encrypts it again.
                        MultiLine = True = (UC.InputType = BL_USERConstants.EnumInputType.DXPassword Or UC.Key.StartsWith("ENCRYPTED", StringComparison.InvariantCultureIgnoreCase))
                        If MultiLine Then
                            Dim XMultilineTxtBox As New TextBox
                            XMultilineTxtBox.Multiline = True
                            XMultilineTxtBox.ScrollBars = ScrollBars.Horizontal
                            XMultilineTxtBox.PasswordChar = "*"c
                            XMultilineTxtBox.TextAlign = HorizontalAlignment.Left
                            XMultilineTxtBox.Padding = New Padding(0, 80, 0, 80)
                            XMultilineTxtBox.Anchor = AnchorStyles.Bottom

                            inputfield = XMultilineTxtBox
                            If RunTimeValue IsNot Nothing Then RunTimeValue = BL_DXSecurityAES.DecryptPassword(RunTimeValue, "DX", Nothing)
                        Else
                            ' Non-secret values that contain a line feed get a plain multiline
                            ' box.
                            MultiLine = True = (RunTimeValue IsNot Nothing AndAlso RunTimeValue.Contains(vbLf, StringComparison.InvariantCultureIgnoreCase))
                            If MultiLine Then
                                Dim XMultilineTxtBox As New TextBox
                                XMultilineTxtBox.Multiline = True
                                XMultilineTxtBox.TextAlign = HorizontalAlignment.Left
                                XMultilineTxtBox.Padding = New Padding(0, 80, 0, 80)
                                XMultilineTxtBox.Anchor = AnchorStyles.Bottom

                                inputfield = XMultilineTxtBox
                            Else
                                ' Single-line values longer than 100 characters get a
                                ' word-wrapping box; a 101-character value lands here, and a
                                ' 100-character one does not.
                                MultiLine = True = (RunTimeValue IsNot Nothing AndAlso RunTimeValue.Length > 100)
                                If MultiLine Then
                                    Dim XMultilineTxtBox As New TextBox
                                    XMultilineTxtBox.Multiline = True
                                    XMultilineTxtBox.ScrollBars = ScrollBars.Horizontal
                                    XMultilineTxtBox.WordWrap = True
                                    XMultilineTxtBox.TextAlign = HorizontalAlignment.Left
                                    XMultilineTxtBox.Padding = New Padding(0, 80, 0, 80)
                                    XMultilineTxtBox.Anchor = AnchorStyles.Bottom

                                    inputfield = XMultilineTxtBox
                                Else
                                    Dim XMultilineTxtBox As New TextBox
                                    XMultilineTxtBox.Multiline = True
                                    XMultilineTxtBox.ScrollBars = ScrollBars.Horizontal
                                    XMultilineTxtBox.TextAlign = HorizontalAlignment.Left
                                    XMultilineTxtBox.Padding = New Padding(0, 80, 0, 80)
                                    XMultilineTxtBox.Anchor = AnchorStyles.Bottom

                                    inputfield = XMultilineTxtBox
                                End If
                            End If
                        End If
                        ' The text is assigned only after the control is placed in its panel.
                        addPanel(Mgrid, inputfield, UScount)
                        inputfield.Text = RunTimeValue
                        If UC.InputType = BL_USERConstants.EnumInputType.ScripletDefaulted Then
                            inputfield.Enabled = False
                        End If
                    Case BL_USERConstants.EnumInputType.Number
                        Dim nud As New NumericUpDown
                        nud.TextAlign = HorizontalAlignment.Left
                        ' The spinner's range is limited to the Int32 range.
                        nud.Maximum = Integer.MaxValue
                        nud.Minimum = Integer.MinValue
                        ' Non-blank ExtraProperties holds the number of decimal places; for
                        ' example, "2" shows two decimals.
                        If DXC.NZ(UC.ExtraProperties, "").Trim > "" Then nud.DecimalPlaces = CInt(UC.ExtraProperties)
                        inputfield = nud
                        addPanel(Mgrid, inputfield, UScount)
                        inputfield.Text = RunTimeValue
                        If UC.InputType = BL_USERConstants.EnumInputType.ScripletDefaulted Then
                            inputfield.Enabled = False
                        End If
                    Case BL_USERConstants.EnumInputType.DateTime
                        Dim datetimepicker As New DateTimePicker

                        datetimepicker.Format = DateTimePickerFormat.Custom
                        ' The same ExtraProperties pattern is used to display the date and to
                        ' parse the stored value, so stored text must match that pattern exactly.
                        datetimepicker.CustomFormat = UC.ExtraProperties
                        ' Optional dates get a checkbox on the picker; an unchecked box is read
                        ' back as Nothing.
                        datetimepicker.ShowCheckBox = Not UC.Required
                        inputfield = datetimepicker

                        If DXC.NZ(RunTimeValue, "").Trim > "" Then
                            Dim dt As Date
                            ' TryParseExact leaves dt at MinValue when parsing fails, and in that
                            ' case the picker keeps its initial value instead of taking the stored
                            ' one.
                            dt = Date.MinValue
                            Date.TryParseExact(RunTimeValue, UC.ExtraProperties, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, dt)
                            If dt <> Date.MinValue Then datetimepicker.Value = dt
                            If Not UC.Required Then datetimepicker.Checked = True
                        Else
                            If Not UC.Required Then datetimepicker.Checked = False
                        End If
                        addPanel(Mgrid, inputfield, UScount)

                    ' Selection and ConnectionString share this combo; DropDownList allows only
                    ' the listed items.
                    Case BL_USERConstants.EnumInputType.Selection, BL_USERConstants.EnumInputType.ConnectionString
                        Dim cbx As New ComboBox
                        cbx.Height = 50
                        cbx.DropDownStyle = ComboBoxStyle.DropDownList
                        Dim list As String

                        list = DXC.NZ(UC.ExtraProperties, "").Trim

                        Dim blist As List(Of CBI)
                        blist = New List(Of CBI)
                        ' A JSON object lists display names with stored values. For example,
                        ' {"Low":"1","High":"2"} shows Low and High, stores "1" and "2", and
                        ' preselects the item whose stored value equals the current value.
                        If (list.StartsWith("{") AndAlso list.EndsWith("}")) Then
                            Dim jd As System.Text.Json.JsonDocument
                            jd = System.Text.Json.JsonDocument.Parse(list)
                            For Each i As System.Text.Json.JsonProperty In jd.RootElement.EnumerateObject()
                                Dim ccbi As New CBI
                                ccbi.ComboName = i.Name
                                ccbi.ComboObject = i.Value.ToString
                                blist.Add(ccbi)
                            Next
                            jd.Dispose()
                            cbx.Items.AddRange(blist.ToArray)
                            If RunTimeValue IsNot Nothing AndAlso RunTimeValue.Trim <> "" Then
                                cbx.SelectedItem = blist.Find(Function(x) x.ComboObject.ToString = RunTimeValue)
                            End If
                        Else
                            ' Any other text is split by DXStatement.GetArguments, and each item
                            ' uses the same string as name and value. FindStringExact matches the
                            ' items' display text and returns -1 when nothing matches, which
                            ' leaves no selection.
                            blist = DXStatement.GetArguments(list).Select(Function(x) New CBI With {.ComboName = x, .ComboObject = x}).ToList
                            cbx.Items.AddRange(blist.ToArray)
                            cbx.SelectedIndex = cbx.FindStringExact(RunTimeValue)
                        End If
                        inputfield = cbx
                        addPanel(Mgrid, inputfield, UScount)


                    Case BL_USERConstants.EnumInputType.SSConnectionUID
                        'SSConnectionUID is a parameter that takes value from one input parameter in the
                        'user input form and passes it to the actual script
                        Dim extraProps As String()
                        Dim MySSConnection As String
                        Dim MyOrgUnit As SmartDataCustomer
                        Dim Mycco As CustomerConnection

                        ' ExtraProperties holds comma-separated values: the first is the
                        ' connection kind, and the second is the connection type name used to
                        ' filter customer connections below.
                        extraProps = UC.ExtraProperties.Split(",")
                        If extraProps Is Nothing OrElse extraProps.Length = 0 Then
                            ' Skipping a row leaves its grid cell empty, and the read-back loop
                            ' steps over empty cells with the same counter increment.
                            UScount += 1
                            Continue For
                        Else
                            ' Local directory and local database kinds are edited as a path:
                            ' LocalDirectory gets a folder picker and LocalDatabase a file picker.
                            If extraProps(0) = _BLC_Connection_BaseClass.EnumConnectionKind.LocalDirectory.ToString OrElse
                                                extraProps(0) = _BLC_Connection_BaseClass.EnumConnectionKind.LocalDatabase.ToString Then
                                inputfield = AddFilePanel(VUserInput, Mgrid, If(extraProps(0) = _BLC_Connection_BaseClass.EnumConnectionKind.LocalDirectory.ToString, BL_USERConstants.EnumInputType.Directory, BL_USERConstants.EnumInputType.File), RunTimeValue, UScount)
                                UScount += 1
                                ' Continue For skips the shared Tag and Enabled step below, so Tag
                                ' is set here and Enabled keeps the text box's default.
                                inputfield.Tag = UC
                                Continue For

                            Else
                                ' Customer connections are listed only when the partition name
                                ' starts with "Org" (ignoring case); otherwise an error is logged
                                ' and the row stays empty.
                                If Not Partition.StartsWith("Org", StringComparison.InvariantCultureIgnoreCase) Then
                                    DXStatus.Add(C_Message.Level.xError, $"You may not access Customer Connections in a Script. Please assign Script to a Process Type first ({UC.Key})", C_Message.InteractionLevel.TechnicalForceInteraction)
                                    UScount += 1
                                    Continue For
                                End If
                                ' The customer's object key is addressed as the partition name
                                ' repeated on both sides of "#".
                                MySSConnection = Partition & "#" & Partition
                                Dim MyOrgKey As SSObjectKey = SSObjectKey.GetObjectKey(MySSConnection)
                                If MyOrgKey Is Nothing Then
                                    DXStatus.Add(C_Message.Level.xError, $"Unable to get customer for connection parameter ({UC.Key})", C_Message.InteractionLevel.TechnicalForceInteraction)
                                    ' A failed customer lookup ends the whole call with False
                                    ' before the dialog is shown; the Finally blocks still dispose
                                    ' the form.
                                    Return False
                                End If

                                MyOrgUnit = Await MyOrgKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                If MyOrgUnit Is Nothing Then
                                    DXStatus.Add(C_Message.Level.xError, $"Unable to retrieve customer for connection parameter ({UC.Key})", C_Message.InteractionLevel.TechnicalForceInteraction)
                                    Return False
                                End If

                                Dim SSobjects As SSAPI.ResponseObjectKeys
                                ' Fetches every "Connection" key in the customer's partition; any
                                ' API status other than OK ends the call with False.
                                SSobjects = Await SSAPI.GetSSObjectKeyListAsync(MyOrgKey.AsPartition, "Connection", "")
                                If SSobjects.APIStatus <> SSAPI.EnumAPIStatus.OK Then
                                    DXStatus.Add(C_Message.Level.xError, $"Unable to retrieve connections ({SSobjects.APIStatus})", C_Message.InteractionLevel.TechnicalForceInteraction)
                                    Return False
                                End If

                                Dim x As New ComboBox
                                x.Height = 50
                                x.DropDownStyle = ComboBoxStyle.DropDownList
                                Dim bindl As List(Of CBI)
                                Dim Currentbi As CBI
                                bindl = New List(Of CBI)

                                For Each item As SSObjectKey In SSobjects.ListofKeys
                                    ' Each connection object is loaded one at a time, so the time
                                    ' taken grows with the number of connections in the partition.
                                    Mycco = Await item.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)

                                    ' Only active connections are kept whose type name equals the
                                    ' second ExtraProperties entry, ignoring case and surrounding
                                    ' spaces.
                                    If Mycco.ConnectionTypeName.Trim.Equals(UC.ExtraProperties.Split(","c)(1).Trim, StringComparison.OrdinalIgnoreCase) And
                                        item.KeyStatus = _SSObject.EnumGenericStatus.Active.ToString Then
                                        ' The combo shows the key name and stores the key string,
                                        ' which becomes the runtime value.
                                        Currentbi = New CBI With {.ComboName = item.KeyName, .ComboObject = item.ToKeyString}
                                        bindl.Add(Currentbi)
                                    End If
                                Next

                                Dim comboBoxItems As List(Of CBI)
                                comboBoxItems = bindl.ToList

                                ' Optional parameters get a trailing blank entry whose object is
                                ' Nothing; choosing it clears the value on read-back.
                                If Not UC.Required Then comboBoxItems.Add(New CBI With {.ComboName = "", .ComboObject = Nothing})
                                Dim MyConnObj As CBI
                                x.Items.AddRange(comboBoxItems.ToArray)
                                inputfield = x
                                addPanel(Mgrid, inputfield, UScount)

                                ' VB string comparison treats Nothing as empty, so an optional
                                ' parameter with no current value preselects the blank entry.
                                MyConnObj = x.Items.Cast(Of CBI)().FirstOrDefault(Function(y) CStr(y.ComboObject) = RunTimeValue)

                                ' No match leaves the combo with nothing selected, and read-back
                                ' then keeps the old value.
                                x.SelectedIndex = If(MyConnObj Is Nothing, -1, x.Items.IndexOf(MyConnObj))
                            End If

                        End If
                    Case BL_USERConstants.EnumInputType.CheckBox
                        Dim cb As New CheckBox

                        cb.Padding = New Padding(0, 0, 0, 0)

                        ' Three-state mode lets a missing value be shown as Indeterminate,
                        ' distinct from an explicit false.
                        cb.ThreeState = True
                        inputfield = cb
                        If RunTimeValue Is Nothing Then
                            cb.CheckState = CheckState.Indeterminate
                        Else
                            ' An empty or blank value, "FALSE" or "NO" (any case) unchecks the
                            ' box, and any other text checks it. For example, the stored " " trims
                            ' to "" and is unchecked, while "X" is checked.
                            cb.Checked = Not (RunTimeValue.Trim = "" Or RunTimeValue.ToUpper = "FALSE" Or RunTimeValue.ToUpper = "NO")
                        End If
                        addPanel(Mgrid, inputfield, UScount)

                    Case BL_USERConstants.EnumInputType.File
                        ' Only the File kind gets a file panel here; the returned text box goes
                        ' through the shared Enabled and Tag step.
                        inputfield = AddFilePanel(VUserInput, Mgrid, UC.InputType, RunTimeValue, UScount)
                    Case Else
                        ' Other input kinds get a label but an empty input cell, which the
                        ' read-back loop skips.
                        UScount += 1
                        Continue For
                End Select

                ' Display-only mode and ScripletDefaulted rows disable the input; everything else
                ' is editable.
                inputfield.Enabled = Not DisplayOnly AndAlso UC.InputType <> BL_USERConstants.EnumInputType.ScripletDefaulted
                inputfield.Tag = UC
                UScount += 1
            Next

            ' In display-only mode the Cancel button is hidden, and OK still returns False below,
            ' so nothing is written back.
            If DisplayOnly Then VUserInput.ToolStripButtonCancel.Visible = False

            VUserInput.AutoSize = False
            ' The computed size becomes the minimum size, so the user can enlarge the form but not
            ' shrink it below its starting size.
            VUserInput.MinimumSize = New Size(VUserInput.Width, VUserInput.Height)
            VUserInput.AutoSizeMode = AutoSizeMode.GrowAndShrink
            VUserInput.StartPosition = FormStartPosition.CenterParent
            VUserInput.TopMost = True
            Dim DialogResult As DialogResult
            Try
                ' ShowDialog is marshalled onto the main form's UI thread with Invoke, because
                ' this async method may resume on another thread; the main form owns the dialog.
                DialogResult = DX.MainForm.Invoke(Function() VUserInput.ShowDialog(DX.MainForm))

                Select Case DialogResult
                    Case Windows.Forms.DialogResult.Cancel
                        Return False
                    Case Windows.Forms.DialogResult.OK
                        If DisplayOnly Then Return False
                        ' The row counter restarts at zero so the read-back walks the rows in the
                        ' same order they were built.
                        UScount = 0

                    Case Else
                        Exit Try
                End Select

                Dim xctrl As Control
                For Each UC As BL_USERConstants In UCs
                    ' Column 1 holds a wrapper panel in every case, and the actual input is its
                    ' Controls(0).
                    xctrl = Mgrid.GetControlFromPosition(1, UScount)
                    If xctrl Is Nothing Then
                        UScount += 1
                        Continue For
                    End If
                    Select Case UC.InputType
                        Case BL_USERConstants.EnumInputType.CheckBox
                            ' The value is stored as "X" or a single space. CheckBox.Checked is
                            ' True for Indeterminate too, so an untouched undetermined box is read
                            ' back as "X".
                            UC._RunTimeValue = If(DirectCast(xctrl.Controls(0), CheckBox).Checked, "X", " ").ToString
                        Case BL_USERConstants.EnumInputType.Selection
                            Dim Ccbi As CBI
                            Ccbi = CType(DirectCast(xctrl.Controls(0), ComboBox).SelectedItem, CBI)
                            ' A Selection combo with nothing selected keeps the constant's
                            ' previous value.
                            If Ccbi Is Nothing Then UScount += 1 : Continue For
                            If Ccbi.ComboObject Is Nothing Then
                                UC._RunTimeValue = Nothing
                            Else
                                UC._RunTimeValue = Ccbi.ComboObject.ToString
                            End If

                        Case BL_USERConstants.EnumInputType.SSConnectionUID
                            ' A TextBox here means the row was built as a local directory or
                            ' database path.
                            If TypeOf xctrl.Controls(0) Is TextBox Then
                                UC._RunTimeValue = DXC.NZ(xctrl.Controls(0).Text, "")
                                ' The connection object, when present, mirrors the runtime value
                                ' so the script sees the same choice.
                                If UC.ConnectionObject IsNot Nothing Then UC.ConnectionObject.RunTimeParameterValue = UC._RunTimeValue
                                UScount += 1 : Continue For
                            End If
                            Dim Ccbi As CBI
                            Ccbi = CType(DirectCast(xctrl.Controls(0), ComboBox).SelectedItem, CBI)
                            If Ccbi Is Nothing Then UScount += 1 : Continue For
                            If Ccbi.ComboObject Is Nothing Then
                                UC._RunTimeValue = Nothing
                                If UC.ConnectionObject IsNot Nothing Then UC.ConnectionObject.RunTimeParameterValue = Nothing
                            Else
                                UC._RunTimeValue = Ccbi.ComboObject.ToString
                                If UC.ConnectionObject IsNot Nothing Then UC.ConnectionObject.RunTimeParameterValue = Ccbi.ComboObject.ToString
                            End If
                            If UC.ConnectionObject IsNot Nothing Then
                                Dim success As Boolean
                                ' Resolves the cloud object for the chosen connection. A failure
                                ' is logged silently, and only when the connection is marked
                                ' Required; the read-back continues either way.
                                success = Await UC.ConnectionObject.GetCurrentCloudObjectForThisConnection(False)
                                If Not success And UC.ConnectionObject.Required Then
                                    DXStatus.Add(C_Message.Level.xError, $"Unable to get Cloud Connection Object for {UC.ConnectionObject.ObjectName} ", C_Message.InteractionLevel.TechnicalSilent)
                                End If
                            End If

                        ' ScripletDefaulted values are never read back and keep their existing
                        ' runtime value.
                        Case BL_USERConstants.EnumInputType.ScripletDefaulted

                        Case BL_USERConstants.EnumInputType.DateTime
                            ' An optional picker left unchecked yields Nothing; otherwise the
                            ' picker's text in the custom format is stored.
                            If Not UC.Required And Not CType(xctrl.Controls(0), DateTimePicker).Checked Then
                                UC._RunTimeValue = Nothing
                            Else
                                UC._RunTimeValue = DXC.NZ(xctrl.Controls(0).Text, "")
                            End If
                        ' Text, None, DXPassword, Number, ConnectionString and File rows arrive
                        ' here and are read through the control's Text, which for a combo is its
                        ' displayed text.
                        Case Else 'Text, number list
                            ' Secret values are encrypted again before storage, and a blank secret
                            ' becomes Nothing rather than an encrypted empty string.
                            If UC.Key.ToUpper.StartsWith("ENCRYPTED") Or UC.InputType = BL_USERConstants.EnumInputType.DXPassword Then
                                If xctrl.Controls(0).Text Is Nothing OrElse xctrl.Controls(0).Text.Trim = "" Then
                                    UC._RunTimeValue = Nothing
                                Else
                                    UC._RunTimeValue = BL_DXSecurityAES.EncryptPassword(DXC.NZ(xctrl.Controls(0).Text, "").ToString, "DX")
                                End If
                            Else
                                UC._RunTimeValue = DXC.NZ(xctrl.Controls(0).Text, "")
                            End If
                    End Select

                    UScount += 1
                Next
            Catch ex As Exception
                Throw
            Finally
                ' The script status is analyzed after the dialog whatever its outcome, and the
                ' form is disposed here and again in the outer Finally.
                If DXStatus.MyDXScriptStatus IsNot Nothing Then DXStatus.MyDXScriptStatus.Analyze()
                If VUserInput IsNot Nothing Then VUserInput.Dispose()

            End Try

            ' Reached after an OK read-back or after a dialog result other than OK or Cancel.
            Return True
        Catch ex As Exception
            Throw
        Finally
            If VUserInput IsNot Nothing Then VUserInput.Dispose()
        End Try


    End Function

End Class
