' Status tracking for connection and group items, built on C_DXSTATUS_BaseClass. A connection's
' status is Errors or ExecutedOk depending on whether its owner has a runtime parameter value,
' unless a debugging override forces a level. A group's status holds a loop DataTable read from
' the group's loop table and keeps a 1-based row cursor over it. It totals data size, status and
' messages from its children and resets the children before resetting itself. GetLoopDataTable
' (usually through ResetLoop) must succeed before CurrentRowIndex can select a row, because the
' setter checks the stored read time against the loop table's LastExecuted.
Imports System.Diagnostics.CodeAnalysis
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Imports SmartDataLibrary.DXC

Public Class C_DXSTATUS_Connection
    Inherits C_DXSTATUS_BaseClass

    Sub New()

    End Sub

    ''' <summary>
    ''' The getter has no body, so it always returns Nothing, and assigned values are discarded.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <JsonIgnore>
    Public Overrides Property DataRows As Long?
        Get
        End Get
        Set(value As Long?)
            ' Does not apply for connection
        End Set
    End Property
    ''' <summary>
    ''' Like DataRows, this always reads as Nothing and ignores assignments.
    ''' </summary>
    <JsonIgnore> ' Otherwise gives an Error on serialization
    Public Overrides Property ExecutedDurationSeconds As Long?
        Get
        End Get
        Set(value As Long?)

        End Set
    End Property

    Public Overrides Sub Analyze()
        ' Checks whether if an "override" is in place which indicates we are in the debugging mode

        If STATUSOVERRIDE > 0 Then
            CheckStatusChange(STATUSOVERRIDE)
            Exit Sub
        End If

        If MyOwner Is Nothing Then
            Exit Sub
        End If

        ' Pulls CurrentMessageCount down when messages have been removed, so the count never
        ' exceeds the list size.
        If MyMessages.Count < CurrentMessageCount Then
            CurrentMessageCount = MyMessages.Count
        End If

        ' We have to check the Owner. This is a generic base class

        Dim TmpOwner As _BLC_Connection_BaseClass = TryCast(MyOwner, _BLC_Connection_BaseClass)

        ' An owner that is not a connection leaves the status untouched. Otherwise a parameter
        ' value that DXC.NZ turns into an empty string gives Errors, and any other value gives
        ' ExecutedOk.
        If TmpOwner Is Nothing Then Exit Sub

        ' Default Status

        If CBool(DXC.NZ(TmpOwner.RunTimeParameterValue, "") = "") = True Then
            MyBase.CheckStatusChange(StatusHelper.SLevels.Errors)
        Else
            CheckStatusChange(StatusHelper.SLevels.ExecutedOk)
        End If

    End Sub
    <SuppressMessage("Trimming", "IL2026:Members annotated with 'RequiresUnreferencedCodeAttribute' require dynamic access otherwise can break functionality when trimming application code", Justification:="<Pending>")>
    Public Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

        ' No connection-specific reset work; the outcome is the base class result.
        Dim Outcome As Boolean = Await MyBase.Reset(ResetOption)

        Return Outcome

    End Function

End Class
Public Class C_DXSTATUS_Group : Inherits C_DXSTATUS_BaseClass

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Reflects the loop table's current row count, or Nothing when no table is loaded; the setter
    ''' ignores values.
    ''' </summary>
    <System.Text.Json.Serialization.JsonInclude>
    Public Overrides Property DataRows As Long?
        Get
            ' Returns the current rows count in the loop datatable (defaults to it when available)
            If CurrentLoopTableDataTable Is Nothing Then Return Nothing
            Return CurrentLoopTableDataTable.Rows.Count
        End Get
        Set(value As Long?)

        End Set
    End Property
    <System.Text.Json.Serialization.JsonInclude>
    Public Overrides ReadOnly Property DataSize As Long?

        Get

            ' Sums the children's DataSize starting from 0, with a child's Nothing counted as 0;
            ' children reporting 10, Nothing and 5 give 15.
            Return CType(Me.MyOwner, _BL_Group_BaseClass).Children.Aggregate(New Long?(0L), Function(Total As Long?, Child As _BL_GenericItem_Interface) Total + DXC.NZ(Child.DXstatus.DataSize, 0L))

        End Get

    End Property
    <JsonIgnore, XmlIgnore, System.ComponentModel.Browsable(False)> Public Property LoopExecutionStartOverride As Long?
    <JsonIgnore, XmlIgnore, System.ComponentModel.Browsable(False)> Public Property LoopexecutionEndOverride As Long?


    <System.ComponentModel.Browsable(False)> Public Property LastLoopTableRead As DateTime?

    ''' <summary>
    ''' Row numbers are 1-based and 0 means no row is selected; a row at table position 2 reads as
    ''' 3.
    ''' </summary>
    <JsonInclude> <System.ComponentModel.Browsable(False)>
    Public Overrides Property CurrentRowIndex As Long
        Get

            If CurrentDataRow Is Nothing Then
                Return 0
            Else
                Return CurrentLoopTableDataTable.Rows.IndexOf(CurrentDataRow) + 1
            End If

        End Get
        Set(value As Long)

            ' Does nothing unless the owner is a BL_Group that has a loop table.
            If MyGroup Is Nothing OrElse Not TypeOf MyGroup Is BL_Group OrElse CType(MyGroup, BL_Group).LoopTable Is Nothing Then Exit Property

            If value = 0 Then
                CurrentDataRow = Nothing
            End If
            Dim ChangeMade As Boolean
            If value = 0 Then
                ChangeMade = False
            Else
                ' A change is assumed when the table was never read, when the loop table has
                ' executed again since the read (timestamps differ), or when no DataTable is held.
                ' Setting 0 skips this check.
                ChangeMade = If(LastLoopTableRead IsNot Nothing, CBool(LastLoopTableRead <> CType(MyGroup, BL_Group).LoopTable.DXstatus.LastExecuted), True) OrElse CurrentLoopTableDataTable Is Nothing
            End If
            If ChangeMade Then
                Add(C_Message.Level.xError, "Loop Table was not read or it has been changed since it was last retrieved. Please reset this loop! ", C_Message.InteractionLevel.TechnicalForceInteraction)
                CurrentDataRow = Nothing
            Else

                ' The first true case wins, so an empty table is reported before the range checks.
                ' With 5 rows, value 3 selects Rows(2), while value 6 or -1 clears the row and
                ' logs an error.
                Select Case True
                    Case value = 0
                        ' We want to remove the selected datarow
                        CurrentDataRow = Nothing
                    Case DataRows = 0
                        CurrentDataRow = Nothing
                        Add(C_Message.Level.xError, "Invalid Index, Loop Table does not have any entries", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Case value < 0
                        CurrentDataRow = Nothing
                        Add(C_Message.Level.xError, "Invalid Loop Table Index", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Case value > DataRows
                        CurrentDataRow = Nothing
                        Add(C_Message.Level.xError, "Index is more than the record count in the Loop Table", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Case Else
                        CurrentDataRow = CurrentLoopTableDataTable.Rows(CInt(value) - 1)  ' The first is 0
                End Select

                ' Status is recomputed after every accepted change, including clearing with 0.
                Analyze()
            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property MyChildrenWorseStatus As StatusHelper.SLevels
        Get
            ' Starts from Missing and folds WorseStatus over each child, so a group with no
            ' children reports Missing.
            Dim TmpStatusEnum As StatusHelper.SLevels = StatusHelper.SLevels.Missing
            For Each ChildX In MyGroup.Children
                TmpStatusEnum = StatusHelper.WorseStatus(TmpStatusEnum, ChildX.DXstatus.StatusEnum)
            Next
            Return TmpStatusEnum
        End Get
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property MyChildrenMostImportantMessage As C_Message
        Get
            If MyGroup Is Nothing Then Return Nothing
            Dim TmpMessage As C_Message = Nothing
            Dim MyChildStructureX As _BL_GENERICITem_BaseClass = MyOwner

            ' If the owner appears among its own group's children, Stop breaks into an attached
            ' debugger and Nothing is returned instead of aggregating.
            If MyGroup.Children.Contains(MyChildStructureX) Then
                Stop
                Return Nothing
            End If

            ' Starting from Nothing, each child's family message is weighed against the current
            ' pick by PickMoreImportantMessage.
            Dim MyChildrenWorseMessage As C_Message = MyGroup.Children.Aggregate(TmpMessage, Function(WM, ST) PickMoreImportantMessage(WM, ST.DXstatus.MyFamilyMostImportantMessage))

            Return MyChildrenWorseMessage

        End Get
    End Property
    <XmlIgnore> <System.ComponentModel.Browsable(False)>
    Public Property CurrentLoopTableDataTable As DataTable
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property MyGroup As _BL_Group_BaseClass
        Get
            Return MyOwner
        End Get
    End Property
    ''' <summary>
    ''' Each behavior applies a narrower check to the family's most important message: any error,
    ''' technical errors only, or technical aborts only. Any other behavior never stops.
    ''' </summary>
    Public Overrides Function StopOnError(ErrorIgnoringBehavior As C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior) As Boolean

        ' We can handle errors by Group
        Select Case ErrorIgnoringBehavior
            Case C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.StopOnAnyErrors
                Return C_Message.CheckAnyError(MyFamilyMostImportantMessage)
            Case C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllUserErrors
                Return C_Message.CheckTechError(MyFamilyMostImportantMessage)
            Case C_DXSTATUS_BaseClass.EnumErrorIgnoringBehavior.IgnoreAllErrors
                Return C_Message.CheckTechAbort(MyFamilyMostImportantMessage)
            Case Else
                Return False
        End Select

    End Function
    Public Overrides Function GetStatusMessageString(DetailLevel As C_DXSTATUS_BaseClass.EnumMessageDetail) As String

        Select Case _LastStatus
            Case StatusHelper.SLevels.Executing
                Return "Executing DX Step(s)"
            Case StatusHelper.SLevels.ExecutedOk
                Return "All steps have been executed"
            Case StatusHelper.SLevels.Missing, StatusHelper.SLevels.Initial
                Return "Ready"
            Case StatusHelper.SLevels.InitialWithData
                Return "Group has been changed"
            ' For Errors, the text comes from the family's most important message, or is empty
            ' when there is none.
            Case StatusHelper.SLevels.Errors

                Dim TMM As C_Message = MyFamilyMostImportantMessage

                If TMM IsNot Nothing Then
                    Return TMM.EnhancedMessageText(MyOwner)
                Else
                    Return ""
                End If

            Case Else
                Return "Unable to determine the status"
        End Select

    End Function

    Public Async Function GetLoopDataTable(LoopTable As _BLT_Table_BaseClass) As Task(Of Boolean)

        ' The previous table is disposed before any reload attempt.
        If CurrentLoopTableDataTable IsNot Nothing Then CurrentLoopTableDataTable.Dispose()

        If LoopTable Is Nothing Then
            ' No Loop, no records
            Return False
        End If

        ' Returns True even when GetData yields Nothing. The read time is recorded only when data
        ' arrives, so CurrentRowIndex keeps rejecting rows until a table is held.
        Me.CurrentLoopTableDataTable = Await LoopTable.GetData(_BLT_Table_BaseClass.EnumImportMode.ImportAll)

        If Me.CurrentLoopTableDataTable IsNot Nothing Then

            Me.LastLoopTableRead = LoopTable.DXstatus.LastExecuted
            Me.DataRows = CurrentLoopTableDataTable.Rows.Count
        End If

        Return True

    End Function
    Public Async Function ResetLoop() As Task(Of Boolean)

        If MyGroup Is Nothing Then Return False

        Await GetLoopDataTable(CType(MyGroup, BL_Group).LoopTable)

        ' Setting 0 clears the row without the change check and then runs Analyze.
        CurrentRowIndex = 0

        Return True

    End Function

    <SuppressMessage("Trimming", "IL2026:Members annotated with 'RequiresUnreferencedCodeAttribute' require dynamic access otherwise can break functionality when trimming application code", Justification:="<Pending>")>
    Public Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

        ' Only a full reset clears the loop overrides and reloads the loop table; ResetStatusOnly
        ' leaves them in place.
        If ResetOption <> _BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly Then
            Me.LoopExecutionStartOverride = Nothing
            Me.LoopexecutionEndOverride = Nothing
            Await ResetLoop()
        End If

        Dim UpOutcome As Boolean = True
        For Each Child In MyGroup.Children
            ' Uses non-short-circuit And inside the loop, so every child is reset even after one
            ' fails. The result is True only if all children and the base reset succeed, and the
            ' group's own base reset runs after its children.
            UpOutcome = UpOutcome And Await Child.DXstatus.Reset(ResetOption)
        Next
        Dim OwnOutcome As Boolean = Await MyBase.Reset(ResetOption)

        Dim FinalOutcome As Boolean = OwnOutcome And UpOutcome
        Return FinalOutcome

    End Function

End Class
