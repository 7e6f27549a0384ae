' Shows a modal grid editor for a project's user constants, bound to the project's own constant
' list so that each add, edit, move or delete changes it in place. ShowMe serializes the constants
' and scriplets before and after the dialog and stamps the project's change time only when the two
' texts differ. Row and cell validation reject empty, duplicate or badly prefixed names, and
' several handlers branch on the Mono runtime, whose grid behaves differently. Closing commits
' open edits, validates, then awaits scriplet finalization for the project.
Imports System.ComponentModel

Public Class V_EditConstants
    ''' <summary>
    ''' Project whose constants are edited; set by ShowMe before the dialog is shown and passed to
    ''' the scriplet library and finalization calls.
    ''' </summary>
    Private MYBL As BL_Project
    ''' <summary>
    ''' Wraps the project's UserConstants list, so grid rows map by index to list items;
    ''' RowPrePaint, name validation and the move commands all rely on that index match.
    ''' </summary>
    Private DX_BindingList As BindingList(Of BL_USERConstants)
    ''' <summary>
    ''' Light-green style for the name cell of a row whose value is no longer missing.
    ''' </summary>
    Private HasValueStyle As DataGridViewCellStyle
    Private ConnectionValueStyle As DataGridViewCellStyle
    Public Shared Sub ShowMe(ByVal MyVirtualScript As BL_Project)
        ' JSON snapshot of constants plus scriplets; comparing it with the text after the dialog
        ' is how a change is detected, since edits go straight into the project's list.
        Dim DXOriginal As String = DXJSON.MSerialize(MyVirtualScript.UserConstants) + DXJSON.MSerialize(MyVirtualScript.Scriplets)
        Using MyDialog As New V_EditConstants
            MyDialog.MYBL = MyVirtualScript
            ' A BindingList(Of T) built from an IList wraps that list, so the grid edits
            ' MyVirtualScript.UserConstants itself.
            MyDialog.DX_BindingList = New BindingList(Of BL_USERConstants)(MyVirtualScript.UserConstants)
            MyDialog.ShowDialog()
        End Using
        ' Mono's grid adds an empty parameter whenever its new row becomes current.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then MyVirtualScript.UserConstants.RemoveAll(Function(x) NZ(x.Key, "") = "")
        Dim DXAfter As String = DXJSON.MSerialize(MyVirtualScript.UserConstants) + DXJSON.MSerialize(MyVirtualScript.Scriplets)
        ' Equal texts leave the timestamp alone, even after an edit that was later undone by hand.
        If DXOriginal <> DXAfter Then
            MyVirtualScript.ConfigLastChanged = Now.ToUniversalTime
        End If

    End Sub

    Private Sub V_Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Without this the grid would add a column for every public property of the bound items.
        DataGridViewDXConstants.AutoGenerateColumns = False
        DataGridViewDXConstants.Anchor = AnchorStyles.Right

        ' The grid binds through BS_Constants, so EndEdit and RemoveAt on the binding source reach
        ' the wrapped project list.
        BS_Constants.DataSource = DX_BindingList
        DataGridViewDXConstants.DataSource = BS_Constants


        ' The InputType combo column lists every value of the enum.
        InputType.DataSource = System.Enum.GetValues(GetType(BL_USERConstants.EnumInputType))

        DataGridViewDXConstants.AllowUserToAddRows = True

        DataGridViewDXConstants.AllowUserToDeleteRows = True
        MiscUIUtilities.DoubleBuffer(DataGridViewDXConstants)
        DataGridViewDXConstants.Dock = DockStyle.Fill
        DataGridViewDXConstants.Enabled = True
        DataGridViewDXConstants.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridViewDXConstants.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2

        ReEnterParameterToolStripMenuItem.Visible = False
        DisplayCurrentValueOfParameterToolStripMenuItem.Visible = False
        ToolStripSeparator2.Visible = False
        ToolStripSeparator4.Visible = False

        ' Copies of the default style keep its font and colours and change only the background.
        HasValueStyle = New DataGridViewCellStyle(DataGridViewDXConstants.DefaultCellStyle)
        HasValueStyle.BackColor = Color.LightGreen
        ConnectionValueStyle = New DataGridViewCellStyle(DataGridViewDXConstants.DefaultCellStyle)
        ConnectionValueStyle.BackColor = Color.LightGreen

        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)

    End Sub

    Private Sub DataGridViewDXConstants_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles DataGridViewDXConstants.UserAddedRow
        ' Mono's grid leaves the parameter it adds for its new row pending, and cancels it (and
        ' fails) when the user moves on; kept at once, it stays, and an empty one is dropped on closing.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then BS_Constants.EndEdit()
    End Sub

    Private Sub V_EditConstants_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Reapplied each time the form is activated.
        DataGridViewDXConstants.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewDXConstants.AllowUserToResizeColumns = True
    End Sub

    ''' <summary>
    ''' Having a handler that sets nothing suppresses the grid's default error dialog, so data
    ''' errors are ignored.
    ''' </summary>
    Private Sub DataGridViewConstants_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewDXConstants.DataError
        Return
    End Sub

    Private Sub DataGridViewConstants_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DataGridViewDXConstants.RowValidating
        'This is called upon a click on a new row. Just ignore it
        If DataGridViewDXConstants.ContainsFocus = False Then Exit Sub
        ' The grid's blank new row is not a constant yet, so it is not checked here.
        If DataGridViewDXConstants.NewRowIndex = e.RowIndex Then Exit Sub
        ' Cancelling keeps focus in the row until the name in column 0 passes; a Nothing value is
        ' checked as an empty string.
        e.Cancel = Not IsValidConstantName(e.RowIndex, NZ(DataGridViewDXConstants.Rows(e.RowIndex).Cells(0).Value, "").ToString)
    End Sub

    Private Sub DataGridViewDXConstants_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridViewDXConstants.CellValidating
        ' Mono's grid never raises RowValidating, so there a name is checked when its edited cell is
        ' left; the typed name is not yet the cell's value.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso e.ColumnIndex = 0 Then e.Cancel = Not IsValidConstantName(e.RowIndex, NZ(e.FormattedValue, "").ToString)
    End Sub

    ''' <summary>
    ''' Shared by RowValidating (stored value) and Mono's CellValidating (typed text); shows its own
    ''' message box for each rejection and returns False.
    ''' </summary>
    Private Function IsValidConstantName(RowIndex As Integer, ItemName As String) As Boolean
        Dim MyRow As DataGridViewRow = DataGridViewDXConstants.Rows(RowIndex)
        ' A blank name fails only on a real row; a blank new row passes this test.
        If MyRow.IsNewRow = False And ItemName.Trim = "" Then
            MessageBox.Show("Name cannot be empty")
            Return False
        End If
        ' RowIndex doubles as a list index, so the row's own item is excluded; e.g. Key "A" at
        ' index 0 makes row 2 renamed to "A" fail.
        Dim DoesItExist As Boolean = DX_BindingList.Any(Function(x) x.Key = ItemName And DX_BindingList.IndexOf(x) <> RowIndex)
        If DoesItExist Then
            MessageBox.Show("Cannot insert duplicate constant names", "Duplicate Constant Name")
            Return False
        End If
        ' And binds tighter than Or, so a leading "#" is refused on every row and a leading "@"
        ' only on rows that are not read-only, which RowPrePaint makes of connection rows.
        If MyRow.ReadOnly = False And ItemName(0) = "@" Or ItemName(0) = "#" Then
            MessageBox.Show("Incorrect Constant Name (it may not start with @ or #)")
            Return False
        End If
        Return True

    End Function
    Private Sub DataGridViewDXScriplets_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)

    End Sub

    Private Sub DataGridViewAHRScriplets_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)

    End Sub
    Public Sub Zoom(DG As DataGridView, CurrentCell As DataGridViewCell, DXL As DXLanguageBase, Caption As String)
        ' The pending grid edit is committed first so the editor receives the cell's current text.
        DG.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DG.EndEdit()
        DG.CurrentCell = CurrentCell


        ' Nothing is edited while the row has no name.
        If DG.Rows(DG.CurrentCell.RowIndex).Cells(0).Value Is Nothing Then Exit Sub
        ' The editor's returned text replaces the cell value; a Nothing value is passed in as an
        ' empty string.
        DG.CurrentCell.Value = NiceTextEditorForm.ShowMe(NZ(CStr(DG.CurrentCell.Value), "").ToString, Caption, False, DXL, Nothing)

        ' Reopens the cell for editing without selecting all of its text.
        DG.BeginEdit(False)

    End Sub
    Private Sub DataGridViewDXConstants_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewDXConstants.CellMouseDoubleClick
        ' The row is taken from CurrentCell, the column from the event.
        Dim cells As DataGridViewCellCollection = DataGridViewDXConstants.Rows(DataGridViewDXConstants.CurrentCell.RowIndex).Cells
        If cells(0).Value Is Nothing Then Exit Sub
        Dim DXL As New DXLanguageGeneralTextWithDXTokens
        Select Case e.ColumnIndex
            ' Only columns 1, 4 and 5 open the larger editor; the caption joins name and header,
            ' e.g. "Timeout - Value".
            Case 1, 4 To 5
                Dim Caption As String = cells(0).Value.ToString & " - " & DataGridViewDXConstants.Columns(e.ColumnIndex).HeaderText
                Zoom(DataGridViewDXConstants, cells(e.ColumnIndex), DXL, Caption)
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub DataGridViewDXScriplets_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        Return
    End Sub
    Private Sub ScripletZoom(DG As DataGridView)

        Return
    End Sub

    Private Sub DataGridViewAHRScriplets_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs)

    End Sub

    Private Sub DisplayCurrentValueOfParameterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DisplayCurrentValueOfParameterToolStripMenuItem.Click
        Return
    End Sub

    Private Sub MoveParameterUpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveParameterUpToolStripMenuItem.Click
        Dim cells As DataGridViewCellCollection = DataGridViewDXConstants.Rows(DataGridViewDXConstants.CurrentCell.RowIndex).Cells
        If cells(0).Value Is Nothing Then Exit Sub

        ' The item is found by Key, so with duplicate keys the first match moves.
        Dim target = DX_BindingList.FirstOrDefault(Function(x) x.Key = cells(0).Value.ToString)
        ' A name not found in the list or a single item leaves the order unchanged.
        If target Is Nothing Or DX_BindingList.Count = 1 Then Exit Sub

        Dim index As Integer = DX_BindingList.IndexOf(target)
        ' Index 0 cannot move up; otherwise remove and reinsert one place earlier, e.g. index 3
        ' becomes 2, which reorders the project's list too.
        If index > 0 Then
            DX_BindingList.Remove(target)
            DX_BindingList.Insert(index - 1, target)
        End If
        DataGridViewDXConstants.Refresh()
    End Sub

    Private Sub MoveParameterDownToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveParameterDownToolStripMenuItem.Click
        Dim cells As DataGridViewCellCollection = DataGridViewDXConstants.Rows(DataGridViewDXConstants.CurrentCell.RowIndex).Cells
        If cells(0).Value Is Nothing Then Exit Sub

        Dim target = DX_BindingList.FirstOrDefault(Function(x) x.Key = cells(0).Value.ToString)
        If target Is Nothing Or DX_BindingList.Count = 1 Then Exit Sub

        Dim index As Integer = DX_BindingList.IndexOf(target)
        ' The last item cannot move down; e.g. with 4 items, index 2 goes to 3 and index 3 stays.
        If index < DX_BindingList.Count - 1 Then
            DX_BindingList.Remove(target)
            DX_BindingList.Insert(index + 1, target)
        End If
        DataGridViewDXConstants.Refresh()
    End Sub

    Private Sub UploadStandardScripletsToLibraryToolStripMenuItem_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Copies each selected scriplet row into the library, optionally renaming each copy first; a
    ''' check message or an incorrect scriplet ends the whole loop, while a declined overwrite or
    ''' another failure skips to the next row.
    ''' </summary>
    Private Sub CopyScriplets(ByVal FromDGV As DataGridView, StandardLibrary As Boolean, Rename As Boolean)
        If FromDGV.SelectedRows.Count = 0 Then
            MessageBox.Show("Please select one or more lines first")
            Exit Sub
        End If
        For Each MyRow As DataGridViewRow In FromDGV.SelectedRows
            ' The copy, not the bound item, is renamed and added to the library.
            Dim Scriplet As DXScriplet = MyRow.DataBoundItem
            Dim TargetScriplet As DXScriplet = DXScriplet.Copy(Scriplet, Nothing)
            Dim TargetLibraryItemName As String
            If Rename Then
                TargetLibraryItemName = InputBox("New Name of Scriplet", "Rename Scriplet", Scriplet.Name)
                TargetScriplet.Name = TargetLibraryItemName


                ' Any message from Check, whatever its severity, is shown and ends the whole copy.
                Dim Message As C_Message = TargetScriplet.Check
                If Not Message Is Nothing Then
                    MessageBox.Show(Message.ToString)
                    If Message.Severity >= C_Message.Level.xError Then Exit Sub
                    Exit Sub
                End If
            End If
            ' The first attempt never overwrites, so an existing library item is replaced only
            ' after the user agrees.
            Dim Success As DXScriplet.LibraryAddResult = TargetScriplet.AddToLibrary(MYBL, StandardLibrary, False)
            If Success = DXScriplet.LibraryAddResult.ErrorAlreadyExists Then
                If MessageBox.Show($"Target Scriplet {TargetScriplet.Name} already exists! Would you like to overwrite it?", "Overwrite?", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    Success = TargetScriplet.AddToLibrary(MYBL, StandardLibrary, True)
                Else
                    MessageBox.Show($"Scriplet {TargetScriplet.Name} was not copied", "Copy cancelled")
                    Continue For
                End If
            End If

            ' Results ordered after OK count as failures; only ErrorScripletIncorrect stops the
            ' copy.
            If Success > DXScriplet.LibraryAddResult.OK Then
                If Success = DXScriplet.LibraryAddResult.ErrorScripletIncorrect Then
                    MessageBox.Show($"Unable to copy Scriplet {TargetScriplet.Name} due to an Error", "Unable to Copy")
                    Exit Sub
                Else
                    Continue For
                End If
            End If
        Next
    End Sub

    Private Sub CopyLocalToStandard(sender As Object, e As EventArgs)
    End Sub

    Private Sub CopyStandardToLocal(sender As Object, e As EventArgs)
    End Sub

    Private Sub ReDownloadLibrary_Click(sender As Object, e As EventArgs)

    End Sub
    ''' <summary>
    ''' A row index of -1 (a header) or of the last row only clears the selection.
    ''' </summary>
    Private Sub SelectDGRow(DGV As DataGridView, Rowindex As Integer)
        ' Select the clicked cell, for instance.
        DGV.ClearSelection()
        ' The last row is the grid's new row while adding is allowed; e.g. with 5 rows only
        ' indices 0 to 3 can be selected.
        If Rowindex > -1 And Rowindex < DGV.Rows.Count - 1 Then
            DGV.CurrentCell = DGV.Rows(Rowindex).Cells(0)
            DGV.Rows(Rowindex).Selected = True


        End If
    End Sub
    Private Sub DataGridViewDXConstants_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewDXConstants.CellMouseDown
        ' Right-clicking makes the clicked row current, so the delete and move commands, which
        ' read CurrentCell, act on it.
        If e.Button = MouseButtons.Right Then SelectDGRow(DataGridViewDXConstants, e.RowIndex)
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        Dim name As Object = DataGridViewDXConstants.Rows(DataGridViewDXConstants.CurrentCell.RowIndex).Cells(0).Value
        ' No and Cancel both leave the list untouched.
        Dim MyResult As DialogResult = MessageBox.Show($"Are you sure you want to delete Parameter '{name}' ", "Confirm Deletion", MessageBoxButtons.YesNoCancel)
        Select Case MyResult
            ' The row's open edit is dropped and the item is removed through the binding source, which
            ' removes it from the project list and the grid: under Mono a bound grid's Rows.RemoveAt
            ' removes only its own row, and an edit left open is written into the row that moves up.
            Case DialogResult.Yes : DataGridViewDXConstants.CancelEdit() : Me.BS_Constants.RemoveAt(DataGridViewDXConstants.CurrentCell.RowIndex)
            Case Else : Exit Sub
        End Select

    End Sub

    Private Sub DataGridViewDXConstants_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles DataGridViewDXConstants.RowPrePaint
        ' The new row's index equals the list count, so it has no item to style.
        If DX_BindingList.Count <= e.RowIndex Then Exit Sub
        Select Case True
            ' Connection rows take the row-header look and become read-only, which also relaxes
            ' the "@" name rule in IsValidConstantName.
            Case DX_BindingList(e.RowIndex).InputType = BL_USERConstants.EnumInputType.SSConnectionUID
                DataGridViewDXConstants.Rows(e.RowIndex).DefaultCellStyle = DataGridViewDXConstants.RowHeadersDefaultCellStyle
                DataGridViewDXConstants.Rows(e.RowIndex).ReadOnly = True
            ' Otherwise only the name cell changes: plain while the value is missing, green with a
            ' tooltip once entered.
            Case DX_BindingList(e.RowIndex).IsMissing
                DataGridViewDXConstants.Rows(e.RowIndex).Cells(0).Style = DataGridViewDXConstants.DefaultCellStyle
                DataGridViewDXConstants.Rows(e.RowIndex).Cells(0).ToolTipText = Nothing
            Case Else
                DataGridViewDXConstants.Rows(e.RowIndex).Cells(0).Style = HasValueStyle
                DataGridViewDXConstants.Rows(e.RowIndex).Cells(0).ToolTipText = "Value has been entered"
        End Select

        If DX_BindingList(e.RowIndex).IsMissing Then
        End If
    End Sub

    Private Async Sub V_EditConstants_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            ' Commits the open cell so validation sees its text.
            DataGridViewDXConstants.EndEdit()
            ' Failed validation keeps the form open.
            If Not Me.ValidateChildren Then
                e.Cancel = True
                Exit Sub
            End If
            ' Commits the binding source's pending item, such as a row just added.
            BS_Constants.EndEdit()
        Catch ex As Exception

            ' After any exception the user chooses whether to close anyway or stay.
            If MessageBox.Show($"Unable to update Constants or Scriplets. Would you like to close anyway?", "Updating Constants and Scriplets", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
        End Try

        ' Every Cancel choice is made before this Await: an Async Sub returns to the form at the
        ' first Await that does not finish at once, so later changes to e.Cancel would not count.
        ' On the error path it runs whichever answer was given.
        Await DXScriplet.FinalizeScripletsBeforeUse(MYBL)

    End Sub

End Class
