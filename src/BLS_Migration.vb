' Defines a migration step that pulls rows from one or more source tables, runs them through its
' Translation object, and exports the result into one target table. At runtime tables are held as
' live objects, but in JSON they are written as registry keys, so SerializationFollowUp must run
' after loading to resolve keys (or XML-loaded copies) back to registered objects and restore
' parent links. AddSourceTable, Execute and ProposeTargetFields lock the step through
' LockManagement and release it in a Finally block. Each table's DXParents list records the steps
' using it, and RemoveSourceTable and _DELETE consult it before a table is deleted for good.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class BLS_Migration
    Inherits _BLS_StepType_BaseClass
    Public Const ConstTypeName As String = "Migration"
    Public Const ConstObjectType As String = "DXSTranslate"
    ''' <summary>
    ''' Decides how the target table is shared: SerializationFollowUp registers an Append_Only
    ''' target with MatchObject, and _DELETE refuses to drop a clearing step while another migration
    ''' appends to the same target.
    ''' </summary>
    Public Enum EnumAppendType
        Clear_Table_First_Then_Append = 0
        Append_Only = 1
    End Enum

    Public Enum MigrationStepExecution

        All = 1
        ImportAllSourceTables = 2
        Translate = 3
    End Enum


    ''' <summary>
    ''' Hidden from the property grid and both serializers; always reports ConstObjectType.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    Private _TypeName As String = ConstTypeName
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    Private _Version As String = "2016/001"
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    ''' <summary>
    ''' Image is loaded from the project resources when the step is constructed.
    ''' </summary>
    Private _image As System.Drawing.Image = My.Resources.SDResources.Translation
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property IconName As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property


    ''' <summary>
    ''' Live table objects; not written to JSON, where SourceTablesJsonKeys carries them instead.
    ''' </summary>
    Private Property _SourceTables As List(Of _BLT_Table_BaseClass) = New List(Of _BLT_Table_BaseClass)

    <Browsable(False)>
    <JsonIgnore>
    Public Property SourceTables As List(Of _BLT_Table_BaseClass)
        Get
            Return _SourceTables
        End Get
        Set(ByVal value As List(Of _BLT_Table_BaseClass))
            _SourceTables = value
        End Set
    End Property


    ''' <summary>
    ''' The getter projects the current SourceTables to registry keys for writing; the setter only
    ''' parks incoming keys in _SourceTablesJsonKeys, so reading this back after deserialization
    ''' reflects _SourceTables, not the parked keys.
    ''' </summary>
    <Browsable(False)>
    <JsonInclude>
    <XmlIgnore>
    Public Property SourceTablesJsonKeys() As List(Of String)
        Get
            Return SourceTables.Select(Function(x) BL_Project.DXObjectKey(x)).ToList
        End Get
        Set(ByVal value As List(Of String))
            _SourceTablesJsonKeys = value
        End Set
    End Property
    ''' <summary>
    ''' Holds keys read from JSON until the Json branch of SerializationFollowUp resolves them,
    ''' after which it is set to Nothing.
    ''' </summary>
    Private _SourceTablesJsonKeys As List(Of String)

    <Browsable(False)>
    <JsonIgnore>
    Public Property TargetTable() As _BLT_Table_BaseClass
        Get
            Return _TargetTable
        End Get
        Set(ByVal value As _BLT_Table_BaseClass)
            ' Gets both the new and the old table, so it has to run before the backing field is
            ' overwritten.
            UpdateMyChildsParents(value, _TargetTable)
            _TargetTable = value
        End Set
    End Property
    Private _TargetTable As _BLT_Table_BaseClass

    ''' <summary>
    ''' Key is built from the target's TypeGroup and ObjectName; a step with no target writes
    ''' Nothing.
    ''' </summary>
    <Browsable(False)>
    <JsonInclude>
    <XmlIgnore>
    Public Property TargetTableJsonKey() As String
        Get
            If TargetTable IsNot Nothing Then
                Return BL_Project.DXObjectKey(TargetTable.TypeGroup, TargetTable.ObjectName)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            _DeserializedTargetTableJsonKey = value
        End Set
    End Property
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Private _DeserializedTargetTableJsonKey As String

    ''' <summary>
    ''' Not marked JsonIgnore, so the translation is serialized inline with the step.
    ''' </summary>
    <Browsable(False)>
    Public Property Translation As BL_Translation = New BL_Translation()

    <JsonIgnore>
    Public Overrides Property DXstatus As C_DXSTATUS_BaseClass = New C_DXSTATUS_Migration


    ''' <summary>
    ''' New steps default to clearing the target before loading.
    ''' </summary>
    <Browsable(False)>
    Public Property Append As EnumAppendType = EnumAppendType.Clear_Table_First_Then_Append

    ''' <summary>
    ''' The new step is registered as a parent of its own Translation so the translation can reach
    ''' its owning step.
    ''' </summary>
    Public Sub New()


        Me.ObjectName = "New Migration"
        Me.Translation.DXParents.Add(Me)
    End Sub

    ''' <summary>
    ''' Must run after deserialization and before the step is used; it rewires references that the
    ''' serializer could not restore.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                ' An Append_Only target is always matched to an existing registry object, whatever
                ' scenario the caller passed; otherwise the caller's scenario decides.
                If Append = EnumAppendType.Append_Only Then
                    ' AddToRegistry returns the object to keep, and assigning through the
                    ' TargetTable property runs UpdateMyChildsParents for the swap.
                    TargetTable = MyScript.AddToRegistry(TargetTable, BL_Project.EnumScenario.MatchObject)
                Else
                    TargetTable = MyScript.AddToRegistry(TargetTable, Scenario)
                End If

                ' Guard keeps the step from appearing twice in the target's parent list.
                If TargetTable.DXParents.Contains(Me) = False Then TargetTable.DXParents.Add(Me)
                Translation.DXstatus.MyOwner = Translation
                Translation.DXParents.Add(Me)
                Translation.MyScript = MyScript
                ' Flattens the ValueTranslations table into each field translation: rows whose
                ' column 0 matches the field's TargetField case-insensitively supply TK1 to TK4
                ' from columns 1 to 4 and Value from column 5, with nulls turned into empty
                ' strings. For example a row ("CITY","A",null,null,null,"Alpha") lands on the
                ' field with TargetField "city" as TK1 "A", Value "Alpha".
                If Translation.ValueTranslations IsNot Nothing AndAlso Translation.ValueTranslations.Rows.Count > 0 Then
                    For Each ft In Translation.FieldTranslations
                        Dim dt = From x As DataRow In Translation.ValueTranslations.Rows Where x(0).ToString.ToUpper = ft.TargetField.ToUpper
                        Dim lst = (From x In dt Select New BL_ValueTranslation With {
                    .TK1 = DXC.NZ(x(1), "").ToString,
                    .TK2 = DXC.NZ(x(2), "").ToString,
                    .TK3 = DXC.NZ(x(3), "").ToString,
                    .TK4 = DXC.NZ(x(4), "").ToString,
                    .Value = DXC.NZ(x(5), "").ToString
                    }).ToList
                        ft.ValueTranslationList = lst
                    Next
                    ' Emptying the table means a repeated follow-up skips this block because
                    ' Rows.Count is then 0.
                    Translation.ValueTranslations.Clear()
                End If

                If SourceTables IsNot Nothing Then
                    For i = 0 To SourceTables.Count - 1
                        ' Source tables are always matched, never created, and replaced in place
                        ' by index so the list order is kept.
                        SourceTables(i) = MyScript.AddToRegistry(SourceTables(i), BL_Project.EnumScenario.MatchObject)
                        If SourceTables(i).DXParents.Contains(Me) = False Then SourceTables(i).DXParents.Add(Me)
                    Next
                End If

            Case BL_Project.SerializationType.Json

                ' Resolved tables are appended to whatever _SourceTables already holds; keys that
                ' find no object are dropped, so the list can end up shorter than the key list.
                If _SourceTablesJsonKeys IsNot Nothing Then
                    For Each key In _SourceTablesJsonKeys
                        Dim k = FindMyDXobjectIfexists(key)
                        If k IsNot Nothing Then
                            _SourceTables.Add(k)
                            UpdateMyChildsParents(k, Nothing)
                        End If
                    Next
                    _SourceTablesJsonKeys = Nothing
                End If

                If _DeserializedTargetTableJsonKey IsNot Nothing Then
                    ' Writes the backing field directly, bypassing the setter, and then links
                    ' parents with Nothing as the old table.
                    _TargetTable = MyScript.FindMyDXobjectIfexists(_DeserializedTargetTableJsonKey)
                    UpdateMyChildsParents(_TargetTable, Nothing)
                    _DeserializedTargetTableJsonKey = Nothing
                End If

                ' Same wiring of the translation's owner, parent and script as in the XML branch.
                Translation.DXstatus.MyOwner = Translation
                Translation.DXParents.Add(Me)
                Translation.MyScript = MyScript
        End Select
    End Sub

    ''' <summary>
    ''' Contains uses the list's equality check, so adding the same table object again only shows a
    ''' message and changes nothing.
    ''' </summary>
    Public Sub AddSourceTable(p_SourceTable As _BLT_Table_BaseClass, CT As System.Threading.CancellationToken)
        If SourceTables.Contains(p_SourceTable) Then
            MessageBox.Show("You may not add the same table twice. Create a duplicate table if needed")
            Return
        End If

        Dim releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        ' The lock is keyed on this step and tagged with the current task id, or Guid.Empty when
        ' no task id is available.
        Dim LockAquired As Boolean = LockManagement.LockObject(Me, releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
        If Not LockAquired Then

            ' A locked step is reported through the script worker's status rather than the step's
            ' own.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to add Source Table as Step is locked", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return
        End If
        Try
            SourceTables.Add(p_SourceTable)
            If p_SourceTable.DXParents.Contains(Me) = False Then p_SourceTable.DXParents.Add(Me)
        Finally
            ' Released in Finally so the lock is freed even if the add throws; both change
            ' timestamps are stamped in UTC either way.
            releaser.Dispose()
            Translation.ConfigLastChanged = Now.ToUniversalTime
            ConfigLastChanged = Now.ToUniversalTime
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the target with a new SQLLocalDB table that takes over the old one's name, fields,
    ''' filter and documentation, then assigns it through TargetTable so parent links are updated.
    ''' </summary>
    Public Sub ConvertTargetTableToLocal()

        Dim TargetTableLocal As _BLT_Table_BaseClass = BL_Project.NewDXItem(GetType(BLTI_SQLLocalDB))

        TargetTableLocal.IsTarget = True
        MyScript.AddToRegistry(TargetTableLocal, BL_Project.EnumScenario.NewObject)
        TargetTableLocal.ObjectName = TargetTable.ObjectName
        TargetTableLocal.Fields.AddRange(TargetTable.Fields)
        TargetTableLocal.Filter = TargetTable.Filter
        TargetTableLocal.Documentation = TargetTable.Documentation

        TargetTable = TargetTableLocal
    End Sub
    ''' <summary>
    ''' Sets the script first because registration below depends on it. When no target exists one is
    ''' created from TargetTableType, the step is registered, and the result of the table's
    ''' AddNewWizard is returned; the step stays registered whatever the wizard returns.
    ''' </summary>
    Public Async Function FinishNewMigrationFromTree(MyVirtualScript As BL_Project, TargetTableType As Type, CT As Threading.CancellationToken) As Task(Of Boolean)
        Me.MyScript = MyVirtualScript
        If TargetTable Is Nothing Then
            TargetTable = BL_Project.NewDXItem(TargetTableType)
            TargetTable.IsTarget = True
            Me.MyScript.AddToRegistry(Me, BL_Project.EnumScenario.NewObject)
            Return Await TargetTable.AddNewWizard(CT)
        Else
            Me.MyScript.AddToRegistry(Me, BL_Project.EnumScenario.NewObject)
        End If

        Return True
    End Function

    Public Overrides Async Function Check(Optional ByVal p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function
    ''' <summary>
    ''' All and LoopOverride run import, translation and export in that order and stop with False at
    ''' the first failure; MigrationTranslationOnly only retranslates and returns True regardless of
    ''' the translation's status; other modes return True without work. Any exception is logged on
    ''' the step and turns into False.
    ''' </summary>
    Protected Overrides Async Function Execute(ByVal SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As Threading.CancellationToken) As Task(Of Boolean)


        Dim releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        Dim LockAquired As Boolean = LockManagement.LockObject(Me, releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
        If LockAquired = False Then
            Me.DXstatus.Add(C_Message.Level.xError, "Unable To lock Translation", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Try
            Select Case SubStepMode

                Case _BLS_StepType_Interface.EnumSubStep.All, _BLS_StepType_Interface.EnumSubStep.LoopOverride
                    If Await ImportAllSourceTables(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CT) = False Then Return False
                    Await Translation.UpdateTranslations(CT)
                    ' The returned table is disposed at once; only the status the translation
                    ' leaves behind is used.
                    Using tb = Await Translation.Translate(_BLT_Table_BaseClass.EnumImportMode.TranslateAll, CT)
                    End Using
                    ' Export runs only when the translation ended ExecutedOk; any other status
                    ' returns False.
                    If Translation.DXstatus.StatusEnum = StatusHelper.SLevels.ExecutedOk Then

                        Return Await TargetTable.AsyncImportExportWithLock(_BLT_Table_BaseClass.EnumImportMode.ExportAll, CT)

                    End If
                    Return False

                Case _BLS_StepType_Interface.EnumSubStep.MigrationTranslationOnly
                    Await Translation.UpdateTranslations(CT)
                    Using tb = Await Translation.Translate(_BLT_Table_BaseClass.EnumImportMode.TranslateAll, CT)
                    End Using

                Case Else
                    'Nothing yet
            End Select
            Return True
        Catch ex As Exception
            Dim Msg As Exception = ex
            DXstatus.Add(C_Message.Level.xError, "Unable to Perform Translation: ", Msg, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            releaser.Dispose()
        End Try
    End Function
    Public Async Function CheckSourceView(Optional ByVal p_DeepCheck As Boolean = False) As Task(Of Boolean)

        Return True
    End Function

    ''' <summary>
    ''' Needs the user's confirmation; returns False when declined or when the table was not in the
    ''' list.
    ''' </summary>
    Public Async Function RemoveSourceTable(p_SourceTable As _BLT_Table_BaseClass, CT As System.Threading.CancellationToken) As Task(Of Boolean)

        If MessageBox.Show("Are you sure you want to remove table " & p_SourceTable.ObjectName & " ?", "Delete Table", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return False
        If SourceTables.Remove(p_SourceTable) = False Then Return False
        Translation.ConfigLastChanged = Now.ToUniversalTime
        p_SourceTable.DXParents.Remove(Me)
        ' Once no step references the table, the user is offered a permanent delete.
        If p_SourceTable.DXParents.Count = 0 Then
            If MessageBox.Show("Would you like to Delete this Source Table permanently as it is no longer used in any other Steps?", "Delete Table", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Await p_SourceTable.Delete(CT)
            End If
        End If


        Return True
    End Function

    ''' <summary>
    ''' Delegates importing of every source table to BLS_Import.ImportTablesAsync with this step as
    ''' the caller.
    ''' </summary>
    Private Async Function ImportAllSourceTables(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

        Return Await BLS_Import.ImportTablesAsync(Me, p_mode, True, SourceTables, CT)
    End Function

    ''' <summary>
    ''' Fills the target table's fields according to the translation's JoinType, under the step
    ''' lock. Compare and Union read SourceTables(0), so with no source tables the index throws, the
    ''' Catch logs it and the result is False.
    ''' </summary>
    Public Async Function ProposeTargetFields(ResetAll As Boolean, CT As System.Threading.CancellationToken) As Task(Of Boolean)
        Dim NewFields As New List(Of BLF_Field)

        Dim releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        Dim LockAquired As Boolean = LockManagement.LockObject(Me, releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
        If LockAquired = False Then
            Me.TargetTable.DXstatus.Add(C_Message.Level.xError, "DX Object already Locked, cannot propose target fields", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If
        Dim GetFromImportSucceeded As Boolean
        Try
            If ResetAll = True Then
                ' ResetAll wipes existing target fields before the proposal is applied.
                TargetTable.Fields.Clear()
            End If
            Select Case Me.Translation.JoinType
                Case BLF_JOIN.EnumJoinLogic.Compare
                    ' Compare adds a synthetic 20-character text column DXCompare, then each
                    ' included non-virtual field of the first source table as text with length 0,
                    ' keeping its key flag.
                    NewFields.Add(New BLF_Field With {.Include = True, .Caption = "Difference Type", .FieldLength = 20, .FieldName = "DXCompare", .Key = False, .FieldType = "Text"})
                    For Each fld In From x In SourceTables(0).Fields Where x.Include = True And x.IsVirtual = False
                        NewFields.Add(New BLF_Field With {.Include = True, .Caption = fld.Caption, .FieldLength = 0, .FieldName = fld.FieldName, .Key = fld.Key, .FieldType = "Text"})
                    Next
                    ' The result of GetFields is not checked here; Compare always counts as
                    ' succeeded.
                    Await TargetTable.GetFields(NewFields, True, CT)
                    GetFromImportSucceeded = True
                Case BLF_JOIN.EnumJoinLogic.Union
                    GetFromImportSucceeded = Await TargetTable.GetFields(SourceTables(0).Fields, True, CT)

                Case BLF_JOIN.EnumJoinLogic.Unidentified, BLF_JOIN.EnumJoinLogic.LeftJoin, BLF_JOIN.EnumJoinLogic.InnerJoin, BLF_JOIN.EnumJoinLogic.FullOuterJoin, BLF_JOIN.EnumJoinLogic.Cross

                    Translation.RefreshSourceViewFields()
                    GetFromImportSucceeded = Await TargetTable.GetFields(Translation.SourceViewFields.Where(Function(x) x.IsVirtual = False).ToList, True, CT)

                Case BLF_JOIN.EnumJoinLogic.SingleTable
                    Translation.RefreshSourceViewFields()
                    ' Source view names are qualified; splitting on "].[" and trimming "]" keeps
                    ' the bare column, e.g. "[Orders].[Id]" becomes "Id".
                    GetFromImportSucceeded = Await TargetTable.GetFields(Translation.SourceViewFields.Where(Function(x) x.IsVirtual = False).Select(Function(x) New BLF_Field With {.FieldName = Split(x.FieldName, "].[")(1).Trim(CChar("]")), .Caption = x.Caption, .FieldLength = x.FieldLength, .Key = x.Key, .Include = x.Include, .FieldType = x.FieldType, .AdditionalInformation = x.AdditionalInformation, .Decimals = x.Decimals, .JoinName = x.JoinName}).ToList, True, CT)

                Case Else
                    GetFromImportSucceeded = False
            End Select
            ' Only tables that are not Generated get their change timestamp bumped.
            If TargetTable.Generated = False Then TargetTable.ConfigLastChanged = Now.ToUniversalTime
        Catch ex As Exception
            Dim Msg As Exception = ex
            TargetTable.DXstatus.Add(C_Message.Level.xError, "Unable to determine the Proposed Fields", Msg.Message, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        Finally
            releaser.Dispose()
        End Try


        ' Checked after the lock is released: a non-generated target left with no fields is a
        ' failure even if GetFields reported success.
        If TargetTable.Fields.Count = 0 And TargetTable.Generated = False Then Return False

        Return GetFromImportSucceeded

    End Function
    ''' <summary>
    ''' Refuses to delete when this step clears the target but another migration appends to it. A
    ''' target used only by this step is locked, its internal table dropped, its connection detached
    ''' and it is unregistered.
    ''' </summary>
    Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)

        'Delete Destination Table
        If TargetTable IsNot Nothing AndAlso
            Append = EnumAppendType.Clear_Table_First_Then_Append AndAlso
            TargetTable.DXParents.Any(Function(x) x.Equals(Me) = False AndAlso TypeOf (x) Is BLS_Migration AndAlso CType(x, BLS_Migration).Append = EnumAppendType.Append_Only) Then
            DXstatus.Add(C_Message.Level.xError, "Unable to delete Migration Step as its Target Table is still used in other steps", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        ElseIf (TargetTable IsNot Nothing AndAlso TargetTable.DXParents.Count = 1) AndAlso (TargetTable.DXParents(0).Equals(Me)) Then
            Dim releaser2 As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
            Dim LockAquired2 As Boolean = LockManagement.LockObject(TargetTable, releaser2, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
            If LockAquired2 = False Then
                DXstatus.Add(C_Message.Level.xWarning, "Unable to delete Target Table as it is locked", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End If
            Try
                Await MyScript.MyIntDataConn.DeleteIntTable(TargetTable)
                TargetTable.GenericConnection = Nothing
                TargetTable.DXParents.Clear()
                MyScript.DeleteFromRegistry(TargetTable)
            Catch ex As Exception
                Dim MsgEx = ex
                DXstatus.Add(C_Message.Level.xError, "Unable to delete Target Table: " & MsgEx.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            Finally
                releaser2.Dispose()
            End Try
        End If



        'Delete Source Tables
        Dim toRemove As New List(Of _BLT_Table_BaseClass)
        ' Source tables used only by this step are dropped and unregistered; locked ones are
        ' skipped with a warning and delete errors are logged without stopping the loop. Shared
        ' tables just lose this step as a parent.
        For Each st In SourceTables
            If st.DXParents.Count = 1 AndAlso (st.DXParents(0).Equals(Me)) Then
                Dim releaser2 As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
                Dim LockAquired2 As Boolean = LockManagement.LockObject(st, releaser2, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
                If LockAquired2 = False Then
                    DXstatus.Add(C_Message.Level.xWarning, "Unable to delete single use Source Table as it is currently locked", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Continue For
                End If
                Try
                    Await MyScript.MyIntDataConn.DeleteIntTable(st)
                    st.GenericConnection = Nothing
                    MyScript.DeleteFromRegistry(st)
                    toRemove.Add(st)
                    st.DXParents.Clear()
                Catch ex As Exception
                    Dim MsgEx = ex
                    DXstatus.Add(C_Message.Level.xError, "Unable to delete single use Source Table: " & MsgEx.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                    'Still continue, not a Problem if deleting fails
                Finally
                    releaser2.Dispose()
                End Try
            Else
                st.DXParents.Remove(Me)
            End If

        Next
        ' Removal is deferred to this loop because the list cannot change while it is being
        ' enumerated above.
        For Each st In toRemove
            SourceTables.Remove(st)
        Next
        SourceTables.Clear()
        ' Finally unregisters the step and detaches it from each parent, casting every parent to
        ' _BL_Group_BaseClass to reach its Children list.
        MyScript.DeleteFromRegistry(Me)
        For Each g In Me.DXParents
            CType(g, _BL_Group_BaseClass).Children.Remove(Me)
        Next
        DXParents.Clear()
        Return True
    End Function

End Class
