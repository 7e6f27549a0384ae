Imports System.Xml.Serialization
Imports System.Text.Json.Serialization
Imports System.ComponentModel

''' <summary>
''' XmlSerializer needs these to write and read derived status types through a base-typed reference.
''' </summary>
<XmlInclude(GetType(C_DXSTATUS_Connection))>
<XmlInclude(GetType(C_DXSTATUS_Group))>
<XmlInclude(GetType(C_DXSTATUS_Project))>
<XmlInclude(GetType(C_DXSTATUS_Migration))>
<XmlInclude(GetType(C_DXSTATUS_Import))>
<XmlInclude(GetType(C_DXSTATUS_Translation))>
<XmlInclude(GetType(C_DXSTATUS_Table))>
Public Class C_DXSTATUS_BaseClass

    Public Shared LongNothing As Long? = Nothing

    ''' <summary>
    ''' Shared by all instances; set in UTC whenever any instance's shown text, colour or name
    ''' changes.
    ''' </summary>
    <JsonIgnore> <XmlIgnore>
    Public Shared Property LastStatusActivity As Date

    Private _LastExecuted As Date = Date.MinValue

    ''' <summary>
    ''' Holds the time when the process was exectued the last time
    ''' </summary>
    '''
    <JsonInclude>
    <Browsable(True)>
    <[ReadOnly](True)>
    <Category("Execution")>
    <DisplayName("Last Executed")>
    <Description("Last time this DX Object was executed")>
    Public Overridable Property LastExecuted As Date
        Get
            Return _LastExecuted
        End Get
        Set(value As Date)
            _LastExecuted = value
            ' Without an owner only the value is stored: no message, counter reset or analysis.
            If MyOwner Is Nothing Then Exit Property
            ' Fields rather than properties, so no finish message and no second analysis are
            ' triggered.
            _ExecutedDurationSeconds = Nothing
            CurrentMessageCount = 0
            ' Date.MinValue marks not executed and logs no start message; connection objects never
            ' log one.
            If value <> Date.MinValue Then
                If MyOwner.TypeGroup <> "DX Connection" Then Add(C_Message.Level.xInformation, "Execution started", C_Message.InteractionLevel.TechnicalSilent)
            End If
            ' Cleared after the start message was added, so neither that message nor messages from
            ' the previous run stay the most important one.
            MyMostImportantMessage = Nothing
            Analyze()

        End Set
    End Property

    Private _ExecutedDurationSeconds As Long? = Nothing

    ''' <summary>
    ''' Duration of the last execution of the DX Object in seconds
    ''' </summary>
    '''
    <JsonInclude>
    <Browsable(True)>
    <[ReadOnly](True)>
    <Category("Execution")>
    <DisplayName("Duration")>
    <Description("Time it took for this DX Object to finish (in seconds)")>
    Public Overridable Property ExecutedDurationSeconds As Long?
        Get
            Return _ExecutedDurationSeconds
        End Get
        Set(value As Long?)
            _ExecutedDurationSeconds = value
            ' Without an owner only the value is stored. A value lets the next Analyze leave
            ' Executing.
            If MyOwner Is Nothing Then Exit Property
            If value.HasValue Then
                Add(C_Message.Level.xInformation, $"Execution finished. Duration: {value} ", C_Message.InteractionLevel.TechnicalSilent)
            Else
                ' Clean messages, if necessary
            End If
            Analyze()
        End Set
    End Property

    <JsonInclude>
    <Browsable(False)>
    <DisplayName("Progress Counter")> <[ReadOnly](True)> <Category("Process Status")>
    <Description("Sequence number of the current entry or step")> Public Overridable Property CurrentRowIndex As Long = 0

    ''' <summary>
    ''' 0 means no override; Analyze and the "*" text prefix both test against 0.
    ''' </summary>
    Private _STATUSOVERRIDE As StatusHelper.SLevels

    ''' <summary>
    ''' Status Override is in case the automatically determined status needs to be overriden
    ''' </summary>
    '''
    <JsonInclude>
    <Browsable(False)> <Description("Status Override is in case the automatically determined status needs to be overriden")>
    Public Property STATUSOVERRIDE As StatusHelper.SLevels
        Get
            Return _STATUSOVERRIDE
        End Get
        Set(value As StatusHelper.SLevels)
            _STATUSOVERRIDE = value
            If MyOwner Is Nothing Then Exit Property
            Analyze()
        End Set
    End Property

    ''' <summary>
    ''' Amounf of data used for this DX Object Within the Local database - only relevant for Tables
    ''' </summary>
    '''
    <JsonIgnore> <XmlIgnore>
    <Browsable(False)> <Description("Datasize")> <[ReadOnly](True)> <Category("Process Status")>
    Public Overridable ReadOnly Property DataSize As Long? = Nothing

    <JsonIgnore> <XmlIgnore>
    <[ReadOnly](True)> <Category("Size")> <DisplayName("Data Size")>
    <Description("Size of the data within the Local Database table for this DX Object")>
    Public ReadOnly Property DataSizeString As String
        Get
            ' The placeholder is keyed on DataRows being unknown, not on DataSize.
            If DataRows Is Nothing Then Return "      -     "

            Return DXC.AISize(Me.DataSize)
        End Get
    End Property


    ''' <summary>
    ''' Number of records within the Database table for this object
    ''' </summary>
    '''
    <JsonInclude>
    <[ReadOnly](True)> <Category("Size")> <DisplayName("Number of records")>
    <Description("Number of records within the Local Database table for this DX Object")> Public Overridable Property DataRows As Long? = Nothing

    ''' <summary>
    ''' Newest first, capped at the script's MaxMessageCount.
    ''' </summary>
    <JsonInclude>
    <Browsable(False)>
    Public Property MyMessages As New List(Of C_Message)

    ''' <summary>
    ''' Messages logged since the last start; reset by LastExecuted and Reset, and lowered by
    ''' Analyze to the list length.
    ''' </summary>
    <JsonInclude>
    <Browsable(False)>
    Public Property CurrentMessageCount As Integer

    ''' <summary>
    ''' Overall status of this object in terms of Success and completeness after considering all data, children and dependencies, or a possible STATUSOVERRIDE
    ''' </summary>
    '''
    <JsonInclude>
    <XmlElement(ElementName:="Status")>
    <Browsable(False)> <[ReadOnly](True)>
    <Description("This is the overall status of this item afer considering all data and a possible override")>
    Public Property StatusEnum As StatusHelper.SLevels
        Get
            ' Recalculating the status here caused loops, so the status is only initialized if not there.
            If _LastStatus = Nothing Then _LastStatus = StatusHelper.SLevels.Initial

            ' A stored 0, the enum default, reads back as Initial.
            Return _LastStatus
        End Get
        Set(value As StatusHelper.SLevels)
            ' The setter stores the value without analysis or UI refresh.
            _LastStatus = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the most important low level message to display for the process related to this Object AND its children / dependencies
    ''' </summary>

    <Browsable(False)> <XmlIgnore> <JsonIgnore>
    Public ReadOnly Property MyFamilyMostImportantMessage As C_Message
        Get
            ' On equal importance the object's own message wins over the children's.
            Return PickMoreImportantMessage(MyMostImportantMessage, MyChildrenMostImportantMessage)
        End Get
    End Property

    ''' <summary>
    ''' Holds the most important low level message to display for the process related to this Object
    ''' </summary>
    '''
    <Browsable(False)> <JsonIgnore>
    Public Property MyMostImportantMessage As C_Message = Nothing

    ''' <summary>
    ''' Holds the most important low level message to display for the process related to this Object's children and dependencies
    ''' </summary>
    '''
    <Browsable(False)> <JsonIgnore>
    Public Overridable ReadOnly Property MyChildrenMostImportantMessage As C_Message = Nothing

    ''' <summary>
    ''' If there are children or dependencies with worse status than the status of the object here, this score contains the most worse status value of all children and dependencies
    ''' </summary>
    '''
    <Browsable(False)> <JsonIgnore>
    Public Overridable ReadOnly Property MyChildrenWorseStatus As StatusHelper.SLevels = StatusHelper.SLevels.Missing


    ''' <summary>
    ''' Shortcut to provide information about the data row to deal with (if applicable)
    ''' Shortcut is filled by local DXDatalayer implementations. Path exists so I set the value once, create an additional parameter (DataRow) for all
    ''' calls to EDITMESSAGE (or WriteDatarow as helper) AND that the different DX libraries can all update this reference eventuall
    ''' </summary>
    '''
    <Browsable(False)> <XmlIgnore> <JsonIgnore>
    Public Property CurrentDataRow As DataRow

    ''' <summary>
    ''' DXObject the status belongs to
    ''' </summary>
    ''' <remarks></remarks>

    <XmlIgnore> <JsonIgnore> <Browsable(False)>
    Public Property MyOwner As _BL_GenericItem_Interface

    <Browsable(False)> <XmlIgnore> <JsonIgnore>
    Public ReadOnly Property MyDXScriptStatus As C_DXSTATUS_Project
        Get
            If MyOwner IsNot Nothing AndAlso MyOwner.MyScript IsNot Nothing Then
                ' This getter has a side effect: a missing status, or one of another type, is
                ' replaced by a new project status owned by the script.
                If TryCast(MyOwner.MyScript.DXstatus, C_DXSTATUS_Project) Is Nothing Then
                    MyOwner.MyScript.DXstatus = New C_DXSTATUS_Project With {.MyOwner = MyOwner.MyScript}
                End If
                Return CType(MyOwner.MyScript.DXstatus, C_DXSTATUS_Project)
            Else
                Return Nothing
            End If
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property LockInformation As String
        Get
            If MyOwner Is Nothing Then Return ""

            ' The owner must derive from _BL_GENERICITem_BaseClass, or the conversion throws.
            If LockManagement._locks.GetInfo(CType(MyOwner, _BL_GENERICITem_BaseClass)).IsLocked Then
                Return "Locked"
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' IgnoreUnless10TechnicalErrorsStraight has no case here and returns False. Each case checks
    ''' the family's most important message, so children's errors count too.
    ''' </summary>
    Public Overridable Function StopOnError(ErrorIgnoringBehavior As EnumErrorIgnoringBehavior) As Boolean
        Select Case ErrorIgnoringBehavior
            Case EnumErrorIgnoringBehavior.StopOnAnyErrors
                Return C_Message.CheckAnyError(Me.MyFamilyMostImportantMessage)
            Case EnumErrorIgnoringBehavior.IgnoreAllUserErrors
                Return C_Message.CheckTechError(Me.MyFamilyMostImportantMessage)
            Case EnumErrorIgnoringBehavior.IgnoreAllErrors
                Return C_Message.CheckTechAbort(Me.MyFamilyMostImportantMessage)
        End Select
        Return False
    End Function


    ''' <summary>
    ''' Used to define whether a process should be stopped upon an error
    ''' </summary>
    '''
    Public Enum EnumErrorIgnoringBehavior
        ''' <summary>
        ''' Values are explicit and spaced, so stored settings depend on the numbers, not on the
        ''' order.
        ''' </summary>
        StopOnAnyErrors = 0
        IgnoreAllUserErrors = 20
        IgnoreUnless10TechnicalErrorsStraight = 30
        IgnoreAllErrors = 99
    End Enum

    Public Overridable Sub Analyze()
        ' Analyze sets the DxStatus texts and colors for the User Interface and Status Information
        ' 1. Check for an override

        If STATUSOVERRIDE > 0 Then
            CheckStatusChange(STATUSOVERRIDE)
            Exit Sub
        End If

        If MyOwner Is Nothing Then
            Exit Sub
        End If

        ' Keeps the counter from exceeding the list after messages were trimmed or cleared.
        If MyMessages.Count < CurrentMessageCount Then CurrentMessageCount = MyMessages.Count

        ' The first matching case wins. A running object (start set, no duration) shows Executing
        ' even when an error message exists, and errors outrank both initial states.
        Select Case True
            ' For Date, Nothing is Date.MinValue, the same marker the LastExecuted setter treats
            ' as not executed.
            Case LastExecuted <> Nothing And ExecutedDurationSeconds Is Nothing
                CheckStatusChange(StatusHelper.SLevels.Executing)

            Case C_Message.CheckAnyError(MyFamilyMostImportantMessage)
                ' Open statuses if we have an error
                CheckStatusChange(StatusHelper.SLevels.Errors)

            Case LastExecuted = Nothing And ExecutedDurationSeconds IsNot Nothing
                CheckStatusChange(StatusHelper.SLevels.InitialWithData)

            Case LastExecuted = Nothing
                CheckStatusChange(StatusHelper.SLevels.Initial)

            Case Else
                CheckStatusChange(StatusHelper.SLevels.ExecutedOk)

        End Select

    End Sub

    <XmlIgnore> <JsonIgnore> <Browsable(False)> Public Property _LastStatusText As String
    <XmlIgnore> <JsonIgnore> Protected Property _LastStatus As StatusHelper.SLevels
    ''' <summary>
    ''' Last shown values, compared to skip unchanged refreshes.
    ''' </summary>
    Private _lastColor As Color
    Private _lastVerboseName As String

    ' New objects are added after they have been loaded
    <XmlIgnore> <JsonIgnore> Private WeakUIStatusObjects As New List(Of WeakReference(Of Object))

    Private SyncLockObject As New Object


    Protected Overridable Sub CheckStatusChange(p_newstatus As StatusHelper.SLevels)
        ' For children makes the parent analyze its status as soon as one child changes status

        If MyOwner IsNot Nothing Then
            ' The stored status is the worse of the new status and the worst child status.
            _LastStatus = StatusHelper.WorseStatus(p_newstatus, MyChildrenWorseStatus)
        Else
            _LastStatus = p_newstatus
        End If

        Dim l_newStatusText As String = GetStatusMessageString(EnumMessageDetail.StatusWithShortMessage)
        ' Colour comes from the unmerged new status, whereas the text above reads the merged
        ' _LastStatus.
        Dim l_newcolor As Color = StatusHelper.StatusLevelColor(p_newstatus)
        Dim l_VerboseName As String = If(MyOwner Is Nothing, Nothing, MyOwner.VerboseObjectName)

        ' Only a change in text, colour or owner name stamps activity and refreshes the screens,
        ' so repeated identical analyses cost no UI work.
        If _LastStatusText <> l_newStatusText Or l_newcolor <> _lastColor Or l_VerboseName <> _lastVerboseName Then
            LastStatusActivity = Date.Now.ToUniversalTime
            _LastStatusText = l_newStatusText
            _lastColor = l_newcolor
            _lastVerboseName = l_VerboseName

            If DX.InitialGlobalExecutionParameters.Background = False Then UpdateControl()
        End If


        ' A project owner notifies the script worker's status instead of its parents. Each
        ' parent's Analyze runs its own CheckStatusChange, so the change climbs the parent chain;
        ' the parent graph must be acyclic or this recurses without end.
        Select Case True
            Case MyOwner Is Nothing
                Exit Sub
            Case TypeOf MyOwner Is BL_Project
                DX.ScriptWorker.DXStatus.Analyze()
            Case MyOwner.DXParents IsNot Nothing AndAlso MyOwner.DXParents.Count > 0 ' For others In children AndAlso dependant projects
                For Each CurrentParent In MyOwner.DXParents
                    CurrentParent.DXstatus.Analyze()
                Next
        End Select

    End Sub

    ''' <summary>
    ''' ----------------- UpdateControl-------------------------
    ''' </summary>
    ''' <param name="NewUIStatusObject"></param>
    ''' <remarks></remarks>
    '''
    Public Sub UpdateControl(Optional NewUIStatusObject As Object = Nothing)
        If DX.InitialGlobalExecutionParameters.Background Then Exit Sub

        ' Registration and refresh of one instance are serialized.
        SyncLock SyncLockObject
            ' Registering only adds and initializes the new object; others are not refreshed in
            ' that call.
            If NewUIStatusObject IsNot Nothing Then
                ' Add new UI Status Object
                WeakUIStatusObjects.Add(New WeakReference(Of Object)(NewUIStatusObject))
                If WeakUIStatusObjects.Count > 10 Then
                End If

                ' Initialization of specific statusobjects
                VCInvokeUpdates.InitializeUIStatusObject(NewUIStatusObject, Me)

                Exit Sub

            End If

            ' Collect the dead ones and which ones are still alive
            Dim RemovableWeakUIStatusObjects As New List(Of WeakReference(Of Object))

            ' Weak references let screens be collected without RemoveControl; dead entries are
            ' pruned here.
            For Each item As WeakReference(Of Object) In WeakUIStatusObjects

                Dim UIStatusObject As Object = Nothing

                If item.TryGetTarget(UIStatusObject) Then
                    ' Not null, set value to the object
                    VCInvokeUpdates.UpdateUIStatusObject(UIStatusObject, Me)
                Else
                    ' Null meaning the underlying object has been GCed
                    RemovableWeakUIStatusObjects.Add(item)
                End If

            Next

            ' And remove the dead ones
            For Each item In RemovableWeakUIStatusObjects
                ' Removal happens after the loop because a List cannot change while For Each
                ' enumerates it.
                WeakUIStatusObjects.Remove(item)
            Next
        End SyncLock

    End Sub

    Public Sub RemoveControl(Optional newUIStatusObject As Object = Nothing)
        ' REMOVES Control from the Array List

        Dim DeReferencedControl As Object = Nothing
        Dim RemovableWeakUIStatusObjects As New List(Of WeakReference(Of Object))

        ' Removes every registration equal to the object, duplicates included; without an argument
        ' all are dropped.
        SyncLock SyncLockObject
            If newUIStatusObject IsNot Nothing Then
                ' Remove specific object
                For Each item As WeakReference(Of Object) In WeakUIStatusObjects
                    ' Collected entries are not pruned here; the next UpdateControl drops them.
                    If item.TryGetTarget(DeReferencedControl) Then
                        ' Not null, set value to the object
                        If DeReferencedControl.Equals(newUIStatusObject) Then RemovableWeakUIStatusObjects.Add(item)
                    End If
                Next

                ' And remove the dead ones
                For Each item In RemovableWeakUIStatusObjects
                    WeakUIStatusObjects.Remove(item)
                Next
            Else
                ' Remove all
                WeakUIStatusObjects.Clear()
            End If
        End SyncLock

    End Sub

    Public Function StatusColor() As Color
        Return StatusHelper.StatusLevelColor(StatusEnum)
    End Function

    Public Overridable Function GetStatusMessageString(DetailLevel As EnumMessageDetail) As String
        Dim _text As String
        Try

            ' A leading "*" marks an active override.
            _text = If(_STATUSOVERRIDE = Nothing, "", "*")

            Select Case DetailLevel
                Case EnumMessageDetail.StatusWithShortMessage
                    _text &= StatusHelper.StatusLevelText(_LastStatus)
                    Dim _M = MyFamilyMostImportantMessage
                    If _M IsNot Nothing Then
                        ' Spaces and colons are trimmed at both ends before the 60-character cut.
                        _text &= ShortenMessage(DXC.NZ(_M.EnhancedMessageText(MyOwner), "").Trim(" :".ToCharArray), 60)
                    End If

                Case EnumMessageDetail.StatusLevelOnly
                    _text &= StatusHelper.StatusLevelText(_LastStatus)

                Case Else
                    _text = ""
            End Select

        Catch ex As Exception
            ' Any failure yields "???", so building the status text never throws.
            _text = "???"
        End Try

        Return _text
    End Function

    Protected Function ShortenMessage(Messagetext As String, Length As Integer) As String
        If Messagetext = "" Then Return ""
        ' Example: 70 characters with Length 60 give ": " plus 60 characters plus "...", 65 in
        ' all; empty or Nothing gives "".
        Return ": " & Left(Messagetext, Length) & IIf(Messagetext.Length > Length, "...", "").ToString
    End Function


    'Global Procedure
    Public Overridable Sub Add(p_severity As C_Message.Level, p_description As String, Optional InteractionLevel As C_Message.InteractionLevel = C_Message.InteractionLevel.TechnicalSilent)
        Add(p_severity, p_description, "", InteractionLevel)
    End Sub

    Public Overridable Sub Add(p_severity As C_Message.Level, p_description As String, p_exception As Exception, Optional InteractionLevel As C_Message.InteractionLevel = C_Message.InteractionLevel.TechnicalSilent)
        If p_exception IsNot Nothing Then
            Add(p_severity, p_description, RecursiveExceptionMessage(p_exception), InteractionLevel)
        Else
            Add(p_severity, p_description, InteractionLevel)
        End If
    End Sub

    ''' <summary>
    ''' Inner exceptions nest in parentheses before the outer stack, and each level's stack is cut
    ''' to 1000 characters.
    ''' </summary>
    Shared Function RecursiveExceptionMessage(e As Exception) As String
        Dim l_message As String
        l_message = e.Message
        If e.InnerException IsNot Nothing Then
            l_message &= vbCrLf & "( INNER EXCEPTION: " & RecursiveExceptionMessage(e.InnerException) & ")"
        End If
        l_message &= vbCrLf & "--- STACK: " & Left(e.StackTrace, 1000)
        Return l_message

    End Function

    'Global Procedure
    Public Overridable Sub Add(p_severity As C_Message.Level, p_description As String, p_AdditionalDetail As String, Optional InteractionLevel As C_Message.InteractionLevel = C_Message.InteractionLevel.TechnicalSilent)
        Dim p_new As C_Message = Nothing
        ' Without a log only xError and above reach the event log; nothing is stored here and no
        ' analysis runs.
        If CScriptWorker.Log Is Nothing Then
            ' Add to eventlog in case no script worker is running
            If p_severity >= C_Message.Level.xError Then
                ' Only errors and more serious messages are written to event log
                C_DXLog.AddtoEventLog(p_description & " -- " & p_AdditionalDetail)
            End If
        Else
            ' Without owner, script or process the message goes to the script worker's status and
            ' is not kept in this object.
            If MyOwner Is Nothing OrElse MyOwner.MyScript Is Nothing OrElse MyOwner.MyScript.MyProcess Is Nothing Then
                ' No project owner defined, log into script worker with owner null
                ' Storing the owner is an expensive process, so it is not done here.
                DX.ScriptWorker.DXStatus.Add(p_severity, p_description, p_AdditionalDetail, InteractionLevel)
            Else
                Dim l_ScriptStatus As C_DXSTATUS_Project = CType(MyOwner.MyScript.DXstatus, C_DXSTATUS_Project)
                Dim SeverityCount As Integer
                Select Case True
                    Case String.IsNullOrEmpty(p_AdditionalDetail)
                        ' Without detail, levels below xError count 0, and xError and above count
                        ' 1.
                        SeverityCount = If(p_severity < C_Message.Level.xError, 0, 1)
                    Case Else
                        ' A non-empty detail is resolved through the script and parsed as a whole
                        ' number, which becomes the counter increment; non-numeric text counts 0.
                        ' Example: a detail resolving to "25" on an end-user xOK adds 25 to
                        ' SuccessCount.
                        SeverityCount = If(Integer.TryParse(MyOwner.MyScript.DXCP(p_AdditionalDetail, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), SeverityCount), SeverityCount, 0)
                End Select


                ' Only end-user xOK raises SuccessCount, while xCompleted always sets Completed.
                Select Case p_severity
                    Case C_Message.Level.xCompleted
                        If InteractionLevel = C_Message.InteractionLevel.EndUser Then
                            ' Process will be considered successfull
                            l_ScriptStatus.UserProgressInformation = p_description
                            l_ScriptStatus.ProcessStatus = SDCustomerProcess.EnumProcessStatus.Completed
                        Else
                            l_ScriptStatus.ProcessStatus = SDCustomerProcess.EnumProcessStatus.Completed
                        End If

                    Case C_Message.Level.xOK
                        ' xOK Increases success count
                        If InteractionLevel = C_Message.InteractionLevel.EndUser Then
                            l_ScriptStatus.SuccessCount += SeverityCount
                            l_ScriptStatus.UserProgressInformation = p_description
                        Else
                        End If

                    Case C_Message.Level.xWarning
                        ' Warnings do not change any counter

                    Case C_Message.Level.xError, C_Message.Level.xAbort, C_Message.Level.xExit
                        ' xError Increases error count
                        If p_severity = C_Message.Level.xError Then
                            If InteractionLevel = C_Message.InteractionLevel.EndUser Then
                                ' User Errors will not trigger circuit breaker
                                l_ScriptStatus.UserErrorCount += SeverityCount
                            Else
                                l_ScriptStatus.TechnicalErrorCount += SeverityCount
                            End If
                        Else
                            ' Abort and exit at end-user level only update the progress text; only
                            ' technical ones mark the process Failed.
                            If InteractionLevel = C_Message.InteractionLevel.EndUser Then
                                ' Process should be stopped or exited
                                l_ScriptStatus.UserProgressInformation = p_description
                            Else
                                l_ScriptStatus.ProcessStatus = SDCustomerProcess.EnumProcessStatus.Failed
                            End If
                        End If


                End Select

                ' Counts only messages that reach the log through this branch.
                CurrentMessageCount += 1

                Select Case True

                    Case p_AdditionalDetail Is Nothing
                        p_new = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, "", FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
                    Case TypeOf p_AdditionalDetail Is String
                        p_new = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, p_AdditionalDetail, FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
                    Case Else
                        p_new = CScriptWorker.Log.Add(MyOwner, p_severity, p_description, p_AdditionalDetail.ToString, FunctionalContext.Activity, FunctionalContext.ObjectId, InteractionLevel)
                End Select

                ' The mini log gets end-user messages and every xError or worse.
                If InteractionLevel = C_Message.InteractionLevel.EndUser Or p_severity >= C_Message.Level.xError Then
                    MyDXScriptStatus.AddMiniLog(p_new)
                End If
                ' Computed before insertion; the new message wins a tie.
                MyMostImportantMessage = PickMoreImportantMessage(p_new, MyMostImportantMessage)
                MyMessages.Insert(0, p_new)
                ' Newest first, so the oldest entry is dropped. Example: with MaxMessageCount 100,
                ' the 101st entry at index 100 goes. Only one entry is removed per call.
                If MyMessages.Count > Me.MyOwner.MyScript.MaxMessageCount Then
                    MyMessages.RemoveAt(Me.MyOwner.MyScript.MaxMessageCount)

                End If

                ' Runs after storing so the new message already affects the status.
                Analyze()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Accepts Nothing on either side; ties go to M1, and two Nothing arguments return Nothing.
    ''' </summary>
    Public Shared Function PickMoreImportantMessage(M1 As C_Message, M2 As C_Message) As C_Message
        If M1 Is Nothing Then Return M2
        If M2 Is Nothing Then Return M1
        If M1.MessageImportanceNumber >= M2.MessageImportanceNumber Then
            Return M1
        Else
            Return M2
        End If
    End Function


    ''' <summary>
    ''' Activity and object id are attached to every message logged through Add.
    ''' </summary>
    <XmlIgnore> <JsonIgnore> <Browsable(False)> Public Property FunctionalContext() As New FunctionalMessageContext
    Public Sub UpdateFunctionalContext(Optional Activity As String = Nothing, Optional ObjectID As String = Nothing)
        ' Nothing or empty keeps the current value; ClearFunctionalContext blanks it.
        If ObjectID > "" Then FunctionalContext.ObjectId = ObjectID
        If Activity > "" Then FunctionalContext.Activity = Activity
    End Sub
    Public Sub ClearFunctionalContext(ClearActivity As Boolean, ClearObjectId As Boolean)
        If ClearActivity Then FunctionalContext.Activity = Nothing
        If ClearObjectId Then FunctionalContext.ObjectId = Nothing
    End Sub


    'Global Procedure
    Public Overridable Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)

        CurrentMessageCount = 0

        MyMostImportantMessage = Nothing
        CurrentRowIndex = 0
        ' Fields are written directly to avoid the setters' start and finish messages and
        ' analyses.
        _ExecutedDurationSeconds = Nothing
        _LastExecuted = Date.MinValue
        ' The property setter may analyze while old messages still exist; the final Analyze
        ' reflects the cleared state.
        STATUSOVERRIDE = Nothing

        MyMessages.Clear()
        Analyze()
        ' Completes synchronously and always returns True.
        Return Await Task.FromResult(True)
    End Function


    Public Enum EnumMessageDetail
        StatusWithShortMessage
        StatusLevelOnly
    End Enum


End Class
