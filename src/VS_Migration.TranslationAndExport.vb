' Handles the migration form's menu actions for translating, proposing target fields, viewing,
' exporting, renaming and resetting the target table, and fills the form from a business item in
' DXDisplay. DXDisplay assigns MyBL, which every handler reads, so it must run before them. Most
' errors are caught and written to a DXstatus collection rather than rethrown.
Partial Public Class VS_Migration
    Inherits Form
    Implements _VS_ConfigForm_Interface
    Private Async Sub Button_Translate(sender As Object, e As EventArgs) Handles ButtonTranslate.DoubleClick


    End Sub
    Private Async Sub ExecuteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MENU_TRANSLATIONExecute.Click
        Try
            ' If the check reports errors, only a Yes answer continues; No and Cancel both leave.
            If Await MyBL.Translation.CheckTranslation() = False Then
                If MessageBox.Show("Errors found during translation check. Would You like to execute it anyway?", "Translation Errors", MessageBoxButtons.YesNoCancel) <> DialogResult.Yes Then
                    Exit Sub
                End If
            End If
            ' The wait cursor is set after the prompt, and the Finally block clears it even when
            ' the step throws.
            Me.UseWaitCursor = True

            ' Runs only the translation sub-step through the dispatcher, and CheckLock is called
            ' once it completes.
            Dim newguid = Await CentralObjectDispatch.SyncExecuteDXStep(Me.MyBL, _BLS_StepType_Interface.EnumSubStep.MigrationTranslationOnly)
            Me.CheckLock()
        Catch ex As Exception
            ' Async Sub handlers have no caller to return an exception to, so failures are logged
            ' with forced technical interaction.
            Me.MyBL.DXstatus.Add(C_Message.Level.xError, "Translation Error", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            Me.UseWaitCursor = False
        End Try

    End Sub

    Private Async Sub Menu_Adopt_sourceFields_Click(sender As Object, e As EventArgs) Handles MENU_TARGET_ADOPTSOURCEFIELDS.Click
        ' Button2 (Cancel) is the default, so pressing Enter does not overwrite targets and
        ' translations; source view fields are refreshed before target fields are proposed.
        If MessageBox.Show("Are you sure you want DX to refresh the Target Table and Translation values", "Proposing Target Fields and Translations", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.OK Then
            Me.MyBL.Translation.RefreshSourceViewFields()
            Await MyBL.ProposeTargetFields(True, Threading.CancellationToken.None)

        End If
        ' Runs whether or not the user confirmed.
        Me.ShowExtraInfo()


    End Sub


    Private Shadows Async Sub MENU_TARGET_VIEW_Click(sender As Object, e As EventArgs) Handles MENU_TARGET_VIEW.Click
        If Me.MyBL.TargetTable Is Nothing Then
            Exit Sub

        End If
        Try
            Await VD_TABLEDATA_DISPLAY.DisplayDataTable(Me.MyBL.TargetTable, Me.MyBL.TargetTable.ObjectName)

        Catch ex As Exception
            Me.MyBL.DXstatus.Add(C_Message.Level.xError, "Unable to display data - try again, or check the log for more details", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

    End Sub
    Private Async Sub ButtonExport_Click(sender As Object, e As EventArgs) Handles MENU_TARGET_EXPORT.Click


        ' ConfigureAwait(False) lets the rest resume off the UI thread, which is harmless here
        ' because no code follows.
        Dim z = Await CentralObjectDispatch.SyncUserExecuteDXTable(Me.MyBL.TargetTable, _BLT_Table_BaseClass.EnumImportMode.ExportAll).ConfigureAwait(False)

    End Sub
    Public Shadows Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        Try
            ' Cleared before MyBL is replaced so a selection from the previous item does not carry
            ' over.
            Me.SelectedSourceTable = Nothing
            Me.MyBL = p_MyBL
            Await Me.MyBL.Check(False)
            ' Checked only for Append_Only; every other append type leaves it unchecked.
            Me.MENU_TARGETTABLE_APPEND.Checked = Me.MyBL.Append = BLS_Migration.EnumAppendType.Append_Only

            Me.BuildDropDowns()
            Me.ToolStripButtonProject.Text = Me.MyBL.ObjectName

            Me.ShowExtraInfo()

            Me.SetUp_listview()


            ' Redraw is suspended while items are added; the inner Catch keeps EndUpdate reachable
            ' if a table check fails.
            Me.ListViewSourceTables.BeginUpdate()
            Me.ListViewSourceTables.Items.Clear()
            Try

                For Each qs In Me.MyBL.SourceTables
                    Await qs.Check(False)
                    ' Each item is named by ObjectName and tagged with its source table so other
                    ' code can recover the object from the item.
                    Dim lvi = Me.ListViewSourceTables.Items.Add(qs.ObjectName)
                    lvi.Tag = qs
                    lvi.Name = qs.ObjectName
                    qs.DXstatus.UpdateControl(lvi)

                Next
            Catch ex As Exception

                ' A failure stops adding the remaining tables, but the form still shows the ones
                ' already listed.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)

            End Try


            Me.ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
            Me.ListViewSourceTables.EndUpdate()

            ' The three edit menus follow the lock state of the whole migration item.
            Me.MENU_SourceTable_Edit.Enabled = LockManagement.Editable(Me.MyBL)
            Me.MENU_TARGET_ADOPTSOURCEFIELDS.Enabled = LockManagement.Editable(Me.MyBL)
            Me.MENU_TRANSLATIONS_EDIT.Enabled = LockManagement.Editable(Me.MyBL)
            ' With no target table, the target text box and buttons keep whatever state they had
            ' before.
            If Me.MyBL.TargetTable IsNot Nothing Then
                Me.TextBoxTargetTable.Text = Me.MyBL.TargetTable.ObjectName
                Me.MyBL.Translation.DXstatus.UpdateControl(Me.ButtonTranslate)
                Me.MyBL.TargetTable.DXstatus.UpdateControl(Me.ButtonTargetTable)
                Me.MyBL.TargetTable.DXstatus.UpdateControl(Me.TextBoxTargetTable)

                Me.MyBL.DXstatus.UpdateControl(Me.StatusStrip1)

            End If
            Me.MyBL.DXstatus.UpdateControl(Me)
            Me.MyBL.DXstatus.UpdateControl(Me)
            Me.Show()
            ' Columns are resized again after Show, once the list is on screen.
            Me.ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try


        ' Returns True even when an exception was caught above.
        Return True
    End Function
    Private Async Sub MENU_TARGET_RENAME_Click(sender As Object, e As EventArgs) Handles MENU_TARGET_RENAME.Click
        If Me.MyBL.TargetTable Is Nothing Then
            Exit Sub
        End If
        Dim str = InputBox("New Name", "Enter new Name of the Target Table", Me.MyBL.TargetTable.ObjectName)
        ' InputBox returns "" on Cancel, so an empty entry and an unchanged name both skip the
        ' rename.
        If str = "" Or str = Me.MyBL.TargetTable.ObjectName Then
            Exit Sub
        End If

        If Await Me.MyBL.TargetTable.Rename(str) = False Then
            MessageBox.Show("Objectname already exists or has invalid characters")
        End If

        ' Refreshed from ObjectName whether or not the rename succeeded, so a rejected name shows
        ' the old one.
        Me.TextBoxTargetTable.Text = Me.MyBL.TargetTable.ObjectName

        Me.BuildDropDowns()

    End Sub
    Private Async Sub AllObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AllObjectsToolStripMenuItem.Click
        If Me.MyBL.TargetTable Is Nothing Then
            Exit Sub
        End If
        ' Resets the target table's status with the Initialize option.
        Await Me.MyBL.TargetTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
    End Sub

End Class
