' An import step that holds a list of source tables and imports them in parallel when run. Each
' table in SourceTables lists this step in its DXParents, and adding, removing, deleting and
' deserializing all keep that back-reference in step. After JSON loading the tables are known only
' by keys until SerializationFollowUp resolves them; after XML loading they are matched against
' the script registry. Execute shrinks the internal database when it is over a size limit, then
' passes the list to the shared ImportTablesAsync, which starts one tracked task per non-target
' table and then checks each resulting status.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization

Public Class BLS_Import
    Inherits _BLS_StepType_BaseClass

    Public Const ConstTypeName As String = "Import"
    Public Const ConstObjectType As String = "DXSImport"

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    Public Sub New()
        MyBase.new()
        DXstatus = New C_DXSTATUS_Import
        ObjectName = "New Import"
    End Sub

    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName

    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2016/001"
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.Import

    <Browsable(False)>
    <JsonIgnore>
    Public Property SourceTables As New List(Of _BLT_Table_BaseClass)

    <Browsable(False)>
    <XmlIgnore>
    <JsonInclude>
    Public Property SourceTablesJsonKeys As List(Of String)
        Get
            ' The getter builds keys from the live tables on every read. The setter stores
            ' incoming keys in a separate field that only SerializationFollowUp reads, so a read
            ' after a set returns keys of SourceTables, not the value just set.
            Return SourceTables.Select(Function(x) BL_Project.DXObjectKey(x)).ToList
        End Get
        Set(value As List(Of String))
            _Sourcetablejsonkeys = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the table keys read from JSON until SerializationFollowUp resolves them; Nothing
    ''' afterwards.
    ''' </summary>
    Dim _Sourcetablejsonkeys As List(Of String)

    ''' <summary>
    ''' Assigned in the constructor with an import-specific status object and left out of JSON.
    ''' </summary>
    <JsonIgnore> Public Overrides Property DXstatus As C_DXSTATUS_BaseClass 'sets in constructor

    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerialzationType As BL_Project.SerializationType)
        Select Case SerialzationType
            Case BL_Project.SerializationType.XML
                If SourceTables Is Nothing Then Exit Select
                For i = 0 To SourceTables.Count - 1
                    ' Swaps each deserialized table for the instance the registry returns under
                    ' MatchObject, then records this step as that instance's parent.
                    SourceTables(i) = MyScript.AddToRegistry(SourceTables(i), BL_Project.EnumScenario.MatchObject)
                    SourceTables(i).DXParents.Add(Me)
                Next

            Case BL_Project.SerializationType.Json
                If _Sourcetablejsonkeys Is Nothing Then Exit Select
                For Each key In _Sourcetablejsonkeys
                    ' Keys with no matching object are skipped without a message, so the list can
                    ' end up shorter than the key list.
                    Dim obj As _BLT_Table_BaseClass = FindMyDXobjectIfexists(key)
                    If obj IsNot Nothing Then
                        _SourceTables.Add(obj)
                        UpdateMyChildsParents(obj, Nothing)
                    End If
                Next
                ' Clearing the keys makes a second JSON follow-up exit at once instead of adding
                ' the same tables again.
                _Sourcetablejsonkeys = Nothing
        End Select
    End Sub


    Public Sub AddSourceTable(p_SourceTable As _BLT_Table_BaseClass, CT As CancellationToken)

        ' The duplicate check runs before any lock is taken; a repeat shows a message and changes
        ' nothing.
        If SourceTables.Contains(p_SourceTable) Then
            MessageBox.Show("You may not add the same table twice. Create a duplicate table if needed")
            Exit Sub
        End If
        Dim lockheld As Boolean
        Dim releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        ' The lock is keyed on the current task id, or Guid.Empty outside a task. If it is not
        ' acquired, an error goes to the script worker status and nothing is added.
        lockheld = LockManagement.LockObject(Me, releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))

        If Not lockheld Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to add Table " & p_SourceTable.ObjectName, C_Message.InteractionLevel.TechnicalForceInteraction)
            Exit Sub
        End If

        Try
            SourceTables.Add(p_SourceTable)
            p_SourceTable.DXParents.Add(Me)
        Finally
            ' Released in Finally so the lock is freed even if adding the table or its parent link
            ' throws.
            releaser.dispose()
        End Try
    End Sub

    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As CancellationToken) As Task(Of Boolean)

        ' SubStepMode is not used; the step always imports everything.
        If Not Await ImportAllSourceTables(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CT) Then Return False

        Return True

    End Function

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        For Each tbl In SourceTables
            ' Each table is checked deep whatever p_DeepCheck says, and the first failure stops
            ' the loop; an empty list passes.
            If Not Await tbl.Check(True) Then Return False

        Next
        Return True
    End Function

    Public Async Function RemoveSourceTable(p_SourceTable As _BLT_Table_BaseClass, CT As CancellationToken) As Task(Of Boolean)

        ' Returns False if the user declines or the table is not in the list; DXParents changes
        ' only after a successful removal.
        If Not MessageBox.Show("Are you sure you want to remove table " & p_SourceTable.ObjectName & " ?", "Delete Table", MessageBoxButtons.YesNo) = DialogResult.Yes Then Return False

        If Not SourceTables.Remove(p_SourceTable) Then Return False

        p_SourceTable.DXParents.Remove(Me)
        ' Permanent deletion is offered only when no other step still lists the table as a parent.
        If p_SourceTable.DXParents.Count = 0 Then
            If MessageBox.Show("Would you like to Delete this Source Table permanently as it is no longer used in any other Steps?", "Delete Table", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Await p_SourceTable.Delete(CT)
            End If
        End If

        Return True

    End Function

    Private Async Function ImportAllSourceTables(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As CancellationToken) As Task(Of Boolean)

        Dim size = Await MyScript.MyIntDataConn.GetSize
        ' Single quotes in the database name are doubled so it stays a valid SQL string literal.
        ' TRUNCATEONLY releases free space at the end of the files without moving pages.
        If size > BLCI_SQLLocalDB.DatabaseShrinkTriggerSize Then Await MyScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(Nothing, $"DBCC SHRINKDATABASE ('{Replace(MyScript.MyIntDataConn.Name, "'", "''")}', TRUNCATEONLY)")

        If Not Await ImportTablesAsync(Me, p_mode, False, SourceTables, CT) Then Return False

        Return True

    End Function


    ''' <summary>
    ''' Shared so other steps can run the same import; MyDXO receives the failure messages.
    ''' </summary>
    Public Overloads Shared Async Function ImportTablesAsync(MyDXO As _BL_GENERICITem_BaseClass, p_mode As _BLT_Table_BaseClass.EnumImportMode, MigrationStepImport As Boolean, SourceTables As List(Of _BLT_Table_BaseClass), CT As CancellationToken) As task(Of Boolean)
        Dim tasks As New List(Of Guid)
        For Each tbl In SourceTables

            'If we are in a migration project. Import only tables that need importing
            If MigrationStepImport Then
                ' In migration mode only Missing, Errors or Initial tables are imported. Others
                ' are skipped but still checked below, so an ExecutedOk table is skipped and
                ' passes.
                Select Case tbl.DXstatus.StatusEnum
                    Case StatusHelper.SLevels.Missing, StatusHelper.SLevels.Errors, StatusHelper.SLevels.Initial
                        'NOOP

                    Case Else
                        Continue For
                End Select
                If tbl.IsTarget Then Continue For 'Never import the target
            End If
            If Not tbl.IsTarget Then 'Never import the target
                ' Imports start without being awaited here; each returns a Guid that is collected
                ' for the wait below.
                tasks.Add(DXExtensions.FireAndTrack(Function(token) tbl.AsyncImportExportWithLock(_BLT_Table_BaseClass.EnumImportMode.ImportAll, token), $"Importing {tbl}", CT))
            Else 'Reset the target, so that the Import Mode can be updated on the target
                ' Reached only outside migration mode, because migration targets are skipped
                ' above. The target is reset to CreateWithNoData instead of being imported.
                Await tbl.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.CreateWithNoData)
            End If
        Next

        ' All imports must finish before their statuses are read.
        Await DX.AwaitAllAsync(tasks)

        'Check Status of the results
        For Each tbl In SourceTables.Where(Function(x) Not x.IsTarget) 'Ignore the target. It is checked at the end.
            ' The first failing table ends the method. InitialWithData fails unless in migration
            ' mode or the table takes user input. Errors is logged as an error, and any other
            ' status, such as Missing, is logged as an abort.
            Select Case tbl.DXstatus.StatusEnum
                Case StatusHelper.SLevels.ExecutedOk, StatusHelper.SLevels.Warnings
                    'NOOP
                Case StatusHelper.SLevels.InitialWithData
                    If Not MigrationStepImport And Not tbl.DataSourceType = _BLT_Table_BaseClass.EnumDataSourceType.FromUserInput Then
                        MyDXO.DXstatus.Add(C_Message.Level.xAbort, "Import stopped due to " & tbl.ObjectName, C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If
                Case StatusHelper.SLevels.Errors
                    MyDXO.DXstatus.Add(C_Message.Level.xError, "Import stopped due to " & tbl.ObjectName, C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                Case Else
                    MyDXO.DXstatus.Add(C_Message.Level.xAbort, "Import stopped due to " & tbl.ObjectName, C_Message.InteractionLevel.TechnicalSilent)
                    Return False
            End Select
        Next

        Return True
    End Function

    Public Overrides Async Function _DELETE(CT As CancellationToken) As Task(Of Boolean)
        For Each tbl In SourceTables
            ' A table whose only parent is this step is deleted fully: unregistered, connection
            ' cleared and its internal table dropped. A shared table only loses this step as a
            ' parent. If Delete returns False, the table stays registered but without this parent.
            If tbl.DXParents.Count = 1 AndAlso tbl.DXParents(0).Equals(Me) Then
                tbl.DXParents.Remove(Me)
                If Await tbl.Delete(Nothing) Then
                    tbl.GenericConnection = Nothing
                    MyScript.DeleteFromRegistry(tbl)
                    tbl.DXParents.Clear()
                    'Also delete the table from the connection
                    Await MyScript.MyIntDataConn.DeleteIntTable(tbl)
                End If
            Else
                tbl.DXParents.Remove(Me)
            End If
        Next
        SourceTables.Clear()
        MyScript.DeleteFromRegistry(Me)
        For Each parent In DXParents
            ' Removes this step from each parent group's Children before the parent list is
            ' cleared.
            CType(parent, _BL_Group_BaseClass).Children.Remove(Me)
        Next
        DXParents.Clear()

        Return True
    End Function
End Class
