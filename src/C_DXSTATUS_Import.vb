Imports System.Text.Json.Serialization

''' <summary>
''' A <see cref="C_DXSTATUS_BaseClass"/> status specialized for <see cref="BLS_Import"/> items.
'''
''' The owning <see cref="BLS_Import" /> item defines the context (its source tables).
''' </summary>

Public Class C_DXSTATUS_Import
	Inherits C_DXSTATUS_BaseClass

	' ##################################################################################################
	' B a s i c   p r o p e r t i e s   &   m e t h o d s
	' ##################################################################################################

	<JsonIgnore>
	Private ReadOnly Property MyImport As BLS_Import
		Get
			Return DirectCast(MyOwner, BLS_Import)
		End Get
	End Property

	''' <summary>
	''' An import keeps no row count of its own, so the getter always returns Nothing and any
	''' assigned value is discarded.
	''' </summary>
	<JsonIgnore>
	Public Overrides Property DataRows As Long?
		Get
			Return Nothing
		End Get
		Set
		End Set
	End Property

	<JsonIgnore>
	Public Overrides ReadOnly Property DataSize As Long?
		Get
			Dim MySize As Long? = MyImport.SourceTables.Aggregate(LongNothing, Function(Total As Long?, Child As _BL_GenericItem_Interface) CType(NZ(Total, 0) + NZ(Child.DXstatus.DataSize, 0), Long?))
			Return MySize
		End Get
	End Property

	''' <summary>
	''' Worse status of the <see cref="MyImport"/> source tables.
	''' </summary>
	<JsonIgnore>
	Public Overrides ReadOnly Property MyChildrenWorseStatus As StatusHelper.SLevels
		Get

			' Starting at Missing means an import with no source tables reports Missing.
			Dim mW As StatusHelper.SLevels = StatusHelper.SLevels.Missing

			For Each ST In MyImport.SourceTables
				' A target that has not started (zero rows and Initial) counts as ExecutedOk, not
				' Initial. An unknown row count fails this test, so that target's own status is
				' used.
				If ST.IsTarget Then
					'special case fo erroneous Targets
					If ST.DXstatus.DataRows = 0 AndAlso ST.DXstatus.StatusEnum = StatusHelper.SLevels.Initial Then 'not started erroneous target should be regarded as ExecutedOk
						mW = StatusHelper.WorseStatus(mW, StatusHelper.SLevels.ExecutedOk)
					Else
						mW = StatusHelper.WorseStatus(mW, ST.DXstatus.StatusEnum)
					End If
				Else
					mW = StatusHelper.WorseStatus(mW, ST.DXstatus.StatusEnum)
				End If
			Next
			Return mW
		End Get
	End Property

	<JsonIgnore>
	Public Overrides ReadOnly Property MyChildrenMostImportantMessage As C_Message
		Get
			Dim MessageList As C_Message = Nothing
			MessageList = MyImport.SourceTables.Aggregate(MessageList, Function(WM, ST) PickMoreImportantMessage(WM, ST.DXstatus.MyFamilyMostImportantMessage))
			MessageList = MessageList
			Return MessageList
		End Get
	End Property


	Public Overloads Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

		Dim mRes As Boolean = True 'assume DX is OK

		For Each ST In MyImport.SourceTables
			' And does not short-circuit, so every source table is reset even after an earlier one
			' fails. The import's own reset runs after all tables.
			mRes = mRes And Await ST.DXstatus.Reset(ResetOption)
		Next

		Dim MyOwnReset As Boolean = Await MyBase.Reset(ResetOption)

		'return combined value
		Return mRes And MyOwnReset

	End Function

End Class
