' Shows a modal grid editor for the value translations of one field translation and reports
' whether it changed them. ShowMe sorts the list, binds it and opens the form. The form's handlers
' edit the list in place and then refresh the binding and the title. These edits are pasting,
' removing duplicates and merging retrieved combinations. After the form closes, ShowMe compares
' serialized snapshots of the field translation and stamps the translation's change time only when
' they differ.
Imports System.ComponentModel

Public Class VS_ValueTranslations
    ''' <summary>
    ''' Exceptions anywhere here are logged to Translation's status as an abort without user
    ''' interaction, and the change time is then left as it was.
    ''' </summary>
    Public Shared Sub ShowMe(Translation As BL_Translation, FT As BL_FieldTranslation)
        Try
            ' The snapshot is taken before the sort and the dialog, so any change the sort makes
            ' to the serialized form also counts as a change.
            Dim MD5BeforeforChange As String = DXJSON.MSerialize(FT)

            Using DX = New VS_ValueTranslations
                DX.MyBL = Translation
                DX.MyFT = FT
                DX.SizeGripStyle = SizeGripStyle.Show
                DX.Refresh()
                ' Rows are ordered by their four keys joined into one string, for example keys
                ' "A", "B", "", "" sort as "A|B||".
                FT.ValueTranslationList = FT.ValueTranslationList.OrderBy(Function(x) String.Join("|", x.TK1, x.TK2, x.TK3, x.TK4)).ToList
                ' The binding reads the list through FT, so any in-place edit of the list needs
                ' ResetBindings before the grid shows it.
                ' Mono looks a data member up among the browsable properties only, and this one is not
                ' browsable: there the list itself is bound.
                DX.BindingSource = If(Type.GetType("Mono.Runtime") IsNot Nothing, New BindingSource(FT.ValueTranslationList, Nothing), New BindingSource(FT, "ValueTranslationList"))
                DX.DataGridViewValueTranslations.DataSource = DX.BindingSource
                ' Blocks until the form closes, and its Closing handler has committed or discarded
                ' the current row by then.
                DX.ShowDialog()
            End Using
            ' Mono's grid adds an empty translation whenever its new row becomes current.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then FT.ValueTranslationList.RemoveAll(Function(x) String.Concat(x.TK1, x.TK2, x.TK3, x.TK4, x.Value) = "")
            Dim MD5AfterChange As String = DXJSON.MSerialize(FT)

            If MD5AfterChange <> MD5BeforeforChange Then
                ' The stamp is stored in UTC.
                Translation.ConfigLastChanged = Now().ToUniversalTime
            End If
        Catch ex As Exception
            Translation.DXstatus.Add(C_Message.Level.xAbort, "Internal Error" & ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub
    ''' <summary>
    ''' The fields are set by ShowMe before ShowDialog, so the Load handler can already read MyFT.
    ''' </summary>
    Private MyBL As BL_Translation
    Private VTDataView As DataView

    Private MyFT As BL_FieldTranslation
    ''' <summary>
    ''' Kept so that handlers which change the list in place can call ResetBindings on it.
    ''' </summary>
    Private BindingSource As BindingSource
    ''' <summary>
    ''' Only the designer's own columns appear because auto-generation is off. Each key column is
    ''' shown only when the field translation gives that key a name, and that name becomes the
    ''' header.
    ''' </summary>
    Private Sub VS_ValueTranslation_Load(sender As Object, e As EventArgs) Handles Me.Load
        DataGridViewValueTranslations.AutoGenerateColumns = False
        MiscUIUtilities.DoubleBuffer(Me.DataGridViewValueTranslations)
        DataGridViewValueTranslations.Columns.Item("TK1").Visible = MyFT.VTK1 <> ""
        DataGridViewValueTranslations.Columns.Item("TK1").HeaderText = MyFT.VTK1

        DataGridViewValueTranslations.Columns.Item("TK2").Visible = MyFT.VTK2 <> ""
        DataGridViewValueTranslations.Columns.Item("TK2").HeaderText = MyFT.VTK2

        DataGridViewValueTranslations.Columns.Item("TK3").Visible = MyFT.VTK3 <> ""
        DataGridViewValueTranslations.Columns.Item("TK3").HeaderText = MyFT.VTK3

        DataGridViewValueTranslations.Columns.Item("TK4").Visible = MyFT.VTK4 <> ""
        DataGridViewValueTranslations.Columns.Item("TK4").HeaderText = MyFT.VTK4


        UpdateScreen()
        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)
    End Sub


    ''' <summary>
    ''' Rows typed into the grid raise no other event here, so a click is what refreshes the row
    ''' count in the title.
    ''' </summary>
    Private Sub DataGridViewTranslations_MouseClick(sender As Object, e As MouseEventArgs) Handles DataGridViewValueTranslations.MouseClick
        UpdateScreen()
    End Sub
    Private Sub UpdateScreen()

        ' For a target field "City" with 12 entries the title reads " Value Translations for City
        ' (12 rows)".
        Me.Text = " Value Translations for " & MyFT.TargetField & " (" & MyFT.ValueTranslationList.Count & " rows)"

    End Sub
    ''' <summary>
    ''' A dirty current row is committed and a clean one is cancelled before validating. If
    ''' validation fails, closing is cancelled and the dialog stays open.
    ''' </summary>
    Private Sub VS_ValueTranslations_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            If DataGridViewValueTranslations.IsCurrentRowDirty Then
                DataGridViewValueTranslations.EndEdit()
            Else
                DataGridViewValueTranslations.CancelEdit()
            End If
            If Not Validate() Then
                e.Cancel = True
                Exit Sub
            End If
        Catch ex As Exception
            ' An exception is shown to the user, and closing is not cancelled.
            MyBL.DXstatus.Add(C_Message.Level.xError, ex.Message, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally

        End Try
    End Sub

    Private Sub DataGridViewValueTranslations_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridViewValueTranslations.KeyDown
        ' Shift+Insert and Ctrl+V both paste.
        If (e.Shift And e.KeyCode = Keys.Insert) Or (e.Control And e.KeyCode = Keys.V) Then
            MiscUIUtilities.PasteToDataGridFromClipboard(DataGridViewValueTranslations)
            UpdateScreen()
        End If
    End Sub
    Private Sub PasteFromClipboardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteFromClipboardToolStripMenuItem.Click
        MiscUIUtilities.PasteToDataGridFromClipboard(DataGridViewValueTranslations)
        UpdateScreen()
    End Sub

    Private Sub RemoveDuplicatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveDuplicatesToolStripMenuItem.Click
        ' The default button is No, so Enter keeps the list unchanged.
        Dim response As Integer = MessageBox.Show("Would you like to remove the duplicates from this list and resort it?", "Removing duplicates", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        ' Check the user's response   
        If response = vbYes Then


            ' ToList runs the query before the Clear below, and without it the deferred query
            ' would read the emptied list.
            Dim SortedUnique = MyFT.ValueTranslationList.Distinct(New MyItemEqualityComparer).OrderBy(Function(x) String.Join("|", x.TK1, x.TK2, x.TK3, x.TK4)).ToList

            ' The list is refilled rather than replaced because the binding holds this same list,
            ' directly on Mono and through FT elsewhere.
            MyFT.ValueTranslationList.Clear()
            MyFT.ValueTranslationList.AddRange(SortedUnique)

            BindingSource.ResetBindings(False)
            UpdateScreen()
        End If
    End Sub


    Private Sub DataGridViewValueTranslations_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles DataGridViewValueTranslations.UserAddedRow
        ' Mono's grid leaves the translation it adds for its new row pending, and cancels it (and
        ' fails) when the user moves on; kept at once, it stays, and an empty one is dropped on closing.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then BindingSource.EndEdit()
    End Sub

    Private Sub DataGridViewValueTranslations_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewValueTranslations.DataError
        ' Handling the event keeps the grid from showing its default error dialog for a bad cell
        ' value.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' A null or empty result leaves the list unchanged. Otherwise it merges in the combinations
    ''' whose first column matches the target field regardless of case.
    ''' </summary>
    Private Async Sub RetrieveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RetrieveToolStripMenuItem.Click
        Try

            Using DT = Await MyBL.RetrieveCombinations(MyFT)
                If DT Is Nothing Then
                    MessageBox.Show("Could not retrieve any entries. No changes made.")
                    Exit Sub
                End If
                If DT.Rows.Count = 0 Then
                    MessageBox.Show("Did not find any combinations. No changes made.")
                    Exit Sub
                End If

                ' Columns 1 to 5 become TK1 to TK4 and Value, and a null becomes "". For example,
                ' with target "CITY", the row ("city", "A", null, null, null, "X") gives TK1 "A"
                ' and Value "X".
                Dim AllValueTranslations = DT.Rows.Cast(Of Data.DataRow).Where(Function(x) x(0).ToString.ToUpper = MyFT.TargetField.ToUpper).Select(Function(x) New BL_ValueTranslation With {.TK1 = NZ(x(1), "").ToString, .TK2 = NZ(x(2), "").ToString, .TK3 = NZ(x(3), "").ToString, .TK4 = NZ(x(4), "").ToString, .Value = NZ(x(5), "").ToString}).ToList
                ' Entries the comparer matches with existing ones are skipped, and repeats within
                ' the retrieved rows are also dropped.
                Dim NewUniqueEntries = AllValueTranslations.Except(MyFT.ValueTranslationList, New MyItemEqualityComparer)
                MyFT.ValueTranslationList.AddRange(NewUniqueEntries)
                BindingSource.ResetBindings(False)
                UpdateScreen()
            End Using
        Catch ex As Exception
            ' Failures are logged silently, and nothing is added.
            MyBL.DXstatus.Add(C_Message.Level.xError, "Unable to retrieve Value Combinations", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub
End Class
