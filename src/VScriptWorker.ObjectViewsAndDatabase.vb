' Menu handlers on the script worker form let the user view a selected migration's source and
' target data, maintain the script's internal database, and compare the current script with its
' latest cloud version. The view handlers switch on the runtime type of SelectedItem and act only
' for BLS_Migration. Database actions are passed to DX.ScriptWorker and MyScript.MyIntDataConn.
' The compare handler serializes the script in memory and compares it with the decompressed cloud
' script; any failure is logged to DXStatus, not raised.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.CoverPageProps
Imports DocumentFormat.OpenXml.Office2013.PowerPoint.Roaming
Imports Renci.SshNet
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices


Partial Public Class VScriptWorker
    Inherits Form


#Region "Global Object Linsting and Viewing"

    Private Async Sub MENU_VIEWSOURCE_Click(sender As Object, e As EventArgs) Handles MENU_VIEWSOURCE.Click

        Dim MyType = Me.SelectedItem.GetType

        ' Select Case checks the exact runtime type, so a class derived from BLS_Migration matches
        ' no case and the menu does nothing.
        Select Case MyType

            Case GetType(BLS_Migration)

                Dim MyMigration = CType(Me.SelectedItem, BLS_Migration)

                ' The preview table is built fresh by translating in SourceViewPreview mode, and
                ' Using disposes it once the display call finishes.
                Using MyTable = Await MyMigration.Translation.Translate(_BLT_Table_BaseClass.EnumImportMode.SourceViewPreview, Nothing)

                    Await VD_TABLEDATA_DISPLAY.DisplayDataTable(MyTable, "Pre-Translation SourceView for " & MyMigration.ObjectName, False)

                End Using


        End Select

    End Sub

    Private Async Sub MENU_VIEWTARGET_Click(sender As Object, e As EventArgs) Handles MENU_VIEWTARGET.Click

        Dim MyType = Me.SelectedItem.GetType

        Select Case MyType


            Case GetType(BLS_Migration)

                Dim MyMigration = CType(Me.SelectedItem, BLS_Migration)



                ' The target table belongs to the migration, so it is shown directly and is not
                ' disposed here.
                Await VD_TABLEDATA_DISPLAY.DisplayDataTable(MyMigration.TargetTable, Me.SelectedItem.ObjectName & " - Target Table: " & MyMigration.TargetTable.ObjectName)


        End Select


    End Sub

#End Region


    Private Async Sub CheckDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckToolStripMenuItem.Click
        ' The deep check reads the internal database's tables and removes those no object uses.
        Await MyScript.MyIntDataConn.Check(True)
    End Sub

    Private Async Sub SaveDatabaseAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportToolStripMenuItem.Click

        'OverRidden
        Await DX.ScriptWorker.ForbiddenSaveDatabaseAs(MyScript, Nothing)

    End Sub

    Private Async Sub ReAttachDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReAttachToolStripMenuItem.Click

        ' Order matters: after re-attaching, the internal database is synchronized to the script
        ' version, and only then is the script status reset.
        Await DX.ScriptWorker.ForbiddenReAttachDatabase(MyScript, Nothing)

        '08-APR-2026

        Await MyScript.MyIntDataConn.SynchronizeToScriptVersion(C_Message.InteractionLevel.TechnicalForceInteraction)

        '11-APR-2026

        Await MyScript.DXstatus.MyDXScriptStatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

    End Sub

    Private Async Sub CompareToCloudToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowChangesSinceLastSaveToolStripMenuItem.Click

        Try


            ' Without this key there is nothing to compare against, so the handler quietly does
            ' nothing.
            If Me.MyScript.MyPTVSSKey IsNot Nothing Then

                Dim CurProcessType As SDProcessTypeM = Await CType(Me.MyScript.MyPTVSSKey.PartitionAsObjectKey, SSObjectKey).ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.CloudOnly)

                ' The comparison uses whichever version the cloud process type marks as its
                ' default, read in CloudOnly mode.
                Dim ver_Object_Key As SSObjectKey = CurProcessType.DefaultProcessTypeVersionSSObjectKey

                Dim ver_Cloud As SDProcessTypeVersion = Await ver_Object_Key.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)


                If ver_Cloud Is Nothing Then Throw New Exception("Unable to read cloud object")

                Dim VerCloudScript As String = Await ver_Cloud.GetDeCompressedJSONScript
                If String.IsNullOrEmpty(VerCloudScript) Then
                    MessageBox.Show("Cannot access Script in the Cloud! Check the logs.")
                    Return
                End If

                Dim CurScript As String = MSerialize(Me.MyScript)

                ' Both sides are serialized script text, so the differences come back keyed by
                ' path and can be filtered by prefix.
                Dim MyDiffsRAW = CompareRecursive("This Version", CurScript, "Latest Cloud Version", VerCloudScript)

                'We delete all items under the key of "myPTVSSKey"
                MyDiffsRAW.RemoveAll(Function(x) x.Key.StartsWith("/myPTVSSKey"))


                ' Each difference becomes one line of the form "path:  value". An empty list joins
                ' to an empty string, which the next check turns into a message.
                Dim MyDiffsFinal = String.Join(vbCrLf, MyDiffsRAW.Select(Function(x) x.Key & ":  " & x.Value))

                If String.IsNullOrEmpty(MyDiffsFinal) Then
                    MyDiffsFinal = "Versions are identical"
                End If

                NiceTextEditorForm.ShowMe(MyDiffsFinal, $"Compare This Script Version({Me.MyScript.MyPTVSSKey.ToString}) to Latest Cloud Version({ver_Object_Key.ToString})", True, New DXLanguageRawText, Nothing)

            End If

        Catch ex As Exception
            ' The short message and the detail both carry the full exception text, and
            ' TechnicalForceInteraction makes sure the user sees it.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to compare scripts: " & ex.ToString, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try


    End Sub


End Class
