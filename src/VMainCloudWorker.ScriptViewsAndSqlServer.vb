' Menu handlers on the main form that switch the displayed script view or manage the local SQL
' Server instance. Each view handler sets CurrentView first. It then picks a last-modified window
' and the no-user option, runs each combobox's change handler directly, and awaits StartMainWindow
' last so the window opens with the new view and filters. The instance handlers await
' BLC_SQLLocalDB operations between BusyState(True) and BusyState(False). Results and exceptions
' are reported to DX.ScriptWorker.DXStatus.
Imports System.Collections.Concurrent
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports BririNia.DX
Imports BririNia.SDFactory
Imports BririNia.SDFactory.MainCloudWorker
Imports BririNia.BLC_SQLLocalDB
Imports BririNia.SDLogs
Imports Web.WebView2.DX.SmartBrowser


Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows every script through the "*" name pattern, limited to a one-week last-modified window.
    ''' </summary>
    Private Async Sub ScriptViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScriptViewToolStripMenuItem.Click
        CurrentView = New SDView_Script_by_Name("*")
        LastModifiedCombobox.SelectedItem = Const_ComboWeek
        ' The handler is called explicitly so the filter is applied even when the chosen item was
        ' already selected, because setting SelectedItem raises no change event then.
        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Const_ComboNoUser
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        ' Awaited only after the view and both filters are set, so the window starts with the
        ' final state.
        Await StartMainWindow()
    End Sub

    Private Async Sub ToolStripMenuItem_ScriptView_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_ScriptView.Click
        ' InputBox returns an empty string on Cancel or on blank input, and both cases end the
        ' handler silently.
        Dim locNameToSearch As String = InputBox("Script Name Search", "Script Search", "Test")

        If locNameToSearch = "" Then
            Exit Sub
        End If

        ' For example "ab" (length 2) is rejected with a warning, while "abc" (length 3) goes on;
        ' spaces count toward the length.
        If locNameToSearch.Length < 3 Then
            MessageBox.Show("Please enter at least 3 characters for the search.", "Invalid Search", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        CurrentView = New SDView_Script_by_Name(locNameToSearch)
        ' A name search uses a one-month window, wider than the week used by the wildcard view.
        LastModifiedCombobox.SelectedItem = Const_ComboMonth

        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Const_ComboNoUser
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        Await StartMainWindow()
    End Sub

    Private Async Sub ToolStripMenuItem_ScriptViewByID_Click(sender As Object, e As EventArgs) Handles DisplayVersionsToolStripMenuItem.Click
        ' With no selected node, the ?. operator yields Nothing; TypeOf Nothing is False, so the
        ' handler then does nothing.
        Dim lSelectedObject As Object = TreeViewCustomer.SelectedNode?.Tag
        Dim lScriptId As String = ""

        If TypeOf lSelectedObject Is SSObjectKey Then
            ' Resolves the selected key in the CheckIfCloudChanged retrieval mode; a Nothing
            ' result leaves the current view unchanged.
            Dim lSSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(lSelectedObject, SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
            If lSSObjectKey IsNot Nothing Then
                ' The kdv of the resolved key becomes the script ID, and that view gets a one-year
                ' window.
                lScriptId = lSSObjectKey.kdv
                CurrentView = New SDView_Script_by_ID(lScriptId)
                LastModifiedCombobox.SelectedItem = Const_ComboYear
                LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
                MineCombobox.SelectedItem = Const_ComboNoUser
                MineCombobox_SelectedIndexChanged(Nothing, Nothing)
                Await StartMainWindow()
            End If

        End If

    End Sub


    Private Async Sub CheckSQLServerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCheckInstance.Click
        Try
            ' BusyState(True) is inside the Try so the Finally clears it even when the check
            ' throws.
            BusyState(True)
            Dim lstate = Await BLC_SQLLocalDB.CheckMyInternalSQLServer()

            ' The ok and orphaned-database states are only reported; a missing or unreachable
            ' instance offers creation; any other state does nothing.
            Select Case lstate
                Case BLC_SQLLocalDB.SQLServerInstanceState.ok
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Instance {DX.ScriptWorker.SQLInstanceName} Is present And working", C_Message.InteractionLevel.TechnicalForceInteraction)

                Case BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_ok_but_OrphanedDatabasesMayExist
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"Instance {DX.ScriptWorker.SQLInstanceName} Is present but orphaned databases may exist", C_Message.InteractionLevel.TechnicalForceInteraction)

                Case BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_InstanceMissingOrUnavailable, BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_UnableToConnectToInstance
                    If MessageBox.Show("Would you Like To create a New Database Server Instance?", "Create New Instance?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' A new instance name is generated before CreateLocalDbInstance runs.
                        Dim lRs = BLC_SQLLocalDB.GenerateNewSqlLocalDBInstanceName()
                        Dim lRslt As Boolean = Await BLC_SQLLocalDB.CreateLocalDbInstance()

                        ' A False result is logged as an error; a True result is logged as created
                        ' or checked.
                        If Not lRslt Then
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To create instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
                        Else
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Successfully created (Or checked) instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
                        End If
                    End If

                Case Else


            End Select

        Catch ex As Exception
            ' Exceptions from the check or from instance creation are logged with the exception
            ' object attached.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To check instance {DX.ScriptWorker.SQLInstanceName}", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            BusyState(False)
        End Try
    End Sub

    Private Async Sub CreateDXSQLServerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCreateInstance.Click


        ' Confirmation comes first, and the busy state is set only after the user answers Yes.
        If MessageBox.Show($"Are you sure you want To create SQL Server Instance {DX.ScriptWorker.SQLInstanceName}?", "Create Internal Database Server Instance", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Try


                BusyState(True)
                Dim lstate = Await BLC_SQLLocalDB.CreateLocalDbInstance()
                If Not lstate Then
                End If
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To create instance {DX.ScriptWorker.SQLInstanceName}", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
            Finally
                BusyState(False)
            End Try

        End If
    End Sub

    Private Async Sub CleanInternalDatabasesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCleanInstance.Click

        ' Removes every database on the instance through RemoveDXSQlServerDatabases, but only
        ' after a Yes answer.
        If MessageBox.Show($"Are you sure you want To delete all the Databases from this Instance?", "Create Internal Database Server Instance", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Try
                BusyState(True)
                Dim lstate = Await BLC_SQLLocalDB.RemoveDXSQlServerDatabases()
                If Not lstate Then
                End If
            Catch ex As Exception
                ' Exceptions are logged here, and the Finally clears the busy state in every case.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To remove databases from instance {DX.ScriptWorker.SQLInstanceName}", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
            Finally
                BusyState(False)


            End Try
        End If
    End Sub

End Class
