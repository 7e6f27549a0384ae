' A modal Windows Forms dialog that lists project objects of one type, filtered by a predicate,
' lets the user add, clone, rename, delete or edit them, and returns the chosen one. ShowMe sets
' the fields before ShowDialog. The Load handler then derives FilterType, FilterFunction, the
' columns and the menu visibility from MaintenanceMode, and calls FillList, which rebuilds the
' ListView from MyVirtualScript.GetObjects. Row selection stores the row's Tag in SelectedItem,
' which the item menu handlers act on and which ShowMe returns. Each row is registered with its
' item's DXstatus while shown, and is unregistered on refresh and on close.
Imports BririNia.V_DXCollections

Public Class V_DXCollections
    Dim MyVirtualScript As BL_Project
    Dim MyType As Type
    Dim FilterType As Type
    ''' <summary>
    ''' Starts as the input object, follows the list selection, and is the value ShowMe returns once
    ''' the dialog closes.
    ''' </summary>
    Dim SelectedItem As _BL_GENERICITem_BaseClass
    ''' <summary>
    ''' The predicate passed to ShowMe only survives in Any mode, because Load replaces it in the
    ''' Connections, table and Steps modes.
    ''' </summary>
    Dim FilterFunction As Func(Of _BL_GENERICITem_BaseClass, Boolean)
    Dim MaintenanceMode As EnumMaintenanceMode

    ''' <param name="DXType">Currently Working on the following Target Areas:   _BLC_Connection_BaseClass  |    _BLS_StepType_BaseClass</param>
    Public Shared Function ShowMe(MyVirtualScript As BL_Project, DXType As Type, MaintenanceMode As EnumMaintenanceMode, InputObject As _BL_GENERICITem_BaseClass, p_Caption As String, Optional p_FilterFunction As Func(Of _BL_GENERICITem_BaseClass, Boolean) = Nothing) As _BL_GenericItem_Interface
        ' The Using block disposes the form after ShowDialog returns; SelectedItem is read before
        ' that disposal happens.
        Using MyMainSearchForm As New V_DXCollections
            MyMainSearchForm.MyType = DXType
            MyMainSearchForm.MyVirtualScript = MyVirtualScript
            MyMainSearchForm.MaintenanceMode = MaintenanceMode
            MyMainSearchForm.SelectedItem = InputObject
            MyMainSearchForm.FilterFunction = p_FilterFunction
            MyMainSearchForm.Text = p_Caption
            MyMainSearchForm.ShowDialog()
            ' Whatever row was last selected is returned, however the dialog was closed; it is
            ' Nothing if the selection was cleared.
            Return MyMainSearchForm.SelectedItem
        End Using
    End Function

    Private Sub V_Collections_Load(sender As Object, e As EventArgs) Handles Me.Load

        For Each MyMode As EnumMaintenanceMode In System.Enum.GetValues(GetType(EnumMaintenanceMode))
            ' Only MaintenanceMode drives this choice; a value outside the five handled modes
            ' leaves Load at once, with no columns, menus or rows built.
            Select Case MaintenanceMode
                Case EnumMaintenanceMode.Connections
                    FilterFunction = Function(x)
                                         If TypeOf x Is _BLC_Connection_BaseClass Then
                                             ' Connections are kept unless their TypeName is
                                             ' "Internal Database", so that one is never offered
                                             ' in this list.
                                             Return DirectCast(x, _BLC_Connection_BaseClass).TypeName <> "Internal Database"
                                         End If
                                         Return False
                                     End Function
                    ' A caller-supplied MyType narrows the GetObjects query; otherwise the base
                    ' type of the mode is fetched.
                    FilterType = If(MyType Is Nothing, GetType(_BLC_Connection_BaseClass), MyType)
                Case EnumMaintenanceMode.TargetTables
                    FilterFunction = Function(x)
                                         If TypeOf x Is _BLT_Table_BaseClass Then
                                             ' Target and source tables share one base type and
                                             ' are told apart only by IsTarget.
                                             Return DirectCast(x, _BLT_Table_BaseClass).IsTarget
                                         End If
                                         Return False
                                     End Function
                    FilterType = If(MyType Is Nothing, GetType(_BLT_Table_BaseClass), MyType)

                Case EnumMaintenanceMode.SourceTables
                    FilterFunction = Function(x)
                                         If TypeOf x Is _BLT_Table_BaseClass Then
                                             Return Not DirectCast(x, _BLT_Table_BaseClass).IsTarget
                                         End If
                                         Return False
                                     End Function
                    FilterType = If(MyType Is Nothing, GetType(_BLT_Table_BaseClass), MyType)

                Case EnumMaintenanceMode.Steps
                    FilterFunction = Function(x)
                                         If TypeOf x Is _BLS_StepType_BaseClass Then
                                             Return True
                                         End If
                                         Return False
                                     End Function
                    FilterType = If(MyType Is Nothing, GetType(_BLS_StepType_BaseClass), MyType)

                ' No FilterFunction is assigned here, so a caller predicate, such as the
                ' where-used one, still applies.
                Case EnumMaintenanceMode.Any
                    FilterType = If(MyType Is Nothing, GetType(_BL_GENERICITem_BaseClass), MyType)

                Case Else

                    Exit Sub

            End Select
            ' Ends the loop after its first pass, so the mode setup runs once.
            Exit For
        Next


        ' Three shared columns come first, then mode-specific ones; their order must match the
        ' SubItems order added in FillList.
        ListViewDXObjects.Columns.Clear()
        ListViewDXObjects.Columns.Add("Name")
        ListViewDXObjects.Columns.Add("Type")
        ListViewDXObjects.Columns.Add("Used Count")

        Select Case MaintenanceMode

            Case EnumMaintenanceMode.SourceTables, EnumMaintenanceMode.TargetTables

                ListViewDXObjects.Columns.Add("Rows")
                ListViewDXObjects.Columns.Add("Data Size")
                ListViewDXObjects.Columns.Add("Connection")
                ListViewDXObjects.Columns.Add("Generated Path")

            Case EnumMaintenanceMode.Connections
                ListViewDXObjects.Columns.Add("Category")
                ListViewDXObjects.Columns.Add("Entered?")
                ListViewDXObjects.Columns.Add("Read Only?")
                ListViewDXObjects.Columns.Add("Visible on Web?")
                ListViewDXObjects.Columns.Add("Generated Path")

            Case EnumMaintenanceMode.Steps
                ListViewDXObjects.Columns.Add("Last Changed")

            Case EnumMaintenanceMode.Any
                ListViewDXObjects.Columns.Add("Last Changed")

        End Select
        ' Hidden in every mode, although the selection handler still toggles its Enabled state.
        DatabaseofConnectionToolStripMenuItem.Visible = False

        ' Only the SourceTables and Connections modes fill this list, so only they get an Add
        ' submenu.
        Dim ListOfPossibleConnections As List(Of Type) = Nothing
        Select Case MaintenanceMode
            Case EnumMaintenanceMode.Any
                AddToolStripMenuItem.Visible = False
                MENU_DELETE.Visible = False
                MENU_CLONE.Visible = False
                RenameToolStripMenuItem.Visible = False

            Case EnumMaintenanceMode.Steps
                AddToolStripMenuItem.Visible = False
                MENU_DELETE.Visible = False
                MENU_CLONE.Visible = False
                RenameToolStripMenuItem.Visible = False

            Case EnumMaintenanceMode.SourceTables
                ListOfPossibleConnections = DX.ScriptWorker.ListOfNewSourceTableTypes

            ' In TargetTables mode, delete is the only edit action left visible.
            Case EnumMaintenanceMode.TargetTables
                AddToolStripMenuItem.Visible = False
                MENU_DELETE.Visible = True
                MENU_CLONE.Visible = False  'Disabled
                RenameToolStripMenuItem.Visible = False

            Case EnumMaintenanceMode.Connections
                ' Without MyType, every new connection type is offered; with it, Add can create
                ' only that one type.
                If MyType Is Nothing Then
                    ListOfPossibleConnections = DX.ScriptWorker.ListOfNewConnectionTypes  'All
                Else
                    ListOfPossibleConnections = New List(Of Type) From {MyType} 'Only one specific connection
                End If

            Case Else
                AddToolStripMenuItem.Visible = False
                MENU_DELETE.Visible = False
                MENU_CLONE.Visible = False
                RenameToolStripMenuItem.Visible = False

        End Select

        If ListOfPossibleConnections IsNot Nothing Then
            ' AddToolStripMenuItem_Click reads the clicked entry's Tag as the Type to create.
            BL_DXMenuBuilder.Add_ContextMenu(AddToolStripMenuItem, ListOfPossibleConnections, AddressOf AddToolStripMenuItem_Click)
        End If
        FillList()
        CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)


    End Sub

    ''' <summary>
    ''' Rebuilds every row from the registry, reselecting SelectedItem if it is still listed.
    ''' </summary>
    Sub FillList()
        ' Stays 0 when no row matches SelectedItem.
        Dim LastItemSelected As Integer
        Try
            ListViewDXObjects.BeginUpdate()
            ' Rows are detached from their item's DXstatus before the list is cleared, so status
            ' updates stop targeting removed rows.
            For Each ItemviewRow As ListViewItem In ListViewDXObjects.Items
                Dim MYBL_item = DirectCast(ItemviewRow.Tag, _BL_GENERICITem_BaseClass)
                If MYBL_item IsNot Nothing Then MYBL_item.DXstatus.RemoveControl(ItemviewRow)
            Next
            ListViewDXObjects.Items.Clear()
            Try
                Dim ItemList = MyVirtualScript.GetObjects(FilterType)

                ' Sorting uses the joined TypeGroup and TypeName string, so items group first by
                ' group text, then by type name.
                For Each DX_ITEM As _BL_GENERICITem_BaseClass In ItemList.OrderBy(Function(x) x.TypeGroup + x.TypeName)
                    ' A Nothing filter lets every fetched item through.
                    If FilterFunction IsNot Nothing AndAlso Not FilterFunction(DX_ITEM) Then Continue For
                    DX_ITEM.Check(False)



                    Dim MyLVItem As ListViewItem
                    MyLVItem = ListViewDXObjects.Items.Add(DX_ITEM.ObjectName)
                    ' Naming the row after ObjectName is what lets Rename and Clone find it with
                    ' ContainsKey and Find.
                    MyLVItem.Name = DX_ITEM.ObjectName

                    ' For example, "BririNia.BLC_SQLLocalDB" is shown as "BLC SQLLocalDB".
                    MyLVItem.SubItems.Add(DX_ITEM.TypeName.Replace("BririNia.", "").Replace("_", " "))
                    ' For example, an item with 2 parents shows "2", and one with none shows "Not
                    ' used".
                    Dim UsedInfo As String = If(DX_ITEM.DXParents.Count >= 1, DX_ITEM.DXParents.Count.ToString, "Not used")


                    MyLVItem.SubItems.Add(UsedInfo)

                    Select Case MaintenanceMode
                        Case EnumMaintenanceMode.SourceTables, EnumMaintenanceMode.TargetTables
                            ' The padded dash stands in when no row count is known.
                            MyLVItem.SubItems.Add(If(DX_ITEM.DXstatus.DataRows Is Nothing, "      -       ", DX_ITEM.DXstatus.DataRows.ToString))
                            MyLVItem.SubItems.Add(DX_ITEM.DXstatus.DataSizeString)
                            Dim Connectie = CType(DX_ITEM, _BLT_Table_BaseClass).GenericConnection
                            ' The connection column is left blank for BLCI_SQLLocalDB, and the
                            ' null-conditional yields Nothing when no connection is set.
                            MyLVItem.SubItems.Add(If(TypeOf Connectie Is BLCI_SQLLocalDB, "", Connectie?.ObjectName))
                            MyLVItem.SubItems.Add(CType(DX_ITEM, _BLT_Table_BaseClass).GetFinalPathForUser)


                        Case EnumMaintenanceMode.Connections
                            MyLVItem.SubItems.Add(NZ(CType(DX_ITEM, _BLC_Connection_BaseClass).ConnectionType.ToString, ""))


                            ' "Entered?" shows Yes only when RunTimeParameterValue is set.
                            MyLVItem.SubItems.Add(If(CType(DX_ITEM, _BLC_Connection_BaseClass).RunTimeParameterValue Is Nothing, "", "Yes"))
                            MyLVItem.SubItems.Add(If(CType(DX_ITEM, _BLC_Connection_BaseClass).ReadOnlyConnection, "Yes", "No, Write is enabled"))
                            MyLVItem.SubItems.Add(If(CType(DX_ITEM, _BLC_Connection_BaseClass).Visible, "Yes", "No, Hidden on WEB UI"))
                            MyLVItem.SubItems.Add(CType(DX_ITEM, _BLC_Connection_BaseClass).UserDisplayGeneratedFinalPath)

                        Case EnumMaintenanceMode.Steps
                            MyLVItem.SubItems.Add(AIDate(CType(DX_ITEM, _BLS_StepType_BaseClass).ConfigLastChanged))

                        Case EnumMaintenanceMode.Any
                            MyLVItem.SubItems.Add(AIDate(DX_ITEM.ConfigLastChanged))

                    End Select

                    MyLVItem.ImageKey = DX_ITEM.TypeName
                    ' The Tag is how the selection, close and refresh code get back from a row to
                    ' its item.
                    MyLVItem.Tag = DX_ITEM
                    ' This reselects the input object, or a freshly cloned or added one, after
                    ' each rebuild.
                    If DX_ITEM.Equals(SelectedItem) Then
                        MyLVItem.Selected = True
                        MyLVItem.Focused = True
                        LastItemSelected = MyLVItem.Index
                    End If
                    ' Registers the row with the item's status, paired with the RemoveControl
                    ' calls on refresh and close.
                    DX_ITEM.DXstatus.UpdateControl(MyLVItem)



                Next
            Finally
                ' Running EndUpdate in Finally keeps the list from staying suspended if building a
                ' row throws.
                ListViewDXObjects.EndUpdate()
            End Try

            ' Columns are sized to their content, then widened to at least 90 pixels so narrow
            ' content or headers stay readable.
            ListViewDXObjects.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            For Each column As ColumnHeader In ListViewDXObjects.Columns
                If column.Width < 90 Then
                    column.Width = 90
                End If
            Next
            ListViewDXObjects.HoverSelection = False
            ' Scrolls only with more than three rows and a selection below the first, because
            ' index 0 is already at the top.
            If ListViewDXObjects.Items.Count > 3 AndAlso LastItemSelected > 0 Then
                ListViewDXObjects.EnsureVisible(LastItemSelected)
            End If

        Catch ex As Exception
            ' Failures are logged silently as an abort; rows added before the error stay in the
            ' list.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub

    Private Sub RenameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RenameToolStripMenuItem.Click
        If SelectedItem Is Nothing Then Exit Sub
        ' Label editing is switched on only for this action; AfterLabelEdit switches it off again.
        ListViewDXObjects.LabelEdit = True
        If ListViewDXObjects.Items.ContainsKey(SelectedItem.ObjectName) Then
            ListViewDXObjects.Items(SelectedItem.ObjectName).BeginEdit()
        End If
    End Sub


    Private Sub ListViewDXObjects_DoubleClick(sender As Object, e As EventArgs) Handles ListViewDXObjects.DoubleClick
        ' Closing on double-click makes the clicked row's item the result of ShowMe.
        Close()
    End Sub

    Private Sub DeleteDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ItemStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ItemStatusToolStripMenuItem.Click
        If SelectedItem Is Nothing Then Exit Sub
        V_STATUS.ShowMe(SelectedItem)
    End Sub

    Private Sub ListViewDXObjects_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles ListViewDXObjects.ItemSelectionChanged
        If ListViewDXObjects.SelectedItems.Count > 0 Then
            ' Only the first selected row counts; the two Enabled flags are refreshed only while
            ' something is selected.
            SelectedItem = ListViewDXObjects.SelectedItems(0).Tag
            EditInputParametersToolStripMenuItem.Enabled = (TypeOf SelectedItem Is _BLC_Connection_BaseClass)
            DatabaseofConnectionToolStripMenuItem.Enabled = (TypeOf SelectedItem Is BLC_SQLLocalDB)
        Else
            SelectedItem = Nothing
        End If
        ' With no selection, the whole object menu is disabled, so its handlers rarely see
        ' Nothing.
        MENU_DXObjects.Enabled = SelectedItem IsNot Nothing
    End Sub

    Private Sub MENU_CLONE_Click(sender As Object, e As EventArgs) Handles MENU_CLONE.Click
        If SelectedItem Is Nothing Then Exit Sub
        ' The clone goes into the same script with the same runtime type.
        Dim MyNewCloned = SelectedItem.DXItemClone(SelectedItem.MyScript, SelectedItem.GetType)
        ' Making the clone SelectedItem lets FillList reselect it during the rebuild.
        SelectedItem = MyNewCloned
        FillList()
        ' If the clone is filtered out of this view, nothing is selected.
        If ListViewDXObjects.Items.ContainsKey(SelectedItem.ObjectName) Then
            ListViewDXObjects.Items.Find(MyNewCloned.ObjectName, False)(0).Selected = True
        End If

    End Sub

    Private Sub V_DXCollections_Closed(sender As Object, e As EventArgs) Handles Me.FormClosed
        Try
            For Each ItemviewRow As ListViewItem In ListViewDXObjects.Items
                Dim MyBL_item = DirectCast(ItemviewRow.Tag, _BL_GENERICITem_BaseClass)
                ' Any error here, such as a row without a Tag, is swallowed so closing always
                ' completes.
                MyBL_item.DXstatus.RemoveControl(ItemviewRow)
            Next
        Catch
        Finally

        End Try

    End Sub


    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToolStripMenuItem.Click
        ' The clicked entry's Tag names the type to create.
        Dim MyNewObject As _BL_GENERICITem_BaseClass = BL_Project.NewDXItem(CType(CType(sender, ToolStripMenuItem).Tag, Type))
        ' The result is reassigned because AddToRegistry returns the object to use from then on.
        MyNewObject = MyVirtualScript.AddToRegistry(MyNewObject, BL_Project.EnumScenario.NewObject)
        ' Objects other than connections open in the property grid straight away for editing.
        If MyNewObject.TypeGroup <> "DX Connection" Then VPropertyGrid.EditMe(MyNewObject)

        FillList()

        Try
            ListViewDXObjects.Items.Find(MyNewObject.ObjectName, False)(0).Selected = True
        Finally

        End Try
        ' Selecting the new row raises ItemSelectionChanged, which makes SelectedItem the new
        ' object before Check runs.
        SelectedItem.Check(False)
    End Sub

    Private Sub DetailToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DetailToolStripMenuItem.Click
        ListViewDXObjects.View = View.Details
    End Sub

    Private Sub TilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TilesToolStripMenuItem.Click
        ListViewDXObjects.View = View.Tile
    End Sub

    Private Sub LargeIconToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LargeIconToolStripMenuItem.Click
        ListViewDXObjects.View = View.LargeIcon
    End Sub

    Private Sub ToolStripMenuItemWhereUsed_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemWhereUsed.Click
        If SelectedItem Is Nothing Then Exit Sub
        Dim SelectedParentObjects = SelectedItem.DXParents
        ' Opens a nested dialog over the base type in Any mode, keeping only objects listed in the
        ' selected item's DXParents; the value it returns is discarded.
        V_DXCollections.ShowMe(MyVirtualScript, GetType(_BL_GENERICITem_BaseClass), EnumMaintenanceMode.Any, Nothing, $"DX Objects using {SelectedItem.ObjectName}", Function(x) SelectedItem.DXParents.Contains(x))


    End Sub


    Private Async Sub ToolStripMenuItemEdit_Click(sender As Object, e As EventArgs) Handles MENU_Edit.Click
        Try
            If SelectedItem Is Nothing Then Return
            ' Edits happen in the property grid, then Check is awaited before refreshing, so the
            ' status and columns reflect the changes.
            VPropertyGrid.EditMe(SelectedItem)
            Await SelectedItem.Check(False)
            FillList()
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub


    Private Async Sub EditInputParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditInputParametersToolStripMenuItem.Click
        Try
            If SelectedItem Is Nothing Then Return

            ' Connections collect their user parameters through the parameter input dialog; other
            ' groups fall back to the property grid.
            Select Case SelectedItem.TypeGroup

                Case "DX Connection"
                    ' The project process supplies the partition key that the parameter input
                    ' needs.
                    Dim ProjectProcess = Await SelectedItem.MyScript.MyProcess
                    Await BL_UserParameterInput.GetInput(ProjectProcess.MyObjectKey.Partition, DirectCast(SelectedItem, _BLC_Connection_BaseClass).UserParameterList, False, Nothing)

                Case Else
                    VPropertyGrid.EditMe(SelectedItem)

            End Select

            ' The item is rechecked after either path, and the list is rebuilt.
            Await SelectedItem.Check(False)
            FillList()
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub

    Private Async Sub MENU_DELETE_Click(sender As Object, e As EventArgs) Handles MENU_DELETE.Click
        If SelectedItem Is Nothing Then Exit Sub
        ' Deletion is refused while any parent still references the object, so links are never
        ' left dangling.
        If SelectedItem.DXParents.Count > 0 Then
            MessageBox.Show("This object is still used and cannot be deleted")
            Exit Sub
        End If
        Await SelectedItem.Delete(Nothing)
        FillList()
    End Sub

    Private Async Sub ListViewDXObjects_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles ListViewDXObjects.AfterLabelEdit
        ' WinForms passes Nothing when the edit was cancelled or left unchanged, so no rename is
        ' tried.
        If e.Label Is Nothing Then Exit Sub
        Dim Succeeded As Boolean = Await SelectedItem.Rename(e.Label)
        If Not Succeeded Then
            MessageBox.Show("Objectname already exists or has invalid characters")
            ' A failed rename reverts the label to the old name.
            e.CancelEdit = True
        End If
        ' Turning LabelEdit off again means rows can only be renamed through the menu.
        ListViewDXObjects.LabelEdit = False

    End Sub


    Private Async Sub CreateDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateDatabaseToolStripMenuItem.Click
        ' Relies on the selection handler enabling this menu only for BLC_SQLLocalDB items.
        Await DirectCast(SelectedItem, BLC_SQLLocalDB).CreateDB
    End Sub


    ''' <summary>
    ''' Chooses the filter, the columns and the allowed actions that Load sets up for the dialog.
    ''' </summary>
    Public Enum EnumMaintenanceMode
        Connections
        SourceTables
        TargetTables
        Steps
        Any
    End Enum

End Class
