Imports System.Text.Json.Serialization

''' <summary>
''' A <see cref="C_DXSTATUS_BaseClass"/> status specialized for <see cref="BLS_Migration"/> items.
'''
''' The owning <see cref="BLS_Migration" /> item defines the context (source tables, translation and the affected target table).
''' </summary>

Public Class C_DXSTATUS_Migration
	Inherits C_DXSTATUS_BaseClass

	' ##################################################################################################
	' B a s i c   p r o p e r t i e s   &   m e t h o d s
	' ##################################################################################################

	Private ReadOnly Property MyMigration As BLS_Migration
		Get
			Return DirectCast(MyOwner, BLS_Migration)
		End Get
	End Property

	''' <summary>
	''' Mirrors the target table's row count and is serialized. It is Nothing when there is no
	''' target table, and any assigned value is discarded.
	''' </summary>
	<JsonInclude>
	Public Overrides Property DataRows As Long?
		Get
			Return If(MyMigration.TargetTable Is Nothing, Nothing, MyMigration.TargetTable.DXstatus.DataRows)
		End Get
		Set
		End Set
	End Property

	<JsonIgnore>
	Public Overrides ReadOnly Property DataSize As Long?
		Get
			Dim MySourceSize As Long? = MyMigration.SourceTables.Aggregate(CType(0L, Long?), Function(Total As Long?, Child As _BL_GenericItem_Interface) Total + NZ(Child.DXstatus.DataSize, 0))
			Dim mTargetSize As Long? = NZ(MyMigration.TargetTable?.DXstatus.DataSize, 0)
			Return MySourceSize + mTargetSize
		End Get
	End Property

	''' <summary>
	''' Worse status of the <see cref="MyMigration"/> children.
	''' </summary>
	<JsonIgnore>
	Public Overrides ReadOnly Property MyChildrenWorseStatus As StatusHelper.SLevels
		Get
			Dim mW As StatusHelper.SLevels = StatusHelper.SLevels.Missing

			' Without a target table the result is Missing, whatever the sources and translation
			' report.
			If MyMigration.TargetTable Is Nothing Then
				Return mW
			End If

			For Each ST In MyMigration.SourceTables
				mW = StatusHelper.WorseStatus(mW, ST.DXstatus.StatusEnum)
			Next

			mW = StatusHelper.WorseStatus(mW, MyMigration.Translation.DXstatus.StatusEnum)
			mW = StatusHelper.WorseStatus(mW, MyMigration.TargetTable.DXstatus.StatusEnum)
			Return mW
		End Get
	End Property

	<JsonIgnore>
	Public Overrides ReadOnly Property MyChildrenMostImportantMessage As C_Message
		Get
			' Without a target table there is no message, even if a source or the translation has
			' one.
			If MyMigration.TargetTable Is Nothing Then
				Return Nothing
			End If

			Dim MessageList As C_Message = Nothing
			MessageList = MyMigration.SourceTables.Aggregate(MessageList, Function(WM, ST) PickMoreImportantMessage(WM, ST.DXstatus.MyFamilyMostImportantMessage))
			MessageList = PickMoreImportantMessage(MessageList, MyMigration.Translation.DXstatus.MyFamilyMostImportantMessage)
			MessageList = PickMoreImportantMessage(MessageList, MyMigration.TargetTable.DXstatus.MyFamilyMostImportantMessage)
			Return MessageList
		End Get
	End Property



	Public Overloads Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

		' Returns False without resetting the translation, the target or the base status.
		If MyMigration.TargetTable Is Nothing Then 'user does not have a right to write to any table
			Return False
		End If

		Dim mRes As Boolean
		mRes = Await MyMigration.Translation.DXstatus.Reset(ResetOption)

		' Only a clear-first migration resets the target table; other append modes keep its
		' status. And does not short-circuit, so this reset runs even if the translation reset
		' failed.
		If MyMigration.Append = BLS_Migration.EnumAppendType.Clear_Table_First_Then_Append Then
			mRes = mRes And Await MyMigration.TargetTable.DXstatus.Reset(ResetOption)
		End If

		'now call base function whuch handles generic things including children
		Dim MyOwnReset As Boolean = Await MyBase.Reset(ResetOption)

		'return combined value
		Return mRes And MyOwnReset


	End Function

End Class
