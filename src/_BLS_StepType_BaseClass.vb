' Abstract base for runnable steps that registers the derived step types for XML and JSON
' polymorphic serialization and wraps each subclass's Execute in locking, status bookkeeping and
' an optional SQL condition. ASyncExecuteWithLock takes a per-object lock, stamps the start time,
' reports progress to the script status, then calls CheckCondition in strict mode and runs Execute
' only when it passes. The Finally block always releases the lock and records the duration.
' CheckCondition resolves the Condition text and has the script's data connection evaluate it.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization

<XmlInclude(GetType(BLS_ManualStep))>
<XmlInclude(GetType(BLS_Migration))>
<XmlInclude(GetType(BLS_Import))>
<XmlInclude(GetType(BLS_SendStep))>
<XmlInclude(GetType(BL_Project))>
<XmlInclude(GetType(_BL_Group_BaseClass))>
<XmlInclude(GetType(_BLS_NewSend_BaseClass))>
<XmlInclude(GetType(BLS_NewSend_ConvertFile))>
<XmlInclude(GetType(BLS_NewSend_GraphFile))>
<XmlInclude(GetType(BLS_NewSend_Automation))>
<XmlInclude(GetType(BLS_AI))>
<XmlInclude(GetType(BL_Group))>
<JsonPolymorphic(UnknownDerivedTypeHandling:=JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
<JsonDerivedType(GetType(BLS_ManualStep), "BLS_ManualStep")>
<JsonDerivedType(GetType(BLS_Import), "BLS_Import")>
<JsonDerivedType(GetType(BLS_Migration), "BLS_Migration")>
<JsonDerivedType(GetType(BLS_NewSend_SFTPFile), "BLS_NewSend_SFTPFile")>
<JsonDerivedType(GetType(BLS_NewSend_GraphFile), "BLS_NewSend_GraphFile")>
<JsonDerivedType(GetType(BLS_NewSend_ConvertFile), "BLS_NewSend_ConvertFile")>
<JsonDerivedType(GetType(BL_Project), "BL_Project")>
<JsonDerivedType(GetType(BLS_NewSend_Automation), "BLS_NewSend_Automation")>
<JsonDerivedType(GetType(BLS_AI), "BLS_AI")>
<JsonDerivedType(GetType(BLS_SendStep), "BLS_SendStep")>
<JsonDerivedType(GetType(BL_Group), "BL_Group")>
Partial Public MustInherit Class _BLS_StepType_BaseClass
    Inherits _BL_GENERICITem_BaseClass
    Implements _BLS_StepType_Interface

    ''' <summary>
    ''' Copied by the constructor into the backing field of the read-only TypeGroup override.
    ''' </summary>
    Public Const ConstTypeGroup As String = "DX Step"


    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        MyBase.New
        _TypeGroup = ConstTypeGroup
        ' A step starts with no condition, so CheckCondition returns True for it until one is set.
        Me.Condition = Nothing
    End Sub


#Region "Definitions"
#Region "ObjectDefinitions"


    ''' <summary>
    ''' Type group of this object
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property TypeGroup As String


#End Region 'ObjectDefinitions


#Region "Description"


    <DisplayName("Advanced Condition Statement")>
    <Category("Condition")>
    <Description("An SQL condition statement that decide if this step runs or not")>
    <Editor(GetType(DXLanguageSQLCondition), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Condition As String

#End Region 'Description


#End Region 'Definitions


#Region "Methods"

    ''' <summary>
    ''' Path of this object, below the path of its first parent
    ''' </summary>
    <JsonIgnore>
    Public Overrides ReadOnly Property ObjectPath As String
        Get
            ' With parent path "/P/G" and name "S1" this gives "/P/G/S1". With no parent the
            ' null-conditional part is empty, giving "/S1".
            Return $"{DXParents?.FirstOrDefault?.ObjectPath}/{ObjectName}"
        End Get
    End Property

    ''' <summary>
    ''' Called by ASyncExecuteWithLock only after the lock is held and the condition has passed.
    ''' </summary>
    Protected MustOverride Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As System.Threading.CancellationToken) As Task(Of Boolean)

    ''' <summary>
    ''' Execute this step 
    ''' </summary>
    ''' <param name="p_SubStepMode">Optional parameter to specify if we are in normal mode, debug mode or where we start.</param>
    Public Async Function ASyncExecuteWithLock(p_SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As System.Threading.CancellationToken) As Task(Of Boolean)

        'Lock the Script to avoid any other Execution, while we are executing this step (only one Step can be executed at a time)
        Dim l_ExecutionLock As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        ' This early return comes before Try, so a failed lock skips the Finally and leaves the
        ' timing fields as they were.
        If LockManagement.LockObject(Me, l_ExecutionLock, TaskContext.GetCurrentTaskId) = False Then
            DXstatus.Add(C_Message.Level.xAbort, "Unable to execute DX Step as it is locked by another process", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Try

            'Initialize the DXStep Execution status (and Executing it !)
            DXstatus.ExecutedDurationSeconds = Nothing
            ' Stored in UTC. The Finally block measures the duration from this value, so it must
            ' be set before anything can throw.
            DXstatus.LastExecuted = Now.ToUniversalTime
            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, "Executing " & ObjectName, False)

            'Check the Condition
            If Await CheckCondition(True) Then

                'Call it's own Execute method and return its result
                Return Await Execute(p_SubStepMode, CT)
            Else
                ' A false condition returns False, the same result a failed run gives, so the
                ' caller cannot tell the two apart.
                Return False
            End If

        Catch ex_dxs As DXOperationCanceledException
            DXstatus.Add(C_Message.Level.xAbort, "Step has been cancelled", ex_dxs.ToString, C_Message.InteractionLevel.TechnicalSilent)
            ' Cancellation is logged and rethrown so callers stop the run. Every other exception
            ' is logged and turned into False.
            Throw
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Execution stopped due to an error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Runs on success, failure and cancellation alike, so the lock is released and a
            ' whole-second duration is recorded.
            l_ExecutionLock.Dispose()
            DXstatus.ExecutedDurationSeconds = DateDiff(DateInterval.Second, DXstatus.LastExecuted, Now.ToUniversalTime)
        End Try
    End Function

    Public Async Function CheckCondition(Optional Strict As Boolean = True) As Task(Of Boolean)

        ' A Nothing, empty or whitespace-only condition means the step always runs.
        If DXC.NZ(Me.Condition, "").Trim = "" Then Return True
        ' Resolves embedded statements before the text is sent to the data connection.
        Dim l_ResolvedCondition As String = DXCP(Me.Condition, DXStatement.ResolutionDepth.DXStatementsOnly)
        Dim l_conditionResult As Boolean? = Await MyScript.MyIntDataConn.GetControlCondition(Me, l_ResolvedCondition)
        ' Nothing means the condition could not be evaluated. Both modes return False, but only
        ' Strict logs an error.
        If l_conditionResult Is Nothing Then
            If Strict Then
                DXstatus.Add(C_Message.Level.xError, "Could not interpret Condition", l_ResolvedCondition, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Else
                Return False
            End If
        End If
        Dim l_ConditionResultInverse As Boolean? = Not l_conditionResult
        ' When Strict is False this test is skipped, so a condition that evaluates to False still
        ' returns True. In strict mode it is logged and returns False.
        If If(Strict, l_ConditionResultInverse, False) Then
            DXstatus.Add(C_Message.Level.xInformation, "Group Condition was False, no execution", l_ResolvedCondition, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        'All good
        Return True

    End Function

#End Region 'Methods

End Class
