' Shared Windows Forms helpers for grids, forms and object names. Clipboard text is pasted into a
' grid row by row and cell by cell, and the grid's BindingSource or DataView grows when the paste
' runs past its end. Grid content can be copied into a string DataTable or searched with one
' wrap-around. Controls are enabled either from a property's browsable result or from a lock
' check, and CheckLock calls EnableControls only when the lock state flips. The one shared field
' carries the last search text between FindValueinDVG calls.
Imports System.Reflection
Public Class MiscUIUtilities
    ''' <summary>
    ''' This value is shared by every grid and form in the process; it prefills the next search
    ''' prompt and is replaced only by a non-empty search.
    ''' </summary>
    Public Shared RememberValueToFind As String
    Public Shared Sub DoubleBuffer(ByVal dgv As Control)
        Dim dgvType As Type = dgv.[GetType]()
        ' DoubleBuffered is protected on Control, so it is reached through reflection with the
        ' NonPublic flag on the control's runtime type.
        Dim pi As PropertyInfo = dgvType.GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
        pi.SetValue(dgv, True, Nothing)
    End Sub
    ''' <summary>
    ''' Lines become rows and tabs separate fields, written rightwards across visible columns from
    ''' the first selected cell. For example, "a&lt;tab&gt;b" then "c&lt;tab&gt;d" pasted at row 2,
    ''' column 1 puts a,b into row 2 and c,d into row 3, in column 1 and the next visible column.
    ''' </summary>
    Public Shared Sub PasteToDataGridFromClipboard(ByVal RDataGridView As DataGridView)
        Dim startRow As Integer
        Dim DataView1 As DataView = Nothing
        Dim BidingSource1 As BindingSource = Nothing
        Try
            ' If the data source is neither a BindingSource nor a DataView, the cast throws, and
            ' the handler below shows the error message.
            If TypeOf RDataGridView.DataSource Is BindingSource Then
                BidingSource1 = CType(RDataGridView.DataSource, BindingSource)
            Else
                DataView1 = CType(RDataGridView.DataSource, DataView)
            End If


            ' CR and LF act as separate separators, and RemoveEmptyEntries keeps a CRLF pair or a
            ' blank line from producing an empty row.
            Dim delim As Char() = vbCrLf.ToCharArray()
            'define Tab delimiter
            Dim delimRows As Char() = vbTab.ToCharArray()


            Dim clpbrd As IDataObject = Clipboard.GetDataObject()
            'get clipboard content as text
            Dim clpboardText As String = CStr(clpbrd.GetData(DataFormats.Text))

            ' With no text on the clipboard, the method returns without a message.
            If clpboardText Is Nothing Then
                Return
            End If

            'split content on line break
            Dim splitLines As String() = clpboardText.Split(delim, StringSplitOptions.RemoveEmptyEntries)
            'if selection is greater than 1 column, than need to loop column(s) then loop rows,
            'for each loop, keep the startingCellColIndex value.
            startRow = RDataGridView.SelectedCells(0).RowIndex

            ' With no selected cell, indexing SelectedCells(0) throws, and the handler reports it.
            Dim startColumn As DataGridViewColumn = RDataGridView.Columns(RDataGridView.SelectedCells(0).ColumnIndex)


            Dim i As Integer = 0
            Dim tempColumn As DataGridViewColumn

            For i = 0 To splitLines.Length - 1

                Dim singleLine As String() = splitLines(i).Split(delimRows)

                If DataView1 IsNot Nothing Then
                    ' Row startRow+i needs at least startRow+i+1 entries. With startRow 2 and a
                    ' three-entry view, the second pasted line (i = 1) needs 4 entries, so one new
                    ' entry is added.
                    If DataView1.Count < startRow + i + 1 Then
                        DataView1.AddNew()
                    End If
                Else
                    If BidingSource1.Count < startRow + i + 1 Then
                        BidingSource1.AddNew()
                    End If
                End If

                tempColumn = startColumn 'reset this value so it starts at the first column that's to be modified
                Dim j As Integer = 0
                For j = 0 To singleLine.Length - 1

                    ' A read-only column still uses up its clipboard field; that value is dropped
                    ' rather than shifted into the next column.
                    If Not RDataGridView.Columns(tempColumn.Index).[ReadOnly] Then
                        ' The cell is made current before writing so the commit below applies to
                        ' it. If the grid refuses the move, the check after the write cancels the
                        ' edit and stops the paste, and earlier values stay in place.
                        RDataGridView.CurrentCell = RDataGridView.Rows(startRow + i).Cells(tempColumn.Index)
                        RDataGridView.Rows(startRow + i).Cells(tempColumn.Index).Value = singleLine(j)
                        If Not RDataGridView.CurrentCell.Equals(RDataGridView.Rows(startRow + i).Cells(tempColumn.Index)) Then
                            RDataGridView.CancelEdit()
                            Return
                        End If
                        RDataGridView.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
                    End If

                    'get the next column
                    tempColumn = RDataGridView.Columns.GetNextColumn(tempColumn, DataGridViewElementStates.Visible, DataGridViewElementStates.None)
                    ' Only visible columns are followed, in display order, so fields beyond the
                    ' last visible column are dropped.
                    If (tempColumn Is Nothing) Then
                        Exit For
                    End If

                Next
            Next
        Catch ex As Exception
            MessageBox.Show("Unable to paste values: " & ex.Message)
            Try
                ' A pending edit on the new-row placeholder is cancelled, and any error while
                ' doing so is ignored.
                If RDataGridView.Rows(RDataGridView.Rows.Count - 1).IsNewRow Then
                    RDataGridView.CancelEdit()
                End If
            Catch ex2 As Exception
            End Try
        End Try

    End Sub


    ''' <summary>
    ''' Get and Enable.Control based on Browsable = True for a given Property of the object
    ''' </summary>
    ''' <param name="p_Obj"> Object </param>
    ''' <param name="p_PropertyName"> Property; For Custom Property= PrimaryKey + PropertyName, this is NOT the Display Name  </param>
    ''' <param name="UIControls"> Control you want to enable </param>
    ''' <remarks></remarks>
    Public Shared Sub DisableInactiveFields(ByVal p_Obj As Object, ByVal p_PropertyName As String, ByVal ParamArray UIControls() As Control)
        Dim l_Browsable As Boolean = BL_Reflection.GetBrowsableAttribute(p_Obj, p_PropertyName)

        ' Every passed control gets the same Enabled value; if no controls are passed, nothing
        ' changes.
        For Each liControl As Control In UIControls
            liControl.Enabled = l_Browsable
        Next
    End Sub
    ''' <summary>
    ''' A name is valid only when it is non-empty and FixDXObjectName would change nothing but its
    ''' surrounding spaces. So "A.B" fails because it becomes "A_B", and any name longer than 128
    ''' characters fails as well.
    ''' </summary>
    Public Shared Function Check_DXObjectName(ByVal p_string As String) As Boolean
        If DXC.NZ(p_string, "") = "" Then Return False
        If FixDXObjectName(p_string) <> Trim(p_string) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' The argument is ByRef but never assigned, so callers keep their string. Brackets go first,
    ''' so "[!my.obj]" becomes "!my.obj", then "_my.obj", then "_my_obj". The "!" test runs before
    ''' trimming, so " !x" keeps its "!".
    ''' </summary>
    Public Shared Function FixDXObjectName(ByRef p_String As String) As String
        If DXC.NZ(p_String, "") = "" Then Return p_String
        Dim l_String As String
        l_String = Replace(p_String, "[", "")
        l_String = Replace(l_String, "]", "")
        If l_String.StartsWith("!", StringComparison.InvariantCultureIgnoreCase) Then
            l_String = "_" + l_String.Substring(1)
        End If
        l_String = Replace(l_String, ".", "_")
        l_String = Replace(l_String, "'", "_")
        l_String = Replace(l_String, "~", "_")
        l_String = Replace(l_String, """", "_")
        l_String = Trim(l_String)
        l_String = Microsoft.VisualBasic.Left(l_String, 128)


        Return l_String
    End Function
    Public Shared Sub CheckLock(ByVal MyForm As Form, ByVal MYBL As _BL_GENERICITem_BaseClass, ByRef locked As Boolean)
        Dim l_Lock = Not (LockManagement.Editable(MYBL))

        ' locked holds the caller's last known state, so controls are toggled only when the lock
        ' result changes.
        If l_Lock = locked Then Exit Sub
        If l_Lock Then
            locked = True ' So that enablecontrols do change is not called over and over
            EnableControls(MyForm, False)
        Else
            locked = False
            EnableControls(MyForm, True)

        End If
    End Sub
    ''' <summary>
    ''' When called off the UI thread, the method re-enters itself through Invoke, which waits until
    ''' the UI thread has run it. Only the form's direct child controls are set, and nested controls
    ''' follow their container. Failures are logged as a warning instead of being thrown.
    ''' </summary>
    Public Shared Sub EnableControls(ByVal ConfigForm As Form, ByVal EnableFlag As Boolean)
        Try

            If ConfigForm.InvokeRequired Then
                Dim enableAction As New Action(Sub() EnableControls(ConfigForm, EnableFlag))
                ConfigForm.Invoke(enableAction)
            Else

                For Each liComponent As Control In ConfigForm.Controls
                    liComponent.Enabled = EnableFlag
                Next
            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, String.Format("Unable to enable controls - {0}", ex.Message), ex.InnerException, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub
    ''' <summary>
    ''' Each grid column, hidden ones included, becomes a String column named after its header text,
    ''' so duplicate header texts make Columns.Add throw. Empty cells stay DBNull, and a shown
    ''' new-row placeholder adds a row of DBNull values.
    ''' </summary>
    Public Shared Function ConvertDataGridContentToDatatable(ByVal dgv As DataGridView) As DataTable
        Dim dt As DataTable = New DataTable()

        For Each col As DataGridViewColumn In dgv.Columns
            dt.Columns.Add(col.HeaderText, GetType(String))
        Next

        For Each row As DataGridViewRow In dgv.Rows
            dt.Rows.Add()

            For Each cell As DataGridViewCell In row.Cells

                If cell.Value IsNot Nothing Then
                    ' Values are placed by ColumnIndex, which matches the table's column order
                    ' because the columns were added in grid column order.
                    dt.Rows(dt.Rows.Count - 1)(cell.ColumnIndex) = cell.Value.ToString()
                End If
            Next
        Next

        Return dt
    End Function
    ''' <summary>
    ''' Searches case-insensitively for a substring, row by row from the cell after the first
    ''' selected one, with one wrap to the top. Starting from row 3, column 2, the first pass scans
    ''' row 3 from column 3 onward and then the later rows. If nothing matches, the second pass
    ''' restarts at row 0, column 0 and scans to the end.
    ''' </summary>
    Public Shared Sub FindValueinDVG(ByVal DGV As DataGridView, ByVal allrecordsvisible As Boolean)
        Dim rowstart, columnstart As Integer
        Dim valueinbetweenfound As Boolean
        Dim selection As DataGridViewSelectedCellCollection = DGV.SelectedCells
        If selection.Count = 0 Then
            rowstart = 0
            columnstart = 0
        Else
            rowstart = selection.Item(0).RowIndex
            ' Starting one column past the selection lets a repeated search move on to the next
            ' match instead of finding the same cell again.
            columnstart = selection.Item(0).ColumnIndex + 1
        End If

        ' The title warns when the caller reports that not all records are visible. Cancel returns
        ' an empty string, which ends the search.
        Dim valuetofind As String = InputBox("Search for ", "Find in Table" + If(Not allrecordsvisible, " - Warning: Not all records are visible!", ""), RememberValueToFind)
        If valuetofind = "" Then Exit Sub
        RememberValueToFind = valuetofind
        For R = 1 To 2
            For i = rowstart To DGV.Rows.Count - 1
                For J = 0 To DGV.Columns.Count - 1
                    ' Only the starting row skips the columns before columnstart; a columnstart of
                    ' -1 skips none.
                    If i = rowstart And J < columnstart Then Continue For
                    Dim myvalue As Object
                    myvalue = DGV.Rows(i).Cells(J).Value
                    If myvalue IsNot Nothing AndAlso myvalue.ToString.ToUpper(Globalization.CultureInfo.CurrentCulture).Contains(valuetofind.ToUpper(Globalization.CultureInfo.CurrentCulture)) Then

                        rowstart = i
                        columnstart = J
                        valueinbetweenfound = True
                        Exit For
                    End If
                Next
                If valueinbetweenfound Then Exit For
            Next
            If Not valueinbetweenfound Then
                rowstart = 0
                columnstart = -1
            Else
                Exit For
            End If
        Next
        DGV.ClearSelection()
        If valueinbetweenfound Then
            DGV.Rows(rowstart).Cells(columnstart).Selected = True
            DGV.FirstDisplayedCell = DGV.Rows(rowstart).Cells(columnstart)
        Else
            MessageBox.Show("Could Not find " + valuetofind)
        End If
    End Sub
    ''' <summary>
    ''' Size the form relative to the monitor it is currently on and center it.
    ''' - widthPct/heightPct: fraction of the monitor's WorkingArea (excludes taskbar).
    ''' - paddingPx: extra breathing room from the edges.
    ''' Respects the form's MinimumSize/MaximumSize if set.
    ''' </summary>
    Public Shared Sub CenterAndSizeToMonitor(
        ByVal frm As Form,
        Optional ByVal widthPct As Double = 0.9,
        Optional ByVal heightPct As Double = 0.9,
        Optional ByVal paddingPx As Integer = 16)

        If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub

        ' Which monitor is this form on?
        Dim scr As Screen = Screen.FromControl(frm)
        Dim wa As Rectangle = scr.WorkingArea ' (excludes taskbar)

        ' Target size as a percentage of the usable area (clamped 10%..100%)
        Dim w As Integer = CInt(wa.Width * Math.Max(0.1, Math.Min(1.0, widthPct)))
        ' With a 1920x1040 work area and the default values, the target size is 1728x936, and the
        ' padding limits of 1888 and 1008 leave it unchanged.
        Dim h As Integer = CInt(wa.Height * Math.Max(0.1, Math.Min(1.0, heightPct)))

        ' Respect form limits if present
        If frm.MinimumSize.Width > 0 Then w = Math.Max(w, frm.MinimumSize.Width)
        If frm.MinimumSize.Height > 0 Then h = Math.Max(h, frm.MinimumSize.Height)
        If frm.MaximumSize.Width > 0 Then w = Math.Min(w, frm.MaximumSize.Width)
        If frm.MaximumSize.Height > 0 Then h = Math.Min(h, frm.MaximumSize.Height)

        ' Don't exceed the usable area (edge padding)
        w = Math.Min(w, wa.Width - 2 * paddingPx)
        ' This padding clamp runs after the size limits, so it takes precedence over MinimumSize
        ' when the two conflict.
        h = Math.Min(h, wa.Height - 2 * paddingPx)

        ' Avoid maximize-state fighting us; go Manual placement
        frm.StartPosition = FormStartPosition.Manual
        frm.Size = New Size(w, h)

        ' Center within the working area of the (possibly different) monitor
        Dim x As Integer = wa.Left + (wa.Width - w) \ 2
        ' In the example above, integer division gives x = 96 and y = 52, measured from the work
        ' area's top-left corner.
        Dim y As Integer = wa.Top + (wa.Height - h) \ 2
        frm.Location = New Point(x, y)
    End Sub
End Class
