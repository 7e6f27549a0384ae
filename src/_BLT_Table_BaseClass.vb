' Defines the abstract base for DX tables: derived types supply the connection, the field-catalog
' derivation, Import and Export, while this class manages the Fields list, connection re-linking
' after loading, locking and execution. A run goes through AsyncImportExportWithLock, which checks
' the table, takes the per-object lock and then either exports (target tables) or imports, merges
' the returned columns into Fields through GetFields and saves the rows through the script's
' internal data connection. The GetFields overloads and AsyncImportExportWithLock take the same
' lock on the table object and each release it in a Finally block. Renames and type conversions
' walk DXParents to rewrite bracketed table.field references and table links held by migrations,
' imports and groups.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

''' <summary>
''' BLT_Table_BaseClass represents a virtual or physical table structure used in data migration and transformation tasks
''' within a options integration environment. This base class serves as a foundation for defining table
''' metadata, including fields, filters, joins, and behaviors related to data import, export, and translation processes.
''' 
''' Return key aspects of the class and its members:
'''   Class Members:
'''     - Properties: Define metadata like name, filter, fields, joins, and behaviors (e.g., IsTarget, Generated).
'''     - Abstract Methods: Require implementation in derived classes for data manipulation, import, export, etc.
'''   Deserialization Handling:
'''     - Handles serialization and reconnection of dependent objects (e.g., GenericConnection, GenericTranslation).
'''   Operational Methods:
'''     - AddNewWizard, SaveConfig, GetNewConnection, Check, GetData: Provide tools for interacting with table data.
'''     - SerializationFollowUp, FollowUpRename: Handle post-deserialization tasks and updates/renames of table objects.
'''   Field Management:
'''     - Dynamically adds or updates fields based on imported data or metadata connections.
''' 
''' </summary>
<System.Text.Json.Serialization.JsonPolymorphic(UnknownDerivedTypeHandling:=System.Text.Json.Serialization.JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
Public MustInherit Class _BLT_Table_BaseClass
	Inherits _BL_GENERICITem_BaseClass

	''' <summary>
	''' Exposed as TypeGroup for every derived table, in the same way that _DELETE prints a parent's
	''' TypeGroup when a table is still in use.
	''' </summary>
	Public Const ConstTypeGroup As String = "DX Table"
	<Browsable(False)>
	Public Overrides ReadOnly Property TypeGroup As String = ConstTypeGroup

	<DisplayName("Generated Final Path")>
	<Browsable(True)>
	<CategoryAttribute("General")>
	<Description("Final Generated Path based on the Connection, Table, and Parameter values")>
	<JsonIgnore>
	<XmlIgnore>
	Public MustOverride ReadOnly Property GetFinalPathForUser As String

	<Browsable(False)>
	<XmlIgnore>
	<JsonIgnore>
	Public MustOverride Property GenericConnection As _BLC_Connection_BaseClass

	<Browsable(False)>
	Public MustOverride ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType

	<Browsable(False)>
	Public MustOverride ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType

	''' <summary>
	''' Each table starts with its own table-specific status object, excluded from JSON;
	''' ConvertToNewTableType hands this same instance over to the replacement table.
	''' </summary>
	<JsonIgnore>
	Public Overrides Property DXstatus As C_DXSTATUS_BaseClass = New C_DXSTATUS_Table

	<DebuggerStepThrough>
	Public MustOverride Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)

	<DebuggerStepThrough>
	Public MustOverride Function Import(p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)

	<DebuggerStepThrough>
	Public MustOverride Function Export(p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

	<Browsable(False)>
	Public Overridable Property Filter As String = ""
	<Browsable(False)>
	Public Property Fields As New List(Of BLF_Field)

	<CategoryAttribute("Sort")>
	<DisplayName("Sort Expression for Export")>
	<Description("Sorts the data on export and when viewing. Note: The data will, however, still be sorted by the primary key in the table within the DX Database, so it will not affect the joins.")>
	Public Property ExportSort As String
	''' <summary>
	''' Holds the connection key read from JSON until SerializationFollowUp resolves it to
	''' GenericConnection; it is cleared afterwards so a later follow-up does not relink again.
	''' </summary>
	<Browsable(False)>
	<JsonIgnore>
	<XmlIgnore>
	Protected Property _GenericConnectionJsonKey As String


	''' <summary>
	''' Writes a key in place of the connection object, which is excluded from JSON. Reading always
	''' derives the key from the current GenericConnection, so the stored backing value only matters
	''' between deserialization and SerializationFollowUp; objects of type DXTLocal write no key.
	''' </summary>
	<Browsable(False)>
	<JsonInclude>
	<XmlIgnore>
	Public Property ConnectionJsonKey As String
		Get
			Select Case objecttype
				Case "DXTLocal"
					Return Nothing
				Case Else
					Return BL_Project.DXObjectKey(GenericConnection)

			End Select
		End Get
		Set(value As String)
			_GenericConnectionJsonKey = value
		End Set
	End Property

	Public MustOverride Function GetNewConnection() As _BLC_Connection_BaseClass
	<JsonIgnore>
	Public Overrides ReadOnly Property ObjectPath As String
		Get

			' Examples for a table named Orders: Local Data gives Local Database:[Orders], Excel
			' gives Excel:[Orders], and any other type prefixes the connection's path, or
			' <Connection is Missing> when none is set.
			Select Case TypeName
				Case "Local Data"
					Return $"Local Database:[{ObjectName}]"
				Case "Excel", "Text File", "XML File"
					Return $"{TypeName}:[{ObjectName}]"
				Case Else
					Return $"[{If(GenericConnection?.ObjectPath, "<Connection is Missing>")}].[{ObjectName}]"
			End Select

		End Get


	End Property

	<Browsable(False)>
	Public Property IsTarget As Boolean = False

	''' <summary>
	''' In this base class only IsTarget decides the result, so FromUserInput, which
	''' AsyncImportExportWithLock handles specially, can only come from an override.
	''' </summary>
	<Browsable(False)>
	<JsonIgnore>
	Public Overridable ReadOnly Property DataSourceType As EnumDataSourceType
		Get
			Select Case IsTarget
				Case Is = True
					Return EnumDataSourceType.FromTranslation
				Case Else
					Return EnumDataSourceType.FromConnection
			End Select
		End Get
	End Property
	''' <summary>
	''' Picks the derived type's target or source derivation depending on the table's role.
	''' </summary>
	Public ReadOnly Property FieldListDerivation As EnumFieldCatalogDerivationType
		Get
			If IsTarget = True Then
				Return TargetFieldListDerivation
			Else
				Return SourceFieldListDerivation
			End If
		End Get
	End Property


	Public Enum EnumFieldCatalogDerivationType
		FromScript
		FromConnection
		FromTemplate
		Manual
	End Enum


	<CategoryAttribute("Dynamic")>
	<DisplayName("Automatically Generated Table")>
	<Description("The Field List for Automatically generated tables is determined at runtime, except for the permanent Fields that have a JOIN assigned to them.")>
	Public Property Generated As Boolean

	''' <summary>
	''' Members carry explicit values that do not follow declaration order, so reordering members
	''' does not change them; ExportAll is 6 although it is declared second.
	''' </summary>
	Public Enum EnumImportMode
		ImportAll = 1
		ExportAll = 6
		TranslateAll = 7
		GetFields = 2
		Preview = 3
		CheckOnly = 4
		FindCombination = 5
		SourceViewPreview = 9
		PreviewAll = 10
		FindDuplicates = 11

	End Enum
	Enum EnumDataSourceType
		FromConnection
		FromTranslation
		FromUserInput
		InternallyGenerated
	End Enum

	''' <summary>
	''' Renames NewField until no entry of ExistingFields has the same name. A name ending in a
	''' space and a number gets that number increased, anything else gets " 2" appended: if Amount
	''' and Amount 2 already exist, Amount becomes Amount 2 and then Amount 3.
	''' </summary>
	Private Sub FixDuplicateName(NewField As BLF_Field, ExistingFields As List(Of BLF_Field))
		' 2. Check if any field in ExistingFields has the same FieldName as NewField
		Dim DuplicateField = ExistingFields.FirstOrDefault(Function(x) x.FieldName = NewField.FieldName)

		While DuplicateField IsNot Nothing
			' 3. If duplicate exists, split FieldName at spaces
			Dim SplitName = DuplicateField.FieldName.Split(" "c)

			' 4. Check if last string is numeric
			If SplitName IsNot Nothing AndAlso SplitName.Count > 1 AndAlso IsNumeric(SplitName.LastOrDefault) Then
				' Increase the last numeric part by one
				Dim LastNumber As String = (CInt(SplitName.LastOrDefault) + 1).ToString()

				' Reassemble the FieldName with the incremented number
				NewField.FieldName = String.Join(" ", SplitName.Take(SplitName.Count - 1)) & " " & LastNumber
			Else
				' Append " 2" if last string isn't numeric
				NewField.FieldName &= " 2"
			End If

			' 5. Recheck for further duplicates
			DuplicateField = ExistingFields.FirstOrDefault(Function(x) x.FieldName = NewField.FieldName)
		End While
	End Sub


	''' <summary>
	''' XML-loaded tables still carry a connection object, which is swapped for the matching
	''' registry instance; JSON-loaded tables carry only the key captured by the ConnectionJsonKey
	''' setter, which is resolved here and then cleared.
	''' </summary>
	Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
		If SerializationType = BL_Project.SerializationType.XML Then
			GenericConnection = DirectCast(MyScript.AddToRegistry(GenericConnection, BL_Project.EnumScenario.MatchObject), _BLC_Connection_BaseClass)
		Else

			' Nested If statement for Holding Connection string
			If _GenericConnectionJsonKey Is Nothing = False Then
				GenericConnection = DirectCast(FindMyDXobjectIfexists(_GenericConnectionJsonKey), _BLC_Connection_BaseClass)
				UpdateMyChildsParents(GenericConnection, Nothing)
				_GenericConnectionJsonKey = Nothing
			End If


		End If
	End Sub

	''' <summary>
	''' Finds, and when update is True rewrites, references to a field of this table held by parent
	''' migrations. On the source side the old reference is OldTableName.OldFieldName and the new
	''' one is ObjectName.NewFieldName, both bracketed by BracketF, so it serves both table and
	''' field renames. Every match becomes a message in x2; with update False the list is shown to
	''' the user instead of applied. An exception is reported as an error and leaves the references
	''' partly updated.
	''' </summary>
	Public Sub UpdateOrCheckReferences(OldTableName As String, OldFieldName As String, NewFieldName As String, update As Boolean)
		' steps for renamed ID Field:
		' 2: Update all Targets
		Dim x2 As New List(Of String)

		Try
			' There is nothing to search for without an old field name.
			If OldFieldName Is Nothing OrElse OldFieldName.Trim = "" Then Exit Sub

			Dim SourceBracketed As String = BLCI_SQLLocalDB.BracketF(OldTableName) & "." & BLCI_SQLLocalDB.BracketF(OldFieldName)
			Dim TargetBracketed As String = BLCI_SQLLocalDB.BracketF(ObjectName) & "." & BLCI_SQLLocalDB.BracketF(NewFieldName)

			For Each Parent In DXParents
				Select Case Parent.TypeName
					Case "Migration"
						' A target table is referenced only by field name through its field
						' translations, so nothing changes when both names are equal, as in
						' FollowUpRename.
						If IsTarget = True AndAlso DirectCast(Parent, BLS_Migration).TargetTable.Equals(Me) Then
							If OldFieldName = NewFieldName Then Continue For
							' Check only on Translation Fields
							Dim Trans As BL_FieldTranslation = DirectCast(Parent, BLS_Migration).Translation.FieldTranslations.Find(Function(x) x.TargetField = OldFieldName)
							If Trans Is Nothing Then Continue For
							If update Then Trans.TargetField = NewFieldName
						Else

							' Source view fields store the qualified bracketed name; if this field
							' is not in the migration's source view, the whole scan of filters,
							' joins, translations and the advanced filter is skipped for that
							' migration.
							Dim SourceViewField As BLF_Field = DirectCast(Parent, BLS_Migration).Translation.SourceViewFields.Find(Function(x) x.FieldName = SourceBracketed)
							If SourceViewField Is Nothing = False Then
								If DXC.NZ(SourceViewField.Filter, "") > "" Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  SourceView Field: {SourceViewField.FieldName} Filter:{vbCrLf}    {SourceViewField.Filter}")

								If DXC.NZ(SourceViewField.JoinName, "") > "" Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  SourceView Field: {SourceViewField.FieldName} Join:{vbCrLf}    {SourceViewField.JoinName}")
								If update Then SourceViewField.FieldName = TargetBracketed
							Else
								Continue For
							End If

							' Other source view fields may mention the column inside their filter
							' or join text; plain substring replacement rewrites every occurrence.
							For Each SourceViewField In DirectCast(Parent, BLS_Migration).Translation.SourceViewFields.Where(Function(x) DXC.NZ(x.Filter, "") > "" Or DXC.NZ(x.JoinName, "") > "")
								If SourceViewField.Filter Is Nothing = False AndAlso SourceViewField.Filter.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  SourceView Field: {SourceViewField.FieldName}:{vbCrLf}     {SourceViewField.Filter}")
								If update AndAlso SourceViewField.Filter Is Nothing = False Then SourceViewField.Filter = SourceViewField.Filter.Replace(SourceBracketed, TargetBracketed)
								If SourceViewField.JoinName Is Nothing = False AndAlso SourceViewField.JoinName.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  SourceView Field: {SourceViewField.FieldName}:{vbCrLf}     {SourceViewField.JoinName}")
								If update = True AndAlso SourceViewField.JoinName Is Nothing = False Then SourceViewField.JoinName = SourceViewField.JoinName.Replace(SourceBracketed, TargetBracketed)
							Next

							' SourceField_Expr and the four value-translation texts are scanned
							' the same way; only translations with a non-empty expression are
							' visited.
							For Each FieldTrans In DirectCast(Parent, BLS_Migration).Translation.FieldTranslations.Where(Function(x) DXC.NZ(x.SourceField_Expr, "") > "")
								'Name field trans

								If FieldTrans.SourceField_Expr.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Field Translation: {FieldTrans.TargetField}:{vbCrLf}     {FieldTrans.SourceField_Expr}")
								If FieldTrans.VTK1 Is Nothing = False AndAlso FieldTrans.VTK1.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Field Translation: {FieldTrans.TargetField} Value Translation 1:{vbCrLf}     {FieldTrans.VTK1}")
								If FieldTrans.VTK2 Is Nothing = False AndAlso FieldTrans.VTK2.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Field Translation: {FieldTrans.TargetField} Value Translation 2:{vbCrLf}     {FieldTrans.VTK2}")
								If FieldTrans.VTK3 Is Nothing = False AndAlso FieldTrans.VTK3.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Field Translation: {FieldTrans.TargetField} Value Translation 3:{vbCrLf}     {FieldTrans.VTK3}")
								If FieldTrans.VTK4 Is Nothing = False AndAlso FieldTrans.VTK4.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Field Translation: {FieldTrans.TargetField} Value Translation 4:{vbCrLf}     {FieldTrans.VTK4}")
								If update Then
									FieldTrans.SourceField_Expr = FieldTrans.SourceField_Expr.Replace(SourceBracketed, TargetBracketed)
									If FieldTrans.VTK1 Is Nothing = False Then FieldTrans.VTK1 = FieldTrans.VTK1.Replace(SourceBracketed, TargetBracketed)
									If FieldTrans.VTK2 Is Nothing = False Then FieldTrans.VTK2 = FieldTrans.VTK2.Replace(SourceBracketed, TargetBracketed)
									If FieldTrans.VTK3 Is Nothing = False Then FieldTrans.VTK3 = FieldTrans.VTK3.Replace(SourceBracketed, TargetBracketed)
									If FieldTrans.VTK4 Is Nothing = False Then FieldTrans.VTK4 = FieldTrans.VTK4.Replace(SourceBracketed, TargetBracketed)

								End If
							Next

							Dim AdvancedFilter As String = DirectCast(Parent, BLS_Migration).Translation.Filter
							If AdvancedFilter Is Nothing = False Then
								If AdvancedFilter.Contains(SourceBracketed) Then x2.Add($"Migration: {Parent.ObjectName}{vbCrLf}  Advanced Filter:{vbCrLf}     {AdvancedFilter}")
								If update Then DirectCast(Parent, BLS_Migration).Translation.Filter = AdvancedFilter.Replace(SourceBracketed, TargetBracketed)
							End If

						End If
				End Select
			Next

			' Collected references go to the status log in both modes; the dialog or the 'No
			' references found' notice appears only for a check.
			For Each msg In x2
				DXstatus.Add(C_Message.Level.xInformation, "Field Rename: " & msg, C_Message.InteractionLevel.TechnicalSilent)
			Next
			If update = False Then
				If x2.Count > 0 Then
					NiceTextEditorForm.ShowMe(String.Join(vbCrLf & vbCrLf, x2), $"References for {SourceBracketed}", True, New DXLanguageHTTP, Me)
				Else
					DXstatus.Add(C_Message.Level.xInformation, "No references found", C_Message.InteractionLevel.TechnicalForceInteraction)
				End If
			End If

		Catch ex As Exception
			DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to update all references for this rename. Please follow up changing all relevant usages manually.", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
		End Try

	End Sub
	''' <summary>
	''' Property resolution is delegated entirely to the connection, so this requires
	''' GenericConnection to be set.
	''' </summary>
	Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
		Return GenericConnection.GetDXObjectProperty(DXS, Resolution)
	End Function
	''' <summary>
	''' Generated tables pass without fields because their field list is built at run time; any
	''' other table fails with a warning when it has no fields.
	''' </summary>
	<DebuggerStepThrough>
	Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)

		If Generated = True Then Return True

		If Me.Fields.Count = 0 Then
			Me.DXstatus.Add(C_Message.Level.xWarning, "No Fields exist in this table", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If

		Return True


	End Function

	''' <summary>
	''' Reads this table's stored rows from the script's internal data connection, returning Nothing
	''' when the script or that connection is absent.
	''' </summary>
	<DebuggerStepThrough>
	Public Async Function GetData(p_mode As EnumImportMode) As Task(Of DataTable)
		If MyScript?.MyIntDataConn Is Nothing = False Then
			Return Await MyScript.MyIntDataConn.GetIntTable(Me, p_mode)
		Else
			Return Nothing
		End If

	End Function
	''' <summary>
	''' Base tables report False here; derived types may override.
	''' </summary>
	<DebuggerStepThrough>
	Public Overridable Async Function GetScript() As Task(Of Boolean)
		Return Await Task.FromResult(False)

	End Function
	''' <summary>
	''' Runs the derived Import in GetFields mode and merges the returned columns. The inner
	''' overload locks the same object again with the same task id, and each level disposes its own
	''' releaser. The imported DataTable is disposed after merging.
	''' </summary>
	<DebuggerStepThrough>
	Public Overridable Async Function GetFields(CT As Threading.CancellationToken) As Task(Of Boolean)
		Dim Releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
		Dim IsLocked As Boolean = LockManagement.LockObject(Me, Releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
		If Not IsLocked Then
			Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If
		Try

			Using ImportedDataTable = Await Import(EnumImportMode.GetFields, CT)

				Return Await GetFields(ImportedDataTable, CT)
			End Using

		Catch ex As Exception
			Me.DXstatus.Add(C_Message.Level.xError, "Unable to determine the fields for this table", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
			Return False
		Finally
			Releaser.Dispose()
		End Try
	End Function
	''' <summary>
	''' Merges the columns of ImportedDataTable into Fields by name. Existing fields keep their
	''' settings and are marked Included; unknown columns become new fields built from the column's
	''' type, length, caption and primary-key membership; fields absent from the data stay in the
	''' list with Included False, after the data's columns. The contents of Fields are replaced, not
	''' the list object, so anything holding Fields sees the change.
	''' </summary>
	<DebuggerStepThrough>
	Public Async Function GetFields(ImportedDataTable As DataTable, CT As Threading.CancellationToken) As Task(Of Boolean)
		Dim Myfield As BLF_Field = Nothing
		Dim MyNewField As BLF_Field
		Dim Releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing

		If ImportedDataTable Is Nothing Then
			Me.DXstatus.Add(C_Message.Level.xWarning, "Could not retrieve(or confirm) the Fields for this DX Table as no data is available to derive field list", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If

		Dim IsLocked As Boolean = LockManagement.LockObject(Me, Releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
		If Not IsLocked Then
			Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If

		Try
			' No longer connected otherwise it will keep adding to an existing fieldlist
			Dim MyNewFieldList As New List(Of BLF_Field)

			For Each Col As DataColumn In ImportedDataTable.Columns
				Myfield = Fields.FirstOrDefault(Function(x) x.FieldName = Col.ColumnName)
				If Myfield Is Nothing Then
					MyNewField = New BLF_Field

					MyNewField.FieldName = Col.ColumnName
					MyNewField.FieldType = BLF_Field.ConvertDataType(Col)
					MyNewField.Decimals = BLF_Field.ConvertDecimals(Col.DataType)
					MyNewField.FieldLength = Col.MaxLength
					MyNewField.Caption = Col.Caption
					MyNewField.Key = ImportedDataTable.PrimaryKey.Contains(Col)
					MyNewField.Include = True
					MyNewField.Included = True
					' Lengths above 2000 are stored as 0, so a column with MaxLength 4000 gets 0.
					If MyNewField.FieldLength > 2000 Then MyNewField.FieldLength = 0
					If Not MiscUIUtilities.Check_DXObjectName(MyNewField.FieldName) Then Me.DXstatus.Add(C_Message.Level.xWarning, "Fieldname is invalid: " & MyNewField.FieldName, C_Message.InteractionLevel.TechnicalSilent)

					' A text key whose length ended up as 0 gets 50.
					If MyNewField.Key = True And MyNewField.FieldType = "Text" And MyNewField.FieldLength = 0 Then MyNewField.FieldLength = 50


				Else
					MyNewField = Myfield

					MyNewField.Included = True

				End If
				MyNewFieldList.Add(MyNewField)
			Next

			' Remove Field that were deleted 
			Dim FieldNotFound As Integer
			' Example: Fields A, B, C and data columns C, A give the order C, A, B, with B no
			' longer included.
			For Each Myfield In Fields
				FieldNotFound = MyNewFieldList.FindIndex(Function(x) x.FieldName = Myfield.FieldName)
				If FieldNotFound = -1 Then
					Myfield.Included = False
					MyNewFieldList.Add(Myfield)
				End If
			Next

			Fields.Clear()
			Fields.AddRange(MyNewFieldList)

			Return Await Task.FromResult(True)
		Catch ex As Exception
			Me.DXstatus.Add(C_Message.Level.xError, "Unable to determine the fields for this table", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
			Return False
		Finally
			Releaser.Dispose()
		End Try

	End Function
	''' <summary>
	''' Replaces Fields with a list built from p_ImportFields, reusing a clone of any existing field
	''' with the same name and otherwise building a new field from the import entry. Every result
	''' has Included False. Names are optionally cleaned, empty names become MissingFieldName, and
	''' repeats get a numeric suffix, so importing Name twice yields Name and Name 2. Existing
	''' fields not in the import list are dropped.
	''' </summary>
	Public Async Function GetFields(p_ImportFields As List(Of BLF_Field), CleanFieldName As Boolean, CT As Threading.CancellationToken) As Task(Of Boolean)

		' No longer connected otherwise it will keep adding to an existing fieldlist
		Dim MyNewFieldList As New List(Of BLF_Field)
		Dim Myfield As BLF_Field = Nothing
		Dim MyNewField As BLF_Field
		Dim Releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing

		' This snapshot of the serialized fields is compared in Finally to decide whether
		' ConfigLastChanged is updated.
		Dim MyConfig_before As String = DXJSON.MSerialize(Fields)
		Dim IsLocked As Boolean = LockManagement.LockObject(Me, Releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
		If Not IsLocked Then
			Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If
		Try
			If p_ImportFields Is Nothing Then
				DXstatus.Add(C_Message.Level.xError, "Unable to get fields", C_Message.InteractionLevel.TechnicalSilent)
				Return False
			End If
			For Each p_field In p_ImportFields
				Myfield = Nothing
				' Existing fields are matched on the raw imported name; cleaning only applies to
				' newly created fields.
				Myfield = Fields.FirstOrDefault(Function(x) x.FieldName = p_field.FieldName)

				If Myfield Is Nothing Then

					MyNewField = New BLF_Field

					With MyNewField
						.FieldName = IIf(CleanFieldName, MiscUIUtilities.FixDXObjectName(p_field.FieldName), p_field.FieldName).ToString
						.FieldType = p_field.FieldType
						.FieldLength = p_field.FieldLength
						.Caption = p_field.Caption
						.Include = p_field.Include
						.Included = False
						.Key = p_field.Key
						.Decimals = p_field.Decimals
					End With
					If MyNewField.FieldName = "" Then MyNewField.FieldName = "MissingFieldName"
					FixDuplicateName(MyNewField, MyNewFieldList)
				Else
					MyNewField = Myfield.CloneMe
					FixDuplicateName(MyNewField, MyNewFieldList)
					MyNewField.Included = False
				End If
				MyNewFieldList.Add(MyNewField)
			Next

			Fields.Clear()
			' An empty import list leaves Fields empty and returns False; the Finally block still
			' compares and may update ConfigLastChanged.
			If MyNewFieldList.Count = 0 Then Return False
			Fields.AddRange(MyNewFieldList)

		Catch ex As Exception
			Me.DXstatus.Add(C_Message.Level.xError, "Unable to determine the fields for this table", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
			Return False
		Finally
			Releaser.Dispose()
			' Field changes on Generated tables never update ConfigLastChanged.
			If Generated = False Then

				If DXJSON.MSerialize(Fields) <> MyConfig_before Then ConfigLastChanged = Now.ToUniversalTime
			End If
		End Try
		Return Await Task.FromResult(True)

	End Function

	''' <summary>
	''' Lists included, non-virtual fields that have no matching column in the dbo table named after
	''' ObjectName in the internal database. Column names come back as one tab-separated string from
	''' STRING_AGG, and single quotes in the name are doubled for the SQL literal. When the query
	''' returns Nothing the split yields a single empty name, so every checked field is reported.
	''' </summary>
	Public Async Function ExtraFieldsInTargetTable() As Task(Of List(Of BLF_Field))

		Dim CheckList = (From x In Me.Fields Where x.Include = True And x.IsVirtual = False).ToList

		Dim AllEntitiesInTable As String = Await MyScript.MyIntDataConn.GetSingleValueFromDB(Me, $" Select STRING_AGG(CAST(COLUMN_NAME AS NVARCHAR(MAX)),char(9)) From INFORMATION_SCHEMA.COLUMNS Where TABLE_NAME = '{Replace(ObjectName, "'", "''")}' AND TABLE_SCHEMA='dbo' ")

		Dim Missed = (AllEntitiesInTable & "").Split(vbTab).ToList

		Dim y = CheckList.Where(Function(x) Not Missed.Contains(x.FieldName)).ToList

		Return y
	End Function

	''' <summary>
	''' Called after this table was renamed from OldName. Each field is passed with the same old and
	''' new field name, so only the table part of source references changes, from OldName.Field to
	''' ObjectName.Field, and target-side translations are skipped. With update True the internal
	''' table is renamed as well.
	''' </summary>
	Public Overrides Async Function FollowUpRename(OldName As String, update As Boolean) As Task(Of Boolean)

		For Each Field In Fields
			UpdateOrCheckReferences(OldName, Field.FieldName, Field.FieldName, update)
		Next

		If update Then
			Await MyScript.MyIntDataConn.RenameIntTable(Me, OldName)
		End If
		Return True

	End Function

	''' <summary>
	''' Runs one import or export for this table. Check(True) and the read-only guard run before
	''' locking, so those failures neither take the lock nor record a duration. Once the lock is
	''' held, the duration is recorded in Finally on every exit, including cancellation, which is
	''' logged and rethrown.
	''' </summary>
	Public Async Function AsyncImportExportWithLock(p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

		Dim StartTime As DateTime = Now.ToUniversalTime

		If (Await Check(True)) = False Then Return False
		' A read-only connection blocks ExportAll except for Local Data tables; other modes pass.
		If GenericConnection IsNot Nothing AndAlso GenericConnection.ReadOnlyConnection Then
			If p_mode = EnumImportMode.ExportAll AndAlso TypeName <> "Local Data" Then
				Me.DXstatus.Add(C_Message.Level.xError, "Target Connection is set as Read-Only and cannot be Exported - Check the DX connection Read-Only Flag", C_Message.InteractionLevel.TechnicalSilent)
				Return False
			End If
		End If

		Dim Releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
		Dim IsLocked As Boolean = LockManagement.LockObject(Me, Releaser, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
		If Not IsLocked Then
			Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to use table as it locked by another process", C_Message.InteractionLevel.TechnicalSilent)
			Return False
		End If
		Try

			Await Me.DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, "Executing " & ObjectName, False)
			DXstatus.ExecutedDurationSeconds = Nothing
			DXstatus.LastExecuted = Now.ToUniversalTime


			If GenericConnection IsNot Nothing Then GenericConnection.DXstatus.LastExecuted = Now.ToUniversalTime


			' Target tables delegate entirely to the derived Export.
			Select Case IsTarget
				Case = True
					Return Await Export(p_mode, CT)

				Case Else
					' Task if Data source is Manual
					If DataSourceType = EnumDataSourceType.FromUserInput Then
						If DXstatus.DataRows > 0 Then
							DXstatus.Add(C_Message.Level.xInformation, "Table is manually maintained and it has data in it", C_Message.InteractionLevel.TechnicalSilent)
							Await DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
							Return True
						Else

							Await DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
							Return True
						End If
					End If

					' For generated tables, fields without a join are dropped before importing, so
					' GetFields rebuilds them from the current data while joined fields remain.
					If Generated Then
						Fields.RemoveAll(Function(x) DXC.NZ(x.JoinName, "").Trim = "")
					End If

					Using _GetImportTable = Await Import(p_mode, CT)
						' A missing import result deletes the internal table and fails the run.
						If _GetImportTable Is Nothing Then

							Await MyScript.MyIntDataConn.DeleteIntTable(Me)
							Return False
						End If
						If Not (Await GetFields(_GetImportTable, CT)) Then Return False

						' Only ImportAll saves rows; the other source modes stop after the field
						' merge and return True.
						If p_mode = EnumImportMode.ImportAll Then
							Return Await MyScript.MyIntDataConn.SaveIntTable(Me, _GetImportTable, CT)
						End If
					End Using
			End Select
			Return True

		Catch ex As DXOperationCanceledException
			Me.DXstatus.Add(C_Message.Level.xAbort, "Execution was cancelled", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
			Throw

		Catch ex As Exception
			Me.DXstatus.Add(C_Message.Level.xError, "Unable to Import or Export Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
			Return False

		Finally
			Releaser.Dispose()
			Me.DXstatus.ExecutedDurationSeconds = DateDiff(DateInterval.Second, StartTime, Now.ToUniversalTime)

		End Try
	End Function
	''' <summary>
	''' Grows a column list one field at a time and asks the internal database whether the
	''' concatenation of those columns, cast to nvarchar, has as many distinct values as it has
	''' counted values; with fields A, B, C it tests A, then A + B, then A + B + C, and stops at the
	''' first set that returns Y.
	''' </summary>
	Private Async Sub DynamicallyDetermineKeyFields()
		Dim SelectString As New List(Of String)
		Dim GroupByString As New List(Of String)

		Dim NewSelectString As String
		Dim SQL As String
		Dim x As String

		Dim hastruekey As Boolean = False

		For Each F In Fields
			NewSelectString = "Cast(" & BLCI_SQLLocalDB.BracketF(F.FieldName) & " as nvarchar) "
			SelectString.Add(NewSelectString)

			SQL = $"Select Case When count(distinct {String.Join(" + ", SelectString)}) = count({String.Join(" + ", SelectString)}) Then 'Y' ELSE 'N' END FROM {BLCI_SQLLocalDB.BracketT(ObjectName)}"
			x = Await MyScript.MyIntDataConn.GetSingleValueFromDB(Me, SQL)

			If x = "Y" Then
				F.Key = True
				hastruekey = True
				Exit For

			Else
				F.Key = True

			End If


		Next

	End Sub

	''' <summary>
	''' Replaces this table with a new instance of NewType that takes over its role, fields,
	''' documentation, parents, filter, script, name and status. The old table is first renamed in
	''' the registry with a _CONVERTED_ suffix so the new one can be registered under the original
	''' name; at the end the old one is removed from the registry and loses its connection.
	''' </summary>
	Public Async Function ConvertToNewTableType(NewType As Type) As Task(Of Boolean)
		Dim OldTable As _BLT_Table_BaseClass = Me
		Dim NewTable As _BLT_Table_BaseClass = DirectCast(BL_Project.NewDXItem(NewType), _BLT_Table_BaseClass)


		NewTable.IsTarget = OldTable.IsTarget
		' The list object itself is assigned, so both tables share the same Fields list.
		NewTable.Fields = OldTable.Fields
		NewTable.Documentation = OldTable.Documentation
		NewTable.DXParents.AddRange(OldTable.DXParents)
		NewTable.Filter = OldTable.Filter
		NewTable.MyScript = OldTable.MyScript
		NewTable.ObjectName = OldTable.ObjectName
		OldTable.MyScript.RenameInRegistry(OldTable, OldTable.ObjectName & "_CONVERTED_")
		OldTable.MyScript.AddToRegistry(NewTable, BL_Project.EnumScenario.NewObject)

		' Parents are walked from a snapshot, so changes to OldTable.DXParents during reassignment
		' cannot disturb the loop; every reference to the old table in each migration, import or
		' group is replaced.
		Dim ParentsCopy As New List(Of _BL_GENERICITem_BaseClass)
		ParentsCopy.AddRange(OldTable.DXParents)
		For Each Parent In ParentsCopy

			Dim type = Parent.GetType

			If type = GetType(BLS_Migration) Then
				Dim aa = DirectCast(Parent, BLS_Migration)
				Dim tt As Integer
				' Repeated IndexOf replaces each occurrence in turn when the table is listed more
				' than once.
				Do
					tt = aa.SourceTables.IndexOf(OldTable)
					If tt = -1 Then Exit Do
					aa.SourceTables.Item(tt) = NewTable
				Loop

				If aa.TargetTable IsNot Nothing AndAlso aa.TargetTable.Equals(OldTable) Then aa.TargetTable = NewTable

			ElseIf type = GetType(BLS_Import) Then
				With DirectCast(Parent, BLS_Import)
					Do
						Dim tt As Integer = .SourceTables.IndexOf(OldTable)
						If tt = -1 Then Exit Do
						.SourceTables.Item(tt) = NewTable
					Loop
				End With
			ElseIf type = GetType(BL_Group) Then
				With DirectCast(Parent, BL_Group)

					If .LoopTable.Equals(OldTable) Then
						.LoopTable = NewTable
					End If

				End With

			Else
				' Any other parent type aborts the conversion by exception after the new table has
				' already been registered.
				Throw New Exception("Unexpected Type when converting")

			End If
		Next
		If OldTable.DXParents.Count <> 0 Then
			OldTable.DXstatus.Add(C_Message.Level.xWarning, "No all DX Parents could be reasigned to the new table. Check parents (Or just save and reopen the script to fix the DX Parents)", C_Message.InteractionLevel.TechnicalSilent)
		End If

		' The status object moves to the new table and its owner is repointed, then only its
		' status is reset.
		NewTable.DXstatus = OldTable.DXstatus
		OldTable.DXstatus.MyOwner = NewTable
		Await NewTable.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
		NewTable.ConfigLastChanged = Now.ToUniversalTime
		OldTable.MyScript.DeleteFromRegistry(OldTable)

		OldTable.GenericConnection = Nothing


		Return True

	End Function
	''' <summary>
	''' Refuses deletion while any parent still uses the table and names the first one; otherwise
	''' removes it from the registry, drops its internal data table and clears its connection and
	''' parent links.
	''' </summary>
	Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)
		If DXParents.Count > 0 Then
			MessageBox.Show(ObjectName & " is still used in " & DXParents(0).TypeGroup & DXParents(0).ObjectName)
			Return False
		End If


		MyScript.DeleteFromRegistry(Me)
		Await MyScript.MyIntDataConn.DeleteIntTable(Me)
		GenericConnection = Nothing
		DXParents.Clear()
		Return True
	End Function

End Class
