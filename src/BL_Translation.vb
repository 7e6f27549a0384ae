' Holds a migration's translation settings: how its source tables are joined, which source view
' fields are exposed, how target fields map to source expressions, and per-field value lookups
' that become SQL CASE expressions. The parent migration, reached as the first entry of DXParents,
' supplies the source tables, the target table and the data connection that builds and runs the
' SQL. RefreshSourceViewFields rebuilds the view field list and marks generated joins from
' GenerateAutoJoins. ProposeTranslations and UpdateTranslations call it first, then fill or
' reorder FieldTranslations against the target table's fields. Translate, CheckTranslation and
' AnalyzeData check joins before handing the migration to the connection.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Xml
Imports DocumentFormat.OpenXml.Bibliography

''' <summary>
''' Translation settings object of one migration; problems are mostly reported as DXstatus messages
''' and a False or Nothing result rather than by throwing.
''' </summary>
Public Class BL_Translation
    Inherits _BL_GENERICITem_BaseClass

    ''' <summary>
    ''' Builds the ValueTranslations table with six string columns that reject DBNull and default to
    ''' an empty string, so rows added without values hold "" instead of null.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ObjectName = ConstTypeGroup

        Dim VTK1 As New DataColumn
        Dim VTK2 As New DataColumn
        Dim VTK3 As New DataColumn
        Dim VTK4 As New DataColumn
        Dim Value As New DataColumn
        Dim TargetField As New DataColumn

        Me.ValueTranslations = New DataTable
        ' BeginInit and EndInit bracket the column setup so the table applies it as a single
        ' initialization.
        Me.ValueTranslations.BeginInit()

        TargetField.AllowDBNull = False
        TargetField.ColumnName = "TargetField"
        TargetField.DefaultValue = ""

        VTK1.AllowDBNull = False
        VTK1.ColumnName = "VTK1"
        VTK1.DefaultValue = ""

        VTK2.AllowDBNull = False
        VTK2.ColumnName = "VTK2"
        VTK2.DefaultValue = ""

        VTK3.AllowDBNull = False
        VTK3.ColumnName = "VTK3"
        VTK3.DefaultValue = ""

        VTK4.AllowDBNull = False
        VTK4.ColumnName = "VTK4"
        VTK4.DefaultValue = ""

        Value.AllowDBNull = False
        Value.ColumnName = "TValue"
        Value.DefaultValue = ""

        ' AddRange fixes the column order as TargetField, VTK1 to VTK4, then TValue; the local
        ' Value column is named TValue in the table.
        Me.ValueTranslations.Columns.AddRange(New DataColumn() {TargetField, VTK1, VTK2, VTK3, VTK4, Value})
        Me.ValueTranslations.TableName = "ValueTranslations"
        Me.ValueTranslations.EndInit()
    End Sub


    ''' <summary>
    ''' Serves as ObjectName, TypeGroup and TypeName, and as VerboseObjectName when no migration
    ''' parent exists.
    ''' </summary>
    Public Const ConstTypeGroup As String = "Translation"
    ''' <summary>
    ''' Target field name of the single Compare row that ProposeTranslations adds ahead of the
    ''' matched fields.
    ''' </summary>
    Public Const ConstDiffType As String = "DXCompare"
    Public Const ConstObjectType As String = Nothing

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property objecttype As String
        Get
            Return Me.ConstObjectType
        End Get
    End Property


    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property TypeGroup() As String = ConstTypeGroup


    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeGroup

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property Version As String = ""


    ''' <summary>
    ''' Never assigned in this class, so IconName returns Nothing here.
    ''' </summary>
    Private _image As Image = Nothing

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property IconName() As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' Drives GenerateAutoJoins, RefreshSourceViewFields, ProposeTranslations and TranslationMatch;
    ''' GenerateAutoJoins and GetPossibleJoinTypesAndDefaultIfPossible overwrite it depending on how
    ''' many source tables the migration has.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Type of Join")>
    <Description("The way the Sourcetables are joined together. For example, a LEFT JOIN would take all the records from the first table and only those from the second table where the Joined Fields match.")>
    Public Property JoinType As BLF_JOIN.EnumJoinLogic = BLF_JOIN.EnumJoinLogic.Unidentified

    <DisplayName("Table Filter")>
    <Description("The Advanced Table Filter will be used as an SQL where condition in addition to the Field Filters. For example,  [Department] <> 'HR' AND [ZipCode] = '75072' ")>
    Public Property Filter As String

    <DisplayName("Unique Values Only")>
    <Description("If this property is true, the result will not have the same record twice where the fields are the same. It is used to collect unique records")>
    Public Property UniqueValues As Boolean

    <DisplayName("Advanced Query")>
    <Description("Advance Queries can use sum, average, or count functions while grouping key fields")>
    Public Property AdvancedQuery As Boolean

    ''' <summary>
    ''' Any value other than None makes ProposeTranslations clear and rebuild FieldTranslations on
    ''' every call; Sample also turns on AdvancedQuery and UniqueValues and sets each translation's
    ''' aggregate to Max.
    ''' </summary>
    <DisplayName("Dynamic Translation Option")>
    <Description("Dynamic Translations will build up the translations based on the selected directive")>
    Public Property DynamicOption As EnumDynamicTranslation

    <Browsable(False)>
    <DisplayName("Target Table Append Options")>
    <Description("Should the translation clear out the target table, should it preserve unique values only?")>
    Public Property AppendType As BLF_JOIN.EnumJoinLogic = BLF_JOIN.EnumJoinLogic.Unidentified


    ''' <summary>
    ''' Clones of the included source fields, named [Table].[Field], or just [Field] for Union;
    ''' RefreshSourceViewFields replaces the whole list when its content changes.
    ''' </summary>
    <Browsable(False)>
    Public Property SourceViewFields() As New List(Of BLF_Field)

    ''' <summary>
    ''' One entry per included target field; UpdateTranslations keeps it in the same order as the
    ''' target table's fields.
    ''' </summary>
    <Browsable(False)>
    Public Property FieldTranslations() As New List(Of BL_FieldTranslation)

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Property ValueTranslations As DataTable

    ''' <summary>
    ''' None keeps existing field translations; Simple and Sample rebuild them on each proposal, and
    ''' Sample also switches to an aggregated unique query.
    ''' </summary>
    Enum EnumDynamicTranslation
        None = 0
        Simple = 1
        Sample = 2
    End Enum

    Enum AnalysisOptions
        FindTargetTableDuplicates
    End Enum


    ''' <summary>
    ''' Prefix written into a view field's JoinName to mark a generated join;
    ''' RefreshSourceViewFields never overwrites such a JoinName with a saved one.
    ''' </summary>
    Public Const Const_AutoJoin As String = "{AutoJoin}"
    Public Const Const_AutoField As String = "{AutoField}"

    <Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property ObjectPath As String
        Get
            Return $"{MyMigration.ObjectPath}/Translation"
        End Get
    End Property

    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Overrides Property DXstatus() As C_DXSTATUS_BaseClass = New C_DXSTATUS_Translation With {.MyOwner = Me}

    <Text.Json.Serialization.JsonIgnore>
    ReadOnly Property MyMigration As BLS_Migration
        Get
            ' The first parent is taken as the owning migration; every member except
            ' VerboseObjectName dereferences MyMigration directly, so a parent must be attached
            ' before they are used.
            If Me.DXParents.Count = 0 Then
                Return Nothing
            Else
                Return DXParents(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins are required only when there is more than one source table and the join type is
    ''' neither Union nor Cross. In that case at least one view field of the migration's translation
    ''' must carry a non-blank JoinName. The inner condition does not depend on the loop's
    ''' SourceTable, so the first pass decides the result.
    ''' </summary>
    Public Function CheckJoins() As Boolean
        Dim Result As Boolean

        'Make sure joins exist between source tables if necessary
        If MyMigration.SourceTables.Count > 1 And
            JoinType <> BLF_JOIN.EnumJoinLogic.Union _
            And
            JoinType <> BLF_JOIN.EnumJoinLogic.Cross Then
            For Each SourceTable In MyMigration.SourceTables
                If Not MyMigration.Translation.SourceViewFields.Any(Function(x) NZ(x.JoinName, "").Trim() > "") Then
                    Me.DXstatus.Add(C_Message.Level.xError, "Source Tables should have at least one matching Join, unless a union or a cross join is requested.", "If there are no Fields to Join, a key field with an autonumber may need to be added and Joined (e.g. compare two text files, the line number needs to be a key field and Joined", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If
            Next
        End If

        Result = True

        Return Result
    End Function

    ''' <summary>
    ''' Turns one field translation's value list into a SQL CASE expression. Each list entry becomes
    ''' a WHEN clause comparing the configured key columns VTK1 to VTK4 with that entry's TK values,
    ''' quoted as N'' literals with single quotes doubled. Example: VTK1 "[Region]", VTK2 "[Type]",
    ''' entry TK1 "O'Hare", TK2 "A", Value "X" gives (CASE WHEN [Region] = N'O''Hare' AND [Type] =
    ''' N'A' THEN 'X' END). There is no ELSE, so unmatched rows yield NULL.
    ''' </summary>
    Public Function GetValueTranslationSQL(FT As BL_FieldTranslation) As String
        Dim B As New List(Of String)
        ' An empty list returns the literal Null, so the caller can still place the result in a
        ' select list.
        If FT.ValueTranslationList.Count = 0 Then Return "Null"

        B.Add("CASE")

        For Each VT In FT.ValueTranslationList
            B.Add("WHEN")
            If FT.VTK1 > "" Then B.Add($"{FT.VTK1} = N'{NZ(VT.TK1, "").Replace("'", "''")}'")
            ' AND is prefixed only when an earlier condition was already added, so the first
            ' configured key never gets AND even if VTK1 is blank.
            If FT.VTK2 > "" Then B.Add($"{If(B.Last() = "WHEN", "", "AND ")}{FT.VTK2} = N'{NZ(VT.TK2, "").Replace("'", "''")}'")
            If FT.VTK3 > "" Then B.Add($"{If(B.Last() = "WHEN", "", "AND ")}{FT.VTK3} = N'{NZ(VT.TK3, "").Replace("'", "''")}'")
            If FT.VTK4 > "" Then B.Add($"{If(B.Last() = "WHEN", "", "AND ")}{FT.VTK4} = N'{NZ(VT.TK4, "").Replace("'", "''")}'")
            ' The result value is quoted with doubled single quotes, like the keys.
            B.Add($"THEN '{NZ(VT.Value, "").Replace("'", "''")}'")
        Next
        B.Add("END")

        Return $"({String.Join(" ", B)})"
    End Function

    Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)

    End Sub

    ''' <summary>
    ''' Groups join fields by JoinName across tables. The first field seen with a name becomes the
    ''' master of a new join. The second fills that join's child. Each further field creates another
    ''' join that reuses the first master. Example: fields named CustID in tables A, B and C, in
    ''' that order, give joins A to B and A to C. A join that never gets a child is dropped by
    ''' GenerateAutoJoins.
    ''' </summary>
    Private Sub AddAutoJoin(ProposedJoins As List(Of BLF_JOIN), SourceTable As _BLT_Table_BaseClass, SourceField As BLF_Field)
        'Does the proposed join already exist? (Match should be a master table match)
        Dim JoinField = ProposedJoins.Find(Function(x) x.JoinName = SourceField.JoinName)
        ' No proposed join with this name exists yet, so the field becomes the master side.
        If JoinField Is Nothing Then
            'No Join exists, can we add it to an existing compare table.  Only one of these needs to be found in one join.

            JoinField = New BLF_JOIN
            JoinField.JoinName = SourceField.JoinName
            JoinField.MasterTable = SourceTable.ObjectName
            JoinField.MasterField = SourceField.FieldName
            ProposedJoins.Add(JoinField)
        ElseIf NZ(JoinField.ChildTable, "") = "" Then
            JoinField.ChildTable = SourceTable.ObjectName
            JoinField.ChildField = SourceField.FieldName
        Else
            'add to proposed list
            Dim A As New BLF_JOIN
            A.JoinName = SourceField.JoinName
            A.MasterTable = JoinField.MasterTable
            A.MasterField = JoinField.MasterField
            A.ChildTable = SourceTable.ObjectName
            A.ChildField = SourceField.FieldName
            ProposedJoins.Add(A)
        End If

    End Sub

    ''' <summary>
    ''' Derives the joins the SQL needs. For zero or one source table it also resets JoinType to
    ''' Unidentified or SingleTable. Compare pairs key fields of the two tables by position. Every
    ''' other join type groups included fields by JoinName through AddAutoJoin. Only joins with both
    ''' sides are returned.
    ''' </summary>
    Public Function GenerateAutoJoins() As List(Of BLF_JOIN)
        Dim AutoJoins As New List(Of BLF_JOIN)

        ' With no source table list, an empty list is returned and JoinType is left unchanged.
        If MyMigration.SourceTables Is Nothing Then Return AutoJoins

        Dim SQLJoins As New List(Of String)
        Dim FieldIndex As Integer


        Select Case True
            Case MyMigration.SourceTables.Count = 0
                Me.JoinType = BLF_JOIN.EnumJoinLogic.Unidentified
            Case MyMigration.SourceTables.Count = 1
                Me.JoinType = BLF_JOIN.EnumJoinLogic.SingleTable
        End Select

        Select Case JoinType
            Case BLF_JOIN.EnumJoinLogic.Compare
                ' Compare works only with exactly two source tables; any other count logs an error
                ' and returns no joins.
                If MyMigration.SourceTables.Count = 2 Then
                    Dim SourceTable1 As _BLT_Table_BaseClass = MyMigration.SourceTables(0)
                    Dim SourceTable2 As _BLT_Table_BaseClass = MyMigration.SourceTables(1)

                    'Check if keys have been compared
                    If Not SourceTable1.Fields.Any(Function(x) x.Key And x.Include) Then
                        Me.DXstatus.Add(C_Message.Level.xError, "The compared table does not have any keys", "Unable to generate Join", C_Message.InteractionLevel.TechnicalForceInteraction)
                        Return AutoJoins
                    End If

                    'Create Join based on keys
                    For Each F In SourceTable1.Fields.Where(Function(x) x.Key And x.Include)
                        ' Key fields are matched by position, not by name. Example: keys at
                        ' positions 0 and 2 in the first table need keys at positions 0 and 2 in
                        ' the second and produce joins named DX Generated Key 0 and DX Generated
                        ' Key 2.
                        FieldIndex = SourceTable1.Fields.IndexOf(F)

                        ' A missing or non-key field at the same position stops generation; the
                        ' joins already built for earlier keys are still returned.
                        If FieldIndex < SourceTable2.Fields.Count AndAlso SourceTable2.Fields(FieldIndex).Key Then
                            AutoJoins.Add(New BLF_JOIN With {.MasterTable = SourceTable1.ObjectName, .MasterField = F.FieldName,
                                                             .ChildTable = SourceTable2.ObjectName, .ChildField = SourceTable2.Fields(FieldIndex).FieldName,
                                                             .JoinName = $"DX Generated Key {FieldIndex}"})
                        Else
                            Me.DXstatus.Add(C_Message.Level.xError, "The two compared tables do not have the same key fields", "Unable to generate Join", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Return AutoJoins
                        End If
                    Next
                Else
                    Me.DXstatus.Add(C_Message.Level.xError, "Compare requires two Source Tables", "Unable to generate Join", C_Message.InteractionLevel.TechnicalSilent)
                    Return AutoJoins
                End If


            Case Else
                ' Source table order decides which table is the master side, because the first
                ' table holding a JoinName claims it.
                For Each ST In MyMigration.SourceTables
                    For Each SourceField In ST.Fields.Where(Function(x) x.JoinName > "" And x.Include)
                        AddAutoJoin(AutoJoins, ST, SourceField)
                    Next
                Next
        End Select

        ' Removes joins whose JoinName appeared on only one field, since they have no child side.
        AutoJoins.RemoveAll(Function(x) NZ(x.ChildTable, "") = "")

        Return AutoJoins
    End Function

    ''' <summary>
    ''' Returns the join types valid for the current source table count and moves JoinType to a
    ''' valid value. Zero tables give an empty list and Unidentified. One table gives SingleTable
    ''' only. Two tables allow six types, including Compare and Cross. More than two allow four. If
    ''' the current JoinType is not in the list, LeftJoin becomes the default.
    ''' </summary>
    Function GetPossibleJoinTypesAndDefaultIfPossible() As List(Of BLF_JOIN.EnumJoinLogic)
        Dim AllowedJoinTypes As New List(Of BLF_JOIN.EnumJoinLogic)

        Select Case True
            Case MyMigration.SourceTables.Count = 0
                Me.JoinType = BLF_JOIN.EnumJoinLogic.Unidentified
            Case MyMigration.SourceTables.Count = 1
                Me.JoinType = BLF_JOIN.EnumJoinLogic.SingleTable
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.SingleTable)
            Case MyMigration.SourceTables.Count = 2
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.LeftJoin)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.InnerJoin)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.Union)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.FullOuterJoin)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.Compare)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.Cross)

                If Not AllowedJoinTypes.Contains(Me.JoinType) Then
                    Me.JoinType = BLF_JOIN.EnumJoinLogic.LeftJoin
                End If

            Case MyMigration.SourceTables.Count > 2
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.LeftJoin)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.InnerJoin)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.Union)
                AllowedJoinTypes.Add(BLF_JOIN.EnumJoinLogic.FullOuterJoin)

                If Not AllowedJoinTypes.Contains(Me.JoinType) Then
                    Me.JoinType = BLF_JOIN.EnumJoinLogic.LeftJoin
                End If
        End Select

        Return AllowedJoinTypes
    End Function

    ''' <summary>
    ''' Rebuilds the view field list for the current join type, marks generated joins on it, carries
    ''' over saved filters and join names, and stores the result only when it differs from the
    ''' current list.
    ''' </summary>
    Sub RefreshSourceViewFields()
        Dim NewViewfields As New List(Of BLF_Field)


        Select Case JoinType
            Case BLF_JOIN.EnumJoinLogic.Compare
                ' Compare exposes only the second table's fields and needs at least two source
                ' tables here.
                Dim SourceTable2 = MyMigration.SourceTables(1)
                NewViewfields.AddRange(SourceTable2.Fields.Where(Function(y) y.Include).Select(Function(x) x.CloneMe($"[{SourceTable2.ObjectName}].[{x.FieldName}]")).ToList())

            Case BLF_JOIN.EnumJoinLogic.Union
                ' Union exposes the first table's fields with unqualified names, since all unioned
                ' tables share one column list.
                NewViewfields.AddRange(MyMigration.SourceTables(0).Fields.Where(Function(y) y.Include).Select(Function(x) x.CloneMe($"[{x.FieldName}]")).ToList())
            Case Else
                For Each SourceTable In MyMigration.SourceTables
                    NewViewfields.AddRange(SourceTable.Fields.Where(Function(y) y.Include).Select(Function(x) x.CloneMe($"[{SourceTable.ObjectName}].[{x.FieldName}]")).ToList())
                Next
        End Select


        'Check joins and add if necessary
        Dim AutoJoins As List(Of BLF_JOIN) = GenerateAutoJoins()
        For Each AutoJoin In AutoJoins
            ' Generated joins are looked up by the child's qualified name; under Union the names
            ' are unqualified, so no field matches and every join is skipped.
            Dim MatchField = NewViewfields.FirstOrDefault(Function(x) x.FieldName = $"[{AutoJoin.ChildTable}].[{AutoJoin.ChildField}]")
            If MatchField Is Nothing Then
                Continue For
            Else
                ' Example: a child field [Orders].[CustID] joined to master Customers.ID gets
                ' JoinName {AutoJoin} = [Customers].[ID].
                MatchField.JoinName = $"{Const_AutoJoin} = [{AutoJoin.MasterTable}].[{AutoJoin.MasterField}]"
            End If
        Next


        'Check Filters and JoinNames and add if necessary
        Dim oldJSON As String
        Dim NewJson As String


        ' Only old fields that carry a filter or a join name are carried into the new list.
        For Each v In Me.SourceViewFields.Where(Function(x) NZ(x.Filter, "").Trim() > "" Or NZ(x.JoinName, "").Trim > "")
            Dim N = NewViewfields.Find(Function(x) x.MatchesNameAndType(v, False))
            If Not N Is Nothing Then
                ' The filter is always copied when a match is found; the join name only in the
                ' case below.
                N.Filter = v.Filter
                ' A generated join, marked on either the old or the new field, keeps the new value
                ' and is not overwritten by the saved name.
                If N.JoinName.Contains(Const_AutoJoin) Or v.JoinName.Contains(Const_AutoJoin) Then
                Else
                    ' A saved join name is restored only with more than one source table and only
                    ' on fields outside the first source table, which serves as the base of the
                    ' joins.
                    If MyMigration.SourceTables.Count > 1 _
                        AndAlso N.MyTable <> MyMigration.SourceTables.First.ObjectName Then
                        N.JoinName = v.JoinName
                    End If
                End If
            Else
                ' The saved field has no match any more, so its filter and join name are lost; the
                ' warning records both old values.
                Me.DXstatus.Add(C_Message.Level.xWarning, $"Filters removed from source field [{v.FieldName}] - Old Filter: {v.Filter} Old Join: {v.JoinName}", C_Message.InteractionLevel.TechnicalSilent)
            End If
        Next
        ' Comparing the JSON forms detects any difference, so the list and the change timestamps
        ' on both the translation and the migration are updated only when something actually
        ' changed.
        oldJSON = DXJSON.MSerialize(Me.SourceViewFields)
        NewJson = DXJSON.MSerialize(NewViewfields)

        If NewJson <> oldJSON Then
            Me.SourceViewFields.Clear()
            Me.SourceViewFields = NewViewfields
            Me.ConfigLastChanged = Now.ToUniversalTime
            MyMigration.ConfigLastChanged = Now.ToUniversalTime
        End If


    End Sub

    ''' <summary>
    ''' Refreshes the view fields, then, under an object lock, fills FieldTranslations according to
    ''' the join type. Existing translations are kept unless ForcePropose is set or a dynamic option
    ''' is active. Returns False when the lock is not obtained, when Compare finds no join, or on an
    ''' exception; otherwise True.
    ''' </summary>
    Public Function ProposeTranslations(ForcePropose As Boolean, CT As CancellationToken) As Boolean
        Dim OldJSON, NewJSON As String

        OldJSON = DXJSON.MSerialize(Me.FieldTranslations)


        RefreshSourceViewFields()

        Dim LockSuccessful As Boolean
        Dim lockObjectReleaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing

        ' The lock is keyed by the current task id, or by an empty Guid when no task id is
        ' available.
        LockSuccessful = LockManagement.LockObject(Me, lockObjectReleaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))

        If LockSuccessful = False Then
            DXstatus.Add(C_Message.Level.xError, "DX Object Locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Try
            If ForcePropose Or Me.DynamicOption <> EnumDynamicTranslation.None Then
                Me.FieldTranslations.Clear()
            End If


            Select Case JoinType
                Case BLF_JOIN.EnumJoinLogic.Compare
                    If Me.FieldTranslations.Count = 0 Then
                        Dim AutoJoin As BLF_Field
                        ' Compare needs at least one view field with a join name, since the diff
                        ' row is built from the first generated join.
                        AutoJoin = Me.SourceViewFields.FirstOrDefault(Function(x) Trim(x.JoinName) > "")
                        If AutoJoin Is Nothing Then
                            Me.DXstatus.Add(C_Message.Level.xError, "No Joins found for the Comparison Translation Proposal", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Return False
                        Else
                            Dim A As List(Of BLF_JOIN) = Me.GenerateAutoJoins()

                            ' The diff row's expression lists both sides of the first generated
                            ' join, master first, then child.
                            Me.FieldTranslations.Add(New BL_FieldTranslation With {.TargetField = ConstDiffType, .SourceField_Expr = $"[{A(0).MasterTable}].[{A(0).MasterField}] ,[{A(0).ChildTable}].[{A(0).ChildField}]"})
                            Me.TranslationMatch()
                        End If
                    End If

                Case BLF_JOIN.EnumJoinLogic.Union
                    If Me.FieldTranslations.Count = 0 Then
                        Dim SourceTable1 As _BLT_Table_BaseClass = MyMigration.SourceTables(0)

                        ' Union uses index i for both the source and the target fields, so the
                        ' target table needs at least as many fields as the first source table.
                        For i = 0 To SourceTable1.Fields.Count - 1
                            If Not SourceTable1.Fields(i).Include Then Continue For

                            Dim NewFT As New BL_FieldTranslation
                            NewFT.TargetField = SourceTable1.Fields(i).FieldName
                            NewFT.SourceField_Expr = $"[{SourceTable1.Fields(i).FieldName}] "
                            NewFT.Key = MyMigration.TargetTable.Fields(i).Key

                            Me.FieldTranslations.Add(NewFT)
                        Next
                    End If

                Case BLF_JOIN.EnumJoinLogic.InnerJoin, BLF_JOIN.EnumJoinLogic.LeftJoin, BLF_JOIN.EnumJoinLogic.FullOuterJoin,
            BLF_JOIN.EnumJoinLogic.Cross, BLF_JOIN.EnumJoinLogic.SingleTable
                    'propose translations if no translations exist
                    If Me.FieldTranslations.Count = 0 Then
                        Select Case Me.DynamicOption
                            Case EnumDynamicTranslation.Simple
                                Me.TranslationMatch()

                            Case EnumDynamicTranslation.Sample
                                Me.TranslationMatch()

                                ' Sample aggregates every matched field with Max over a unique
                                ' query.
                                AdvancedQuery = True
                                UniqueValues = True

                                For Each FT In Me.FieldTranslations
                                    FT.AdvancedOption = "Max"
                                Next
                            Case Else
                                Me.TranslationMatch()

                        End Select
                    End If

            End Select
            NewJSON = DXJSON.MSerialize(Me.FieldTranslations)
            ' Changes to the translations of a generated target table do not update
            ' ConfigLastChanged.
            If OldJSON <> NewJSON And Me.MyMigration.TargetTable.Generated = False Then
                Me.ConfigLastChanged = Now.ToUniversalTime
            End If

            Return True

        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to Propose Translations: ", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Releases the lock on every exit of the Try block, including the early Return False
            ' for Compare.
            lockObjectReleaser.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends, without clearing first, the matches that BL_IDI.MatchFields finds, with the
    ''' argument 60, between the included non-virtual target fields and the view fields. Each match
    ''' becomes a field translation that copies the target field's Key flag. Compare leaves out the
    ''' first target field.
    ''' </summary>
    Public Sub TranslationMatch()
        Select Case Me.JoinType
            Case BLF_JOIN.EnumJoinLogic.Compare
                Me.FieldTranslations.AddRange((From MPossiblity In BL_IDI.MatchFields(60, MyMigration.TargetTable.Fields.Skip(1).Where(Function(x) x.Include And Not x.IsVirtual()).ToList(), Me.SourceViewFields)
                                               Select New BL_FieldTranslation With {
                                                .TargetField = MPossiblity.TargetField.FieldName, .SourceField_Expr = MPossiblity.SourceField.FieldName, .Key = MPossiblity.TargetField.Key}))

            Case Else
                Me.FieldTranslations.AddRange((From MPossiblity In BL_IDI.MatchFields(60, MyMigration.TargetTable.Fields.Where(Function(x) x.Include And Not x.IsVirtual()).ToList(), Me.SourceViewFields)
                                               Select New BL_FieldTranslation With {
                                                .TargetField = MPossiblity.TargetField.FieldName, .SourceField_Expr = MPossiblity.SourceField.FieldName, .Key = MPossiblity.TargetField.Key}))
        End Select

    End Sub

    ''' <summary>
    ''' Asks the data connection for the full translation SQL of the owning migration.
    ''' </summary>
    Public Function GetSQL() As String
        Return MyScript.MyIntDataConn.BuildSQL(DXParents(0), _BLT_Table_BaseClass.EnumImportMode.TranslateAll)
    End Function

    Public Overrides ReadOnly Property VerboseObjectName As String
        Get
            If MyMigration Is Nothing Then Return ConstTypeGroup
            Return MyMigration.VerboseObjectName & "/" & "Translation"
        End Get
    End Property


    ''' <summary>
    ''' Clears only the status messages, runs the local join check, then lets the data connection
    ''' check the translations against the data.
    ''' </summary>
    Public Async Function CheckTranslation() As Task(Of Boolean)
        Await DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

        If Not CheckJoins() Then
            Return False
        End If

        Return Await Me.MyScript.MyIntDataConn.TranslationsCheckOnly(MyMigration)
    End Function

    ''' <summary>
    ''' Runs the translation in the given mode through the data connection. It returns Nothing, with
    ''' an error message, when there are no field translations or the join check fails. TranslateAll
    ''' also resets statuses and records timestamps and durations on the translation and on the
    ''' target table.
    ''' </summary>
    Public Async Function Translate(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        Dim T As DataTable

        ' The message tells whether the missing translations belong to a generated target table.
        If Me.FieldTranslations.Count = 0 Then
            If Me.MyMigration.TargetTable.Generated Then
                'Try to acquire dynamic translations
                Me.DXstatus.Add(C_Message.Level.xError, "No dynamic translations exist", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            Else
                Me.DXstatus.Add(C_Message.Level.xError, "No translations exist", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If
        End If


        If Not CheckJoins() Then Return Nothing

        If p_mode <> _BLT_Table_BaseClass.EnumImportMode.SourceViewPreview Then
            If Me.FieldTranslations.Count = 0 Then
                Me.DXstatus.Add(C_Message.Level.xError, "No Field Translations exist", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If
        End If

        Select Case p_mode
            Case _BLT_Table_BaseClass.EnumImportMode.TranslateAll
                Await DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

                ' The target table's status is fully reinitialized only for a table that is not
                ' generated and is not in append-only mode.
                If Not Me.MyMigration.TargetTable.Generated And Me.MyMigration.Append <> BLS_Migration.EnumAppendType.Append_Only Then
                    Await Me.MyMigration.TargetTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
                End If

                'Customize Status Message to include end of st completion
                Me.MyMigration.TargetTable.DXstatus.LastExecuted = Now.ToUniversalTime
                Me.MyMigration.TargetTable.DXstatus.ExecutedDurationSeconds = Nothing

                Me.DXstatus.ExecutedDurationSeconds = Nothing
                Me.DXstatus.LastExecuted = Now.ToUniversalTime

                T = Await Me.MyMigration.MyScript.MyIntDataConn.ExecuteTranslation(Me.MyMigration, p_mode)

                ' Duration in whole seconds since LastExecuted was set just before execution.
                Me.DXstatus.ExecutedDurationSeconds = DateDiff(DateInterval.Second, Me.DXstatus.LastExecuted, Now.ToUniversalTime)
                ' For a Local Data target whose translation ended with warnings or worse, the
                ' target's duration is set to 0; otherwise the target's LastExecuted is cleared
                ' and it gets the translation's duration.
                If Me.MyMigration.TargetTable.TypeName = "Local Data" And Me.DXstatus.StatusEnum >= StatusHelper.SLevels.Warnings Then
                    Me.MyMigration.TargetTable.DXstatus.ExecutedDurationSeconds = 0
                Else
                    Me.MyMigration.TargetTable.DXstatus.LastExecuted = Nothing
                    Me.MyMigration.TargetTable.DXstatus.ExecutedDurationSeconds = DateDiff(DateInterval.Second, Me.DXstatus.LastExecuted, Now.ToUniversalTime)
                End If
            Case Else
                ' Other modes run without any status reset or timing.
                T = Await Me.MyMigration.MyScript.MyIntDataConn.ExecuteTranslation(Me.MyMigration, p_mode)
        End Select


        Return T
    End Function

    ''' <summary>
    ''' Refreshes the view fields and, for a generated target table, regenerates its fields and
    ''' forces new proposals. It then aligns FieldTranslations with the included target fields that
    ''' are not of type Upload Status: existing entries are reordered, missing ones are inserted
    ''' blank, extras are removed, and each Key flag is copied from its target field. Returns False
    ''' when there is no target table or no target fields could be derived.
    ''' </summary>
    Public Async Function UpdateTranslations(CT As Threading.CancellationToken) As Task(Of Boolean)
        Dim FT As BL_FieldTranslation

        Me.RefreshSourceViewFields()

        If MyMigration.TargetTable Is Nothing Then
            Return False
        End If

        If MyMigration.TargetTable.Generated Then
            If Not Await Me.MyMigration.ProposeTargetFields(True, CT) Then
                Me.DXstatus.Add(C_Message.Level.xError, "Unable to determine TargetTable fields for Generated Table", C_Message.InteractionLevel.TechnicalSilent)
                Me.FieldTranslations.Clear()
                Return False
            End If
            If Me.MyMigration.TargetTable.Fields.Count = 0 Then
                Me.DXstatus.Add(C_Message.Level.xWarning, "No fields found for TargetTable, therefore cannot propose translations", C_Message.InteractionLevel.TechnicalSilent)
                Me.FieldTranslations.Clear()
                Return False
            End If
            Me.ProposeTranslations(True, CT)
        End If

        Dim j As Integer = 1
        Dim TargetField As BLF_Field

        ' Example: targets A, B, C and translations A, C, X. A matches in place. B is not found
        ' after position 1, so a blank B is inserted, giving A, B, C, X. C then matches in place,
        ' and the trailing X is removed after the loop.
        For Each TargetField In Me.MyMigration.TargetTable.Fields.Where(Function(x) x.Include And x.FieldType <> "Upload Status")

            ' j is the 1-based position the current target field should occupy in
            ' FieldTranslations.
            If Me.FieldTranslations.Count >= j Then
                If Me.FieldTranslations(j - 1).TargetField = TargetField.FieldName Then
                    j += 1
                    Continue For
                Else
                    ' The search starts at index j, after the entry at j - 1 that was just
                    ' compared and did not match.
                    FT = Me.FieldTranslations.GetRange(j, Me.FieldTranslations.Count - j).Find(Function(x) x.TargetField = TargetField.FieldName)
                End If
            Else
                FT = Nothing
            End If


            If FT Is Nothing Then
                FT = New BL_FieldTranslation
                FT.TargetField = TargetField.FieldName
                Me.FieldTranslations.Insert(j - 1, FT)
            Else
                ' Remove then Insert moves the found entry to the current position without
                ' duplicating it.
                Me.FieldTranslations.Remove(FT)
                Me.FieldTranslations.Insert(j - 1, FT)
            End If

            FT.Key = TargetField.Key
            j += 1
        Next

        If Me.FieldTranslations.Count > j - 1 Then
            ' Removes the trailing entries beyond the number of included target fields.
            Me.FieldTranslations.RemoveRange(j - 1, Me.FieldTranslations.Count - MyMigration.TargetTable.Fields.Where(Function(x) x.Include And x.FieldType <> "Upload Status").Count)
        End If

        ' Value lists with no key column configured are cleared, since GetValueTranslationSQL
        ' would have no column to compare against.
        For Each FT In Me.FieldTranslations.Where(Function(x) x.ValueTranslationList.Count <> 0 AndAlso NZ(x.VTK1, "").Trim = "" AndAlso NZ(x.VTK2, "").Trim = "" AndAlso NZ(x.VTK3, "").Trim = "" AndAlso NZ(x.VTK4, "").Trim = "")
            FT.ValueTranslationList.Clear()
        Next

        Return True
    End Function

    ''' <summary>
    ''' Flags the selected field translation while the data connection runs in FindCombination mode.
    ''' The Finally block clears the flag again even after a failure. A failure is logged and, since
    ''' the local is never assigned, Nothing is returned.
    ''' </summary>
    Public Async Function RetrieveCombinations(Selected_Fieldtranslation As BL_FieldTranslation) As Task(Of DataTable)
        Dim p_Datatable As DataTable

        Try
            Selected_Fieldtranslation.RetrieveValueCombinations = True

            p_Datatable = Await Me.MyMigration.MyScript.MyIntDataConn.ExecuteTranslation(Me.MyMigration, _BLT_Table_BaseClass.EnumImportMode.FindCombination)

        Catch ex As Exception
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to retrieve Value Combinations", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            Selected_Fieldtranslation.RetrieveValueCombinations = False
        End Try

        Return p_Datatable
    End Function

    Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Throw New NotImplementedException()
    End Function

    Overrides Async Function _DELETE(CT As CancellationToken) As Task(Of Boolean)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Runs Translate in FindDuplicates mode under the same object lock used by
    ''' ProposeTranslations. It returns Nothing when the lock cannot be taken or the run throws, and
    ''' releases the lock in Finally.
    ''' </summary>
    Public Async Function AnalyzeData(CT As CancellationToken) As Task(Of DataTable)
        Dim T As DataTable

        Dim LockSuccessful As Boolean
        Dim lockObjectReleaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing

        LockSuccessful = LockManagement.LockObject(Me, lockObjectReleaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))

        If LockSuccessful = False Then
            Me.DXstatus.Add(C_Message.Level.xError, "Unable To lock Translation", C_Message.InteractionLevel.TechnicalSilent)

            Return Nothing
        End If


        Try
            T = Await Me.Translate(_BLT_Table_BaseClass.EnumImportMode.FindDuplicates, CT)
        Catch ex As Exception
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to Perform Translation: ", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        Finally
            lockObjectReleaser.Dispose()
        End Try

        Return T
    End Function

End Class
