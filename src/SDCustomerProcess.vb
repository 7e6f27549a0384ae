' Represents one run of an executable object for a customer, with its counters, progress text,
' parameter lists, log messages and the keys of the executing object and its process type version.
' CreateProcess checks the executing and customer keys, builds a record in the New_ state and
' registers it through SSObjectKey.NewObjectKey, returning only the key. Status is kept in the
' inherited Status string and exposed as an enum through StatusEnum. StatusMiniMessageList and
' StatusSummary turn the counters into display text. FollowUpDeserialization re-resolves both
' stored keys after loading.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class SDCustomerProcess
    Inherits _SSObject
    Implements IExecutableSSObject, ISDWithParameters

    Public Const ConstObjectType As String = "Process"

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property

    ''' <summary>
    ''' Mirrors ExecutingObjectSSObjectKey; the setter discards its value, so deserializing this
    ''' property changes nothing and the key is restored through its own property.
    ''' </summary>
    <Browsable(False)>
    <Category("Cloud")>
    <JsonInclude>
    Public Overrides Property ReferencedObjects As SSObjectKey
        Get
            Return ExecutingObjectSSObjectKey
        End Get
        Set(value As SSObjectKey)
            'not settable
        End Set
    End Property

    ''' <summary>
    ''' StatusEnum parses the Status text by member name, so renaming a member changes which stored
    ''' strings are recognised; Missing is the fallback for unparseable text.
    ''' </summary>
    Public Enum EnumProcessStatus
        Missing = 0
        New_ = 1
        Submitted = 10
        Processing = 20
        Failed = 30
        Exited = 35
        Completed = 40
        Canceled = 90
        Canceling = 91
    End Enum

    <Category("Status")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("User Success Count")>
    Public Property SuccessCount As Long? = 0

    <Category("Status")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("Technical Error Count")>
    Public Property ErrorCount As Long? = 0

    ''' <summary>
    ''' Unlike the two counters above it has no default, so it stays Nothing until set; Nothing &gt;
    ''' 0 yields Nothing, which the If operator treats as False.
    ''' </summary>
    <Category("Status")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("User Error Count")>
    Public Property UserErrorCount As Long?

    <Category("Status")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("Progress Information")>
    Public Property ProgressInformation As String

    <[ReadOnly](True)>
    <Category("Status")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("Executing Instance")>
    Public Property ExecutingInstance As String

    ''' <summary>
    ''' Set to the UTC time of construction; a deserialized value then overwrites it.
    ''' </summary>
    <Browsable(True)>
    <[ReadOnly](True)>
    <Category("Audit")>
    <JsonInclude>
    Public Property Created As Date = Now.ToUniversalTime

    <Browsable(True)>
    <Category("Cloud")>
    <DisplayName("Executing ProcessType")>
    <JsonInclude>
    Public Property ExecutingObjectSSObjectKey As SSObjectKey

    <Browsable(True)>
    <Category("Cloud")>
    <DisplayName("Script Version")>
    <JsonInclude>
    Public Property ProcessTypeVersionSSObjectKey As SSObjectKey

    <Browsable(False)>
    <JsonInclude>
    <Category("Parameters")>
    Public Property InputParamaters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) Implements ISDWithParameters.InputParamaters

    ''' <summary>
    ''' 'List of output parameters
    ''' </summary>
    <Browsable(False)>
    <JsonInclude>
    <Category("Parameters")>
    Public Property OutputParameters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) Implements IExecutableSSObject.OutputParameters

    Private _MiniLog As List(Of MiniMessage) = New List(Of MiniMessage)
    ''' <summary>
    ''' Reading Log stamps every message without a parent with MyObjectKey, so a read changes the
    ''' stored messages. It then returns the backing list itself, so edits to the result edit this
    ''' object's log.
    ''' </summary>
    <Browsable(False)>
    <[ReadOnly](True)>
    <XmlIgnore>
    <Category("Status")>
    Public Property Log As List(Of MiniMessage)
        Get
            Dim MyRes As New List(Of MiniMessage)
            MyRes.AddRange(_MiniLog.Where(Function(x) x.ParentSSObjectKey Is Nothing))
            For Each RootMessage In _MiniLog.Where(Function(x) x.ParentSSObjectKey Is Nothing)
                RootMessage.ParentSSObjectKey = MyObjectKey
            Next
            Return _MiniLog
        End Get
        Set(value As List(Of MiniMessage))
            _MiniLog = value
        End Set
    End Property

    <Browsable(False)>
    Public Property LogFileName As String

    <Browsable(False)>
    Public Property LogFileNames As New List(Of String)

    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property MyDXScriptStatus As C_DXSTATUS_Project

    ''' <summary>
    ''' A flattened snapshot with keys rendered as strings, built by GetComparableObjectWithName.
    ''' </summary>
    Public Class Comparable
        Public Property Name As String
        Public Property ExecutableSSObject As String
        Public Property ProcessTypeVersion As String
        Public Property InputParameters As List(Of ParameterKeyPair)
        Public Property OutputParameters As List(Of ParameterKeyPair)
        Public Property SuccessCount As Long?
        Public Property UserErrorCount As Long?
        Public Property ErrorCount As Long?
        Public Property ProgressInfo As String
    End Class

    ''' <summary>
    ''' The process type version is looked up again from this object's own key rather than taken
    ''' from ProcessTypeVersionSSObjectKey.
    ''' </summary>
    Public Overrides Async Function GetComparableObjectWithName() As Task(Of Object)
        'Add or overwrite comparable obejct here
        Dim myPTV As SSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(MyObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)

        Dim myComparableObject As Comparable = New Comparable With
                {.Name = $"Process {Name}",
                .ExecutableSSObject = ExecutingObjectSSObjectKey.ToString,
                .ProcessTypeVersion = myPTV.ToString,
                .InputParameters = InputParamaters,
                .OutputParameters = OutputParameters,
                .ErrorCount = ErrorCount,
                .UserErrorCount = UserErrorCount,
                .SuccessCount = SuccessCount,
                .ProgressInfo = ProgressInformation
        }
        'return data:
        Return Await Task.FromResult(myComparableObject)
    End Function

    Public Function StatusMiniMessageList() As List(Of MiniMessage)
        Dim myList As New List(Of MiniMessage)

        ' Example: Status "Completed", SuccessCount 5, UserErrorCount Nothing, ErrorCount 2 gives
        ' "OK:   5 Successful updates 2 Technical Errors [PTV:key]". Trim only strips the ends,
        ' and a missing version key leaves "[PTV:]".
        myList.Add(New MiniMessage With
                   {
                       .MessageText = $"{Status.Replace("Completed", "OK")}:  {If(SuccessCount > 0, $" {SuccessCount} Successful updates", "No Successful updates")}{If(UserErrorCount > 0, $" {UserErrorCount} User Errors", "")}{If(ErrorCount > 0, $" {ErrorCount} Technical Errors", "")} [PTV:{ProcessTypeVersionSSObjectKey?.ToKeyString}]".Trim,
                       .DateTime = LastModifiedAt,
                       .ObjectName = MyObjectKey.ToKeyString,
                       .ParentSSObjectKey = MyObjectKey
                       }
                   )
        Return myList
    End Function

    <System.ComponentModel.Category("Status")>
    <Browsable(True)>
    <System.Text.Json.Serialization.JsonIgnore>
    <DisplayName("Status")>
    Public Property StatusEnum As EnumProcessStatus
        Get
            Dim myStatus As EnumProcessStatus
            ' Enum.TryParse also accepts numeric text, so "20" becomes Processing; Nothing or
            ' unknown text falls back to Missing.
            If Not System.Enum.TryParse(Of EnumProcessStatus)(Status, myStatus) Then
                myStatus = EnumProcessStatus.Missing
            End If
            Return myStatus
        End Get
        Set(value As EnumProcessStatus)
            ' Writes the member name, so New_ is stored as "New_".
            Status = value.ToString
        End Set
    End Property

    Public Function StatusSummary() As String
        ' Nothing counters interpolate as empty text, e.g. "Processing Step 2: Success: 3
        ' Unsuccessful:  Errors: 0".
        Return $"{If($"{StatusEnum}", "-")} {ProgressInformation}: Success: {SuccessCount} Unsuccessful: {UserErrorCount} Errors: {ErrorCount}"
    End Function

    Public Overrides Function ToString() As String
        Return $"{Name} ({DXC.AIDate(LastModifiedAt)})"
    End Function

    Public Overrides Sub FollowUpDeserialization()
        ' Replaces each deserialized key with the instance returned by SSObjectKey.GetObjectKey.
        ExecutingObjectSSObjectKey = SSObjectKey.GetObjectKey(ExecutingObjectSSObjectKey, Nothing, Nothing)
        ProcessTypeVersionSSObjectKey = SSObjectKey.GetObjectKey(ProcessTypeVersionSSObjectKey, Nothing, Nothing)
    End Sub

    Public Shared Async Function CreateProcess(ExecutingSSObjectKey As SSObjectKey, CustomerSSObjectKey As SSObjectKey) As Task(Of SSObjectKey)
        ' A customer key is required unless the executing key is itself a customer object. When
        ' both are customer-level, their partitions must match.
        If ExecutingSSObjectKey Is Nothing Then Throw New Exception("Cannot create Process - Missing Executing Object")
        If Not ExecutingSSObjectKey.IsCustomerObject And CustomerSSObjectKey Is Nothing Then Throw New Exception("Cannot create Process - No Customer specififed for Non Customer Execution object")
        If ExecutingSSObjectKey.IsCustomerObject AndAlso Not CustomerSSObjectKey Is Nothing AndAlso ExecutingSSObjectKey.Partition <> CustomerSSObjectKey.Partition Then
            Throw New Exception("Cannot create Process - Executing Object and Customer Object are inconsistent. (Maybe the wrong Company is selected for this process?)")
        End If
        ' Loaded outside the Try, so a failure here reaches the caller instead of being reported
        ' below. A Nothing result makes Owner fall back to the current user.
        Dim myExecProject As _SSObject = Await ExecutingSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)


        Dim myProcess As SDCustomerProcess
        ' Failures in the version lookup or key creation are added as an xAbort message with the
        ' exception text, and the method then returns Nothing.
        Try
            Dim PTVSSObjectKey As SSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(ExecutingSSObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)
            myProcess = New SDCustomerProcess With {
            .ExecutingObjectSSObjectKey = ExecutingSSObjectKey,
            .ProcessTypeVersionSSObjectKey = PTVSSObjectKey,
            .Name = If(ExecutingSSObjectKey.KeyName, "<Undefined>"),
            .LastModifiedAt = Now.ToUniversalTime,
            .Owner = If(Not myExecProject Is Nothing, myExecProject.Owner, SSAPI.CurrentCognitoUser.Username),
            .LastModifiedBy = SSAPI.CurrentCognitoUser.Username,
            .StatusEnum = EnumProcessStatus.New_,
            .ExecutingInstance = If(DX.InitialGlobalExecutionParameters.ExecutorInfo, $"Local PC:{My.Computer.Name}")
            }
            ' The partition comes from the customer key when one is given, otherwise from the
            ' executing key. Only the new key is returned, not the object.
            Dim NewProcessKey As SSObjectKey = SSObjectKey.NewObjectKey(myProcess, If(Not CustomerSSObjectKey Is Nothing, CustomerSSObjectKey.Partition, ExecutingSSObjectKey.Partition))
            Return NewProcessKey
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to Load/Start Process", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        ' Reached only after a caught failure, so callers must handle a Nothing key.
        Return Nothing

    End Function
End Class
