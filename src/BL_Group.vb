' A group step that runs its child steps either once or once per row of an optional loop table.
' Its loop position and row range live in its C_DXSTATUS_Group status. Execute clears or keeps the
' start/end overrides depending on the sub-step mode, then loads the loop data. It walks
' CurrentRowIndex forward, calling the base execution for each row, and stops on a missing row or
' when the error behaviour says so. In JSON the loop table is stored as a key that
' SerializationFollowUp turns back into an object; in XML it is matched through the script
' registry.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization


Public Class BL_Group
    Inherits _BL_Group_BaseClass
    Public Const ConstObjectType = "Group"
    Public Const ConstTypeName = "GP"

    Private _TypeName As String = ConstTypeName
    ''' <summary>
    ''' Holds the resolved loop table; the LoopTable setter passes both the new and the old table to
    ''' UpdateMyChildsParents before storing here.
    ''' </summary>
    Private Property _LoopTable As _BLT_Table_BaseClass = Nothing
    Private _image As Image = My.Resources.SDResources.Folder
    Private _Version As String = "2016/001"
    ''' <summary>
    ''' Holds the key read from JSON until SerializationFollowUp resolves it, after which it is
    ''' cleared.
    ''' </summary>
    Private _LoopTableJsonKey As String

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    Sub New()
        Me.DXstatus = New C_DXSTATUS_Group
        Me.ObjectName = "New Group"

    End Sub

    <JsonIgnore()>
    <DisplayName("Table For the Group")>
    <Category("Loop")>
    <Description("DX will execute all the steps within the group As many times As many records there are In the group" & vbLf &
"These records can be referenced within the steps In the translation grid Or the filter'")>
    Property LoopTable As _BLT_Table_BaseClass
        Set(value As _BLT_Table_BaseClass)
            ' Runs before the assignment so both the incoming and the previous table are still
            ' available.
            UpdateMyChildsParents(value, _LoopTable)
            _LoopTable = value
        End Set
        Get
            Return _LoopTable
        End Get
    End Property

    <Browsable(False)>
    <JsonInclude>
    <XmlIgnore>
    Property LoopTableJsonKey As String
        Get
            ' The getter derives the key from the current LoopTable, so a value written by the
            ' setter is only staged and never read back here.
            Return BL_Project.DXObjectKey(LoopTable)
        End Get
        Set(value As String)
            _LoopTableJsonKey = value
        End Set
    End Property

    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Private ReadOnly Property MyGroupStatus As C_DXSTATUS_Group
        Get
            Return DXstatus
        End Get
    End Property

    <JsonIgnore>
    Overrides ReadOnly Property ObjectPath As String
        Get
            ' The path is the first parent's path plus this name, for example "Root/New Group".
            Return $"{DXParents.FirstOrDefault.ObjectPath}/{ObjectName}"
        End Get
    End Property
    <JsonIgnore>
    Public Overrides Property DXstatus As C_DXSTATUS_BaseClass

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)

        ' Always reports success, whether or not a deep check is asked for.
        Return True
    End Function
    Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Confirmation is only asked when steps remain; No or Cancel (Cancel is the default
        ' button) aborts the delete with False.
        If Children.Count > 0 Then

            Dim result = MessageBox.Show("This Group still has steps in it. Are you sure you want to remove all the steps, as well?",
                                         $"Remove steps from group {Me.ObjectName}", MessageBoxButtons.YesNoCancel,
                                         MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3)

            If result <> DialogResult.Yes Then
                Return False
            End If

            'Delete all of the steps in the group
            Dim MyChildrenList = Children.ToList
            ' Iterates a copy of Children, and the first child that fails to delete stops the
            ' whole delete with False, leaving earlier children already deleted.
            For Each Child In MyChildrenList
                If Not Await Child.Delete(CT) Then Return False
            Next

        End If

        'Finished to the end (Checks done already)
        Me.MyScript.DeleteFromRegistry(Me)

        ' Detaches this group from every parent after it is removed from the registry.
        For Each item In Me.DXParents
            CType(item, _BL_Group_BaseClass).Children.Remove(Me)
        Next
        Return True

    End Function
    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As Threading.CancellationToken) As Task(Of Boolean)
        Try
            Dim MyStatus = CType(Me.DXstatus, C_DXSTATUS_Group)

            ' LoopOverride keeps the caller's start/end overrides and also skips reloading the
            ' loop data; any other mode clears them so the full range runs.
            If SubStepMode = _BLS_StepType_Interface.EnumSubStep.LoopOverride Then
                ''prepare  Pass
            Else

                MyStatus.LoopExecutionStartOverride = Nothing
                MyStatus.LoopexecutionEndOverride = Nothing

            End If
            ' Without a loop table the child steps run once, and the base result is not checked.
            If Me.LoopTable Is Nothing Then
                'Run Pass
                Await MyBase.Execute(_BLS_StepType_Interface.EnumSubStep.All, CT)


            Else 'Loop exists, so do the loop
                If SubStepMode <> _BLS_StepType_Interface.EnumSubStep.LoopOverride Then
                    Await MyStatus.GetLoopDataTable(Me.LoopTable)
                End If

                ' The start override is 1-based, and the index is set one below it because the
                ' loop increments first; a start of 3 gives index 2, so row 3 runs first, while
                ' Nothing or 0 starts at row 1.
                Me.DXstatus.CurrentRowIndex = If(MyStatus.LoopExecutionStartOverride > 0, CLng(MyStatus.LoopExecutionStartOverride - 1), 0)
                ' The end override is inclusive. With 10 rows and no overrides, the index goes 0
                ' to 9 and is incremented to 1 to 10, giving ten passes.
                Dim maxindex = If(MyStatus.LoopexecutionEndOverride IsNot Nothing, CLng(MyStatus.LoopexecutionEndOverride), MyStatus.DataRows)


                Do While Me.DXstatus.CurrentRowIndex < maxindex
                    Me.DXstatus.CurrentRowIndex += 1
                    ' A row that cannot be fetched ends the whole loop with an error and False.
                    If Me.DXstatus.CurrentDataRow Is Nothing Then
                        Me.DXstatus.Add(C_Message.Level.xError,
                                        $"Unable to get Record for Loop Table {LoopTable.ObjectName}",
                                        $"Check if data exists within the table",
                                        C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If

                    ' The progress text shows the total row count, even when an end override
                    ' limits the range.
                    Await Me.DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Processing loop record {Me.DXstatus.CurrentRowIndex} out of {CType(Me.DXstatus, C_DXSTATUS_Group).DataRows}", False)

                    'I am Loop so I execute my steps
                    Await MyBase.Execute(_BLS_StepType_Interface.EnumSubStep.All, CT)

                    'Error handling
                    If Me.DXstatus.StopOnError(Me.ContinueLoopErrorBehavior) Then
                        ' ContinueLoopErrorBehavior decides whether an error in this row's steps
                        ' ends the remaining rows; the stop time is recorded in UTC.
                        Me.DXstatus.Add(C_Message.Level.xInformation, $"Loop processing stopped (Loop Behavior: {ContinueLoopErrorBehavior})", C_Message.InteractionLevel.TechnicalSilent)
                        Me.DXstatus.LastExecuted = Now.ToUniversalTime
                        Return False
                    End If
                Loop
            End If
        Catch ex As Exception
            ' Any exception is logged with its full text and turns into False.
            Me.DXstatus.Add(C_Message.Level.xError, "Could not execute Group", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
        Return True
    End Function

    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        'Update to the new one, if not, old flow.
        Select Case SerializationType
            ' XML replaces the loaded table through the setter with the matching registry object.
            Case BL_Project.SerializationType.XML
                LoopTable = CType(MyScript.AddToRegistry(LoopTable, BL_Project.EnumScenario.MatchObject), _BLT_Table_BaseClass)
            Case BL_Project.SerializationType.Json
                ' JSON resolves only when a key was read. It writes the field directly with
                ' Nothing as the old table, then clears the key so a repeated follow-up does
                ' nothing.
                If _LoopTableJsonKey IsNot Nothing Then
                    _LoopTable = CType(Me.FindMyDXobjectIfexists(_LoopTableJsonKey), _BLT_Table_BaseClass)
                    UpdateMyChildsParents(_LoopTable, Nothing)
                    _LoopTableJsonKey = Nothing
                End If
            Case Else
                ' Other serialization types return without running the base follow-up.
                Return
        End Select
        MyBase.SerializationFollowUp(Scenario, SerializationType)

    End Sub
    <JsonIgnore>
    Public Overrides ReadOnly Property VerboseObjectName As String
        Get
            ' With no loop table, the base name is returned whether or not a condition is set.
            Select Case True
                Case LoopTable Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.Condition)
                    Return MyBase.VerboseObjectName
                Case LoopTable Is Nothing
                    Return MyBase.VerboseObjectName


            End Select
            Dim MyStatus = CType(Me.DXstatus, C_DXSTATUS_Group)

            ' Checked in order: missing data, data older than the loop table's last execution,
            ' then an empty table.
            Dim DT = MyStatus.CurrentLoopTableDataTable
            Select Case True

                Case DT Is Nothing
                    Return $"{Me.ObjectName} - (Loop Table does not exist)"

                Case MyStatus.LastLoopTableRead <> LoopTable.DXstatus.LastExecuted
                    Return $"{Me.ObjectName} - (Loop Table needs to be refreshed)"

                Case DT.Rows.Count = 0
                    Return $"{Me.ObjectName} - (Loop Table has no rows)"

            End Select
            Dim RangeText = "[Range: {0} - {1}]"


            ' With index 4, no overrides and 10 rows, this gives "Name (Loop Index 4) [Range: 1 -
            ' 10]".
            Return Me.ObjectName & $" (Loop Index {CType(Me.DXstatus, C_DXSTATUS_Group).CurrentRowIndex}) {String.Format(RangeText, If(CType(Me.DXstatus, C_DXSTATUS_Group).LoopExecutionStartOverride, 1), If(CType(Me.DXstatus, C_DXSTATUS_Group).LoopexecutionEndOverride IsNot Nothing, CLng(CType(Me.DXstatus, C_DXSTATUS_Group).LoopexecutionEndOverride), CLng(DT.Rows.Count)))}"

        End Get
    End Property


End Class
