' Menu and button handlers for the migration form that reset table status or refresh translations.
' Each reset handler returns early if the table it needs is Nothing, then awaits Reset on that
' table's DXstatus with one option. Some menu captions differ from the option passed.
Imports System.Windows
Imports System.Xml.Serialization
Imports System.Threading


Partial Public Class VS_Migration
    Inherits System.Windows.Forms.Form
    Implements _VS_ConfigForm_Interface
    Private Async Sub OnlyStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OnlyStatusToolStripMenuItem.Click

        If MyBL.TargetTable Is Nothing Then Exit Sub
        ' Despite the "only status" caption, this resets the target table with CreateWithNoData.
        Await MyBL.TargetTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.CreateWithNoData)

    End Sub

    Private Async Sub MENU_SOURCETABLERESETALL_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLERESETALL.Click

        If SelectedSourceTable Is Nothing Then Exit Sub
        ' Initialize is the full reset, unlike the status-only handler below.
        Await SelectedSourceTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)

    End Sub

    Private Async Sub MENU_SOURCETABLERESETSTATUS_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLERESETSTATUS.Click

        If SelectedSourceTable Is Nothing Then Exit Sub
        Await SelectedSourceTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

    End Sub

    Private Async Sub ButtonTranslate_Click(sender As Object, e As EventArgs) Handles ButtonTranslate.Click

        ' Translations are refreshed first, so the dialog opens on updated data. It passes no
        ' cancellation token.
        Await MyBL.Translation.UpdateTranslations(CancellationToken.None)
        VS_FieldTranslation.ShowMe(MyBL.Translation)

    End Sub

    Private Async Sub CreateTableWithNoDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateTableWithNoDataToolStripMenuItem.Click

        ' Needs a selected source table as well, but only the target table is reset.
        If SelectedSourceTable Is Nothing OrElse MyBL.TargetTable Is Nothing Then Exit Sub
        Await MyBL.TargetTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.CreateWithNoData)

    End Sub

    Private Async Sub OnlyMessagesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OnlyMessagesToolStripMenuItem.Click

        If MyBL.TargetTable Is Nothing Then Exit Sub
        ' Same ResetStatusOnly option as the source-table handler, applied to the target table.
        Await MyBL.TargetTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

    End Sub
End Class
