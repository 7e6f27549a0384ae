' A WinForms configuration view for an import object. It shows that object's source tables as
' icons in a ListView and keeps their order in step with MyBL.SourceTables. DXDisplay must run
' first: it stores MyBL, sorts and lists the tables, and registers the form, the status strip and
' each item with status objects, which DXClose later unregisters. Mouse and selection events keep
' SelectedSourceTable current, most menu handlers act on it, and EnableSourceTableMenuOptions
' turns it into enabled or visible menu entries. Adding, cloning, deleting, renaming and editing
' rebuild the drop-down menus through BuildDropDowns.
Imports BririNia.BL_Project

Public Class VS_Import
    Implements _VS_ConfigForm_Interface
    ''' <summary>
    ''' Assigned only in DXDisplay; the handlers dereference it without checks, so they rely on
    ''' DXDisplay having run.
    ''' </summary>
    Dim MyBL As BLS_Import
    ''' <summary>
    ''' The table behind the chosen icon, taken from the item's Tag, or Nothing when no table is
    ''' chosen.
    ''' </summary>
    Dim SelectedSourceTable As _BLT_Table_BaseClass = Nothing
    ''' <summary>
    ''' Offset of the mouse from the pressed item's top-left corner. For an item at (100,40) pressed
    ''' at (110,50) this is (10,10), so a move to (200,90) places the item at (190,80) and the grab
    ''' point stays under the cursor.
    ''' </summary>
    Private HeldDownPoint As Point
    ''' <summary>
    ''' The item pressed in MouseDown; it is reset to Nothing on every MouseUp, so moves without a
    ''' pressed button do nothing.
    ''' </summary>
    Private HeldDownItem As ListViewItem
    ''' <summary>
    ''' Set by any mouse move while an item is held, so MouseUp rewrites SourceTables only after a
    ''' real drag.
    ''' </summary>
    Private ItemReordered As Boolean = False
    Private _locked As Boolean
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim propertyInfo = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        propertyInfo.SetValue(ListViewSourceTables, True)
    End Sub


    ''' <summary>
    ''' Called on every DXDisplay. It gives the list a single column and uses one 32x32, 32-bit
    ''' image list for the large, small and state images.
    ''' </summary>
    Public Sub SetUp_listview()


        ListViewSourceTables.Columns.Clear()
        ListViewSourceTables.Columns.Add("Source Table")
        ListViewSourceTables.Columns(0).Width = 70
        ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        ListViewSourceTables.View = View.LargeIcon
        ListViewSourceTables.Font = New Font(FontFamily.GenericSansSerif, 9)
        ListViewSourceTables.BorderStyle = BorderStyle.Fixed3D
        DXImageList.ImageSize = New Size(32, 32)
        DXImageList.ColorDepth = ColorDepth.Depth32Bit
        ListViewSourceTables.LargeImageList = DXImageList
        ListViewSourceTables.SmallImageList = DXImageList
        ListViewSourceTables.StateImageList = DXImageList
    End Sub


    ''' <summary>
    ''' Items.Item(key) finds the icon by its Name, which is always set to the table's ObjectName,
    ''' so Name must follow every rename. LabelEdit is switched on only for this edit, and
    ''' AfterLabelEdit switches it off again.
    ''' </summary>
    Private Sub RENAMESourceTableItem_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_RENAME.Click
        If SelectedSourceTable Is Nothing Then Exit Sub
        ListViewSourceTables.LabelEdit = True                       ' Rename selected table in ListView and Script
        ListViewSourceTables.Items.Item(SelectedSourceTable.ObjectName).BeginEdit()
    End Sub
    Private Sub ListViewSourceTables_MouseDown(sender As Object, e As MouseEventArgs) Handles ListViewSourceTables.MouseDown
        Dim ht As ListViewHitTestInfo = ListViewSourceTables.HitTest(e.Location)

        ' Free placement is needed while dragging; MouseUp switches AutoArrange back on so the
        ' dropped icon snaps to the grid.
        ListViewSourceTables.AutoArrange = False
        HeldDownItem = ListViewSourceTables.GetItemAt(e.X, e.Y)
        If HeldDownItem IsNot Nothing Then HeldDownPoint = New Point(e.X - HeldDownItem.Position.X, e.Y - HeldDownItem.Position.Y)

        ' A click on empty background clears the chosen table and disables the table-specific
        ' entries.
        If ht.Location = ListViewHitTestLocations.None Then
            SelectedSourceTable = Nothing
            EnableSourceTableMenuOptions(False)
        Else
            SelectedItem()
            EnableSourceTableMenuOptions(True)
        End If

    End Sub
    Private Sub ListViewSourceTables_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles ListViewSourceTables.ItemSelectionChanged
        SelectedItem()

    End Sub

    ''' <summary>
    ''' Reads only the first selected item; its Tag holds the table object.
    ''' </summary>
    Private Sub SelectedItem()
        If ListViewSourceTables.SelectedItems.Count <> 0 Then
            SelectedSourceTable = ListViewSourceTables.SelectedItems(0).Tag
            EnableSourceTableMenuOptions(True)
        Else
            SelectedSourceTable = Nothing
            EnableSourceTableMenuOptions(False)
        End If

    End Sub

    ''' <summary>
    ''' Import and Rename need a chosen non-target table, and Delete needs any chosen table. Status
    ''' needs a chosen table and a True argument. For example, a chosen target table enables Delete,
    ''' leaves Import and Rename disabled and labels Edit "Display Table".
    ''' </summary>
    Private Sub EnableSourceTableMenuOptions(ClickOnSourcetable As Boolean)

        Dim flagSourceTableIsSelected As Boolean = False
        Dim flagSourceTableImportable As Boolean = False


        If SelectedSourceTable IsNot Nothing And ClickOnSourcetable Then
            flagSourceTableIsSelected = True
            flagSourceTableImportable = Not SelectedSourceTable.IsTarget
            SourceViewStatusToolStripMenuItem.Enabled = True
        Else
            SourceViewStatusToolStripMenuItem.Enabled = False
        End If


        MENU_SOURCETABLE_IMPORT.Enabled = flagSourceTableIsSelected And flagSourceTableImportable
        MENU_SourceTable_DELETE.Enabled = flagSourceTableIsSelected

        ' Visibility depends on SelectedSourceTable alone. If the argument is False while a table
        ' is still set, Edit stays visible but reads "Display Table".
        If SelectedSourceTable IsNot Nothing Then
            MENU_SourceTable_Edit.Visible = True
            If flagSourceTableIsSelected And flagSourceTableImportable Then
                MENU_SourceTable_Edit.Text = "Edit Table"
            Else
                MENU_SourceTable_Edit.Text = "Display Table"
            End If

        Else
            MENU_SourceTable_Edit.Visible = False
        End If

        MENU_SourceTable_RENAME.Enabled = flagSourceTableIsSelected And flagSourceTableImportable


        ' Always enabled, because its handler checks for Nothing itself.
        MENU_SourceTable_VIEW.Enabled = True
    End Sub

    Private Sub MENU_SourceTable_edit_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_Edit.Click
        If SelectedSourceTable Is Nothing Then
            Exit Sub
        End If

        ' IsTarget is passed along with the table. The drop-downs are rebuilt after ShowMe
        ' returns, so they reflect the table's state after editing.
        VT_Edit_Table.ShowMe(SelectedSourceTable, SelectedSourceTable.IsTarget)

        BuildDropDowns()

    End Sub

    Private Sub SourceViewStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SourceViewStatusToolStripMenuItem.Click
        V_STATUS.ShowMe(SelectedSourceTable)
    End Sub
    ''' <summary>
    ''' Fills three menus: new table types, existing non-target tables of the script, and target
    ''' tables. Every entry of all three sends its click to Context_Add_Source, which tells a type
    ''' entry from a table entry by its Tag.
    ''' </summary>
    Private Sub BuildDropDowns()

        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceView_ADDNEWSOURCE, DX.ScriptWorker.ListOfNewSourceTableTypes, AddressOf Context_Add_Source)
        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceView_ADDEXISTING, MyBL.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Where(Function(x) CType(x, _BLT_Table_BaseClass).IsTarget = False).ToList, AddressOf Context_Add_Source)
        BL_DXMenuBuilder.Add_ContextMenu(MENU_CLEAR_EXISTING_TARGET, MyBL.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Where(Function(x) CType(x, _BLT_Table_BaseClass).IsTarget = True).ToList, AddressOf Context_Add_Source)

    End Sub
    ''' <summary>
    ''' Mirrors the UpdateControl registrations made in DXDisplay, MENU_CLONE_Click and the add
    ''' handlers. The MyBL check covers a close before DXDisplay has run.
    ''' </summary>
    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose


        MENU_SourceView_ADDNEWSOURCE.DropDownItems.Clear()
        MENU_SourceView_ADDEXISTING.DropDownItems.Clear()
        If MyBL IsNot Nothing Then
            MyBL.DXstatus.RemoveControl(StatusStrip1)
            MyBL.DXstatus.RemoveControl(Me)
        End If

        For Each item As ListViewItem In ListViewSourceTables.Items
            Dim item_tablebaseclass As _BL_GENERICITem_BaseClass = item.Tag
            If item_tablebaseclass IsNot Nothing Then
                item_tablebaseclass.DXstatus.RemoveControl(item)
            End If

        Next

        ' unregister instances of this view

    End Sub

    Private Sub ListViewSourceTables_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        Using pen As Pen = New Pen(Color.Black)
            e.Graphics.DrawLine(pen, 0, 0, e.Item.Bounds.Right + 20, e.Item.Bounds.Bottom + 20)
        End Using
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)
    End Sub

    Private Sub ListViewSourceTables_MouseMove(sender As Object, e As MouseEventArgs) Handles ListViewSourceTables.MouseMove
        If Not HeldDownItem Is Nothing Then

            ItemReordered = True
            ' The offset stored in MouseDown keeps the item in the same place relative to the
            ' cursor.
            HeldDownItem.Position = New Point(e.Location.X - HeldDownPoint.X, e.Location.Y - HeldDownPoint.Y)
        End If

    End Sub

    Private Sub ListViewSourceTables_MouseUp(sender As Object, e As MouseEventArgs) Handles ListViewSourceTables.MouseUp
        If ItemReordered Then
            Dim nearestItem As ListViewItem
            ListViewSourceTables.AutoArrange = True
            ' AutoArrange is switched on first so the dropped item snaps into the grid. The item
            ' now to its left decides its place in SourceTables; at the start of a later row the
            ' last item of the row above does, and in the first row it goes to the front.
            nearestItem = ListViewSourceTables.Items.Item(HeldDownItem.Index).FindNearestItem(SearchDirectionHint.Left)
            ' Without a left neighbour the item starts a row. With three icons per row, A B C / X
            ' D, the search goes up from X to A, then right to B and C, and stops at C because C
            ' has no right neighbour, so X is inserted after C. The walk stops before reaching the
            ' dropped item itself.
            If nearestItem Is Nothing Then
                nearestItem = HeldDownItem.FindNearestItem(SearchDirectionHint.Up)
                Do While nearestItem IsNot Nothing AndAlso nearestItem.FindNearestItem(SearchDirectionHint.Right) IsNot Nothing AndAlso nearestItem.FindNearestItem(SearchDirectionHint.Right) IsNot HeldDownItem
                    nearestItem = nearestItem.FindNearestItem(SearchDirectionHint.Right)
                Loop
            End If
            ' The item is removed before the neighbour's index is read, so the index already
            ' reflects the shorter list. For example, [A,X,B,C] with X dropped after C becomes
            ' [A,B,C]; C is at index 2, so X goes to index 3.
            MyBL.SourceTables.Remove(HeldDownItem.Tag)
            If nearestItem Is Nothing Then
                MyBL.SourceTables.Insert(0, HeldDownItem.Tag)
            Else
                MyBL.SourceTables.Insert(MyBL.SourceTables.IndexOf(nearestItem.Tag) + 1, HeldDownItem.Tag)
            End If
            ListViewSourceTables.AutoArrange = True

        End If

        ' Runs after every release, so the next press starts a fresh drag state.
        ItemReordered = False
        HeldDownItem = Nothing
    End Sub
    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)

    End Sub


    Private Sub MENU_CLONE_Click(sender As Object, e As EventArgs) Handles MENU_CLONE.Click
        Dim newsourcetable As _BLT_Table_BaseClass
        If SelectedSourceTable Is Nothing Then
            Exit Sub
        End If
        newsourcetable = SelectedSourceTable.DXItemClone(SelectedSourceTable.MyScript, SelectedSourceTable.GetType())
        SelectedSourceTable = newsourcetable
        MyBL.AddSourceTable(SelectedSourceTable, Nothing)
        ' Name is set to ObjectName so that the rename lookup by key finds the new icon.
        SelectedSourceTable.DXstatus.UpdateControl(ListViewSourceTables.Items.Add(New ListViewItem With {.Text = SelectedSourceTable.ObjectName, .Name = SelectedSourceTable.ObjectName, .Tag = SelectedSourceTable}))
        ' Stored in UTC, like the other ConfigLastChanged updates in this class.
        MyBL.ConfigLastChanged = Now.ToUniversalTime()
        BuildDropDowns()
    End Sub

    ''' <summary>
    ''' Handles the key for both the form and the list. F2 starts a rename only while the list is
    ''' the active control.
    ''' </summary>
    Private Sub VS_Import_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles MyBase.PreviewKeyDown, ListViewSourceTables.PreviewKeyDown


        If e.KeyCode = Keys.F2 Then

            Dim comp = ActiveControl.Name
            Select Case comp
                Case ListViewSourceTables.Name
                    RENAMESourceTableItem_Click(Nothing, Nothing)
            End Select

        End If

    End Sub

    Private Sub AddAllSourceTablesFromThisScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddAllSourceTablesFromThisScriptToolStripMenuItem.Click
        ' Takes script objects whose TypeGroup is "DX Table" and are not targets. DirectCast
        ' throws if such an object is not a _BLT_Table_BaseClass. Tables already in SourceTables
        ' are skipped, so running this twice adds nothing new.
        For Each kvp As KeyValuePair(Of String, _BL_GENERICITem_BaseClass) In MyBL.MyScript.DXObjects.Where(Function(x) x.Value.TypeGroup = "DX Table").Where(Function(x) DirectCast(x.Value, _BLT_Table_BaseClass).IsTarget = False)
            Dim sourcetable As _BLT_Table_BaseClass = kvp.Value
            If MyBL.SourceTables.Contains(sourcetable) Then
                Continue For
            End If
            MyBL.AddSourceTable(sourcetable, Nothing)
            sourcetable.DXstatus.UpdateControl(ListViewSourceTables.Items.Add(New ListViewItem With {.Text = sourcetable.ObjectName, .Name = sourcetable.ObjectName, .Tag = sourcetable}))
        Next
        MyBL.ConfigLastChanged = Now.ToUniversalTime
    End Sub

    ''' <summary>
    ''' The menu item's Tag is either a System.Type, which creates a new table, registers it in the
    ''' script and runs its wizard, or an existing table object. Either way, a table already in
    ''' SourceTables is refused with a message instead of being added again.
    ''' </summary>
    Public Async Sub Context_Add_Source(sender As Object, e As EventArgs) ' Add new DXITEM to Script       (Combine Existing new)
        Dim newsourcetable As _BLT_Table_BaseClass
        If TypeOf CType(sender, ToolStripMenuItem).Tag Is System.Type Then
            newsourcetable = NewDXItem(CType(sender, ToolStripMenuItem).Tag)
            MyBL.MyScript.AddToRegistry(newsourcetable, EnumScenario.NewObject)
            Await newsourcetable.AddNewWizard(Nothing)

        Else
            newsourcetable = CType(sender, ToolStripMenuItem).Tag
        End If


        If MyBL.SourceTables.Contains(newsourcetable) Then
            MessageBox.Show("The same DX Table may not be added twice. (Clone the table if necessary))")

        Else
            MyBL.AddSourceTable(newsourcetable, Nothing)
            newsourcetable.DXstatus.UpdateControl(ListViewSourceTables.Items.Add(New ListViewItem With {.Text = newsourcetable.ObjectName, .Name = newsourcetable.ObjectName, .Tag = newsourcetable}))
        End If


    End Sub

    ''' <summary>
    ''' The icon is removed only when RemoveSourceTable reports True. The code uses the first
    ''' selected item as the icon of SelectedSourceTable. Calling SelectedItem afterwards recomputes
    ''' the choice and the menu states from what remains selected.
    ''' </summary>
    Private Async Sub DELETESourceTable_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_DELETE.Click
        If SelectedSourceTable IsNot Nothing Then
            Dim myresult = Await MyBL.RemoveSourceTable(SelectedSourceTable, Nothing)
            If myresult = True Then
                Dim item = ListViewSourceTables.SelectedItems.Item(0)
                SelectedSourceTable.DXstatus.RemoveControl(item)
                ListViewSourceTables.Items.Remove(item)
                ListViewSourceTables.AutoArrange = True
                BuildDropDowns()
                SelectedItem()
            End If

        End If
    End Sub

    Private Async Sub ListViewSourceTables_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles ListViewSourceTables.AfterLabelEdit
        ' Label is Nothing when the edit is cancelled or left unchanged, and then nothing here
        ' runs.
        If e.Label IsNot Nothing Then
            ' When Rename returns False, CancelEdit restores the old text, so the icon text and
            ' ObjectName do not drift apart.
            If Await SelectedSourceTable.Rename(e.Label) = False Then
                MessageBox.Show("Objectname already exists or has invalid characters")
                e.CancelEdit = True
            Else
                ListViewSourceTables.Items.Item(e.Item).Name = SelectedSourceTable.ObjectName
            End If

            ListViewSourceTables.LabelEdit = False
            BuildDropDowns()
        End If
    End Sub

    Private Async Sub MENU_SOURCETABLE_IMPORT_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLE_IMPORT.Click
        If SelectedSourceTable IsNot Nothing Then
            If Not SelectedSourceTable.IsTarget Then
                ' Runs only for non-target tables. ConfigureAwait(False) lets any continuation run
                ' off the UI thread, and nothing follows the await here.
                Await CentralObjectDispatch.SyncUserExecuteDXTable(SelectedSourceTable, _BLT_Table_BaseClass.EnumImportMode.ImportAll).ConfigureAwait(False)

            End If
        End If

    End Sub

    Private Async Sub MENU_SourceTable_VIEW_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_VIEW.Click
        If SelectedSourceTable IsNot Nothing Then
            Await VD_TABLEDATA_DISPLAY.DisplayDataTable(SelectedSourceTable, "Source Table: " & SelectedSourceTable.ObjectName)
        End If
    End Sub
    ''' <summary>
    ''' Sets MyBL, sorts its tables, rebuilds menus and list, checks each table before listing it,
    ''' then registers the status controls and shows the form; it always returns True.
    ''' </summary>
    Public Async Function DXDisplay(p_MyBL As _BL_GENERICITem_BaseClass) As Task(Of Boolean) Implements _VS_ConfigForm_Interface.DXDisplay
        SelectedSourceTable = Nothing
        MyBL = p_MyBL

        ' The sort replaces any order saved by dragging. For example, (Csv,b), (Sql,a), (Csv,a)
        ' become (Csv,a), (Csv,b), (Sql,a).
        MyBL.SourceTables = MyBL.SourceTables.OrderBy(Function(x) x.TypeName).ThenBy(Function(x) x.ObjectName).ToList
        BuildDropDowns()
        ToolStripButtonProject.Text = MyBL.ObjectName

        SetUp_listview()

        ListViewSourceTables.BeginUpdate()
        ListViewSourceTables.Items.Clear()
        ' An exception in Check or while adding an item ends the loop. Tables already added stay
        ' listed, later ones are left out, and the form is still shown after the exception is
        ' logged.
        Try
            For Each entry As _BLT_Table_BaseClass In MyBL.SourceTables
                Await entry.Check(False)
                Dim l = ListViewSourceTables.Items.Add(entry.ObjectName)
                l.Tag = entry
                l.Name = entry.ObjectName
                entry.DXstatus.UpdateControl(l)
            Next
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Cancelled", ex.ToString(), C_Message.InteractionLevel.TechnicalSilent)

        End Try


        ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        ListViewSourceTables.EndUpdate()
        MENU_SourceTable_Edit.Enabled = True
        MyBL.DXstatus.UpdateControl(StatusStrip1)
        MyBL.DXstatus.UpdateControl(Me)
        Show()

        ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        Return True
    End Function
    ''' <summary>
    ''' The three reset handlers differ only in the option they pass: this one uses
    ''' CreateWithNoData.
    ''' </summary>
    Private Async Sub MENU_SOURCETABLERESETALL_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLERESETALL.Click
        If SelectedSourceTable IsNot Nothing Then
            Await SelectedSourceTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.CreateWithNoData)

        End If
    End Sub

    Private Async Sub MENU_SOURCETABLERESETSTATUS_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLERESETSTATUS.Click
        If SelectedSourceTable IsNot Nothing Then
            ' Passes ResetStatusOnly, the option named for resetting only the status.
            Await SelectedSourceTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
        End If
    End Sub

    Private Async Sub MENU_DeleteTableCompletely_Click(sender As Object, e As EventArgs) Handles DeleteTableToolStripMenuItem.Click
        If SelectedSourceTable IsNot Nothing Then
            ' Passes Initialize, from the handler named for deleting the table completely.
            Await SelectedSourceTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
        End If
    End Sub
End Class
