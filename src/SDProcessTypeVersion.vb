' Stores one saved version of a DX script (a BL_Project) as a cloud object of type PTV. Each
' version sits in the partition of a parent SDProcessTypeM, whose
' DefaultProcessTypeVersionSSObjectKey marks the default version. SaveScriptToCloud serializes the
' project, compresses it to Base64, saves the version record and then uploads the script text to
' S3. GetDeCompressedJSONScript and LoadScript reverse that path and re-link the deserialized
' objects to their project. MakeThisVersionDefault and GetVersionType read and change the parent's
' default pointer, and GetPTVFromProcessExecutionObject walks from owning objects down to a
' concrete version key. Failures are reported as DXStatus messages and come back as Nothing or
' False.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports BririNia.DXCompression
Imports BririNia.DXJSON

Public Class SDProcessTypeVersion
    Inherits _SSObject
    Implements IExecutableSSObject
    Implements ISDWithParameters
    'Members
    Public Const ConstObjectType As String = "PTV"

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Reads the parent PTM synchronously from the partition part of this version's key. If it
        ' cannot be found, only the key name is shown.
        Dim PTM As SDProcessTypeM = MyObjectKey.PartitionAsObjectKey.ToSSObjectNonAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        If PTM Is Nothing Then
            Return MyObjectKey.KeyName
        Else
            ' Compares key strings, not objects. The version whose key string equals the parent's
            ' default key gets the "* " prefix, so with Name "Load" the default shows as "* Load
            ' (...)" and any other version as "Load (...)".
            Dim IsTheDefault As Boolean = PTM?.DefaultProcessTypeVersionSSObjectKey?.ToKeyString = MyObjectKey.ToKeyString
            Dim UseColour As Boolean = IsTheDefault
            ' Created is nullable, so versions without a creation date show LastModifiedAt
            ' instead.
            Return $"{If(UseColour, "* ", "")}{Name} ({AIDate(If(Created, LastModifiedAt))})"
        End If
    End Function
    '_______ Object Type Specific Properties
    Public Const ConstS3SizeCutoff As Integer = 3000 'Bytes, limit as per AWS_DYNAMODB attribute
    ''' <summary>
    ''' Holds the compressed Base64 script inline. When it is Nothing, GetDeCompressedJSONScript
    ''' fetches the script from S3 instead. SaveScriptToCloud always leaves it Nothing, so newly
    ''' saved versions keep their script in S3.
    ''' </summary>
    <JsonInclude>
    <Browsable(False)>
    <XmlIgnore>
    Public Property JSONScript As String

    <JsonInclude>
    <Browsable(False)>
    Public Property S3AttachmentLink As String

    ''' <summary>
    ''' Object name under which the compressed script is uploaded and downloaded for this version's
    ''' key; SaveScriptToCloud and GetDeCompressedJSONScript must use the same name.
    ''' </summary>
    Public Const ConstS3ScriptObjectName As String = "Script"

    ''' <summary>
    ''' Filled at save time from the script's connection parameters and user constants marked as
    ''' input, in that order.
    ''' </summary>
    <Browsable(False)>
    Public Property InputParamaters As New List(Of ParameterKeyPair) Implements ISDWithParameters.InputParamaters
    ''' <summary>
    ''' Filled at save time from the script's user constants marked as output.
    ''' </summary>
    <Browsable(False)>
    Public Property OutputParameters As New List(Of ParameterKeyPair) Implements IExecutableSSObject.OutputParameters

    <JsonInclude>
    <Category("General")>
    Public Overrides Property Name As String

    <Category("Process Type Version")>
    <DisplayName("Keep Internal Database on exit?")>
    <Description("For Data Migration Projects, keeping the Internal Database makes it easier to continue with the processes as all the temporary internal data is retained and is available the next time it is open.
For sensitive projects, it makes sense to discard all the temporary internal data to increase security even at the expense of potentially having to re-execute some steps.
As an alternative, the Internal Database and the DX Project can be saved into a secure DX Snapshot up to 1 Gigabyte of volume.Set this property to ""Ask"" if DX should ask every time when the Project is exiting")>
    <JsonIgnore>
    Public Property KeepDatabase As BL_Project.EnumProjectDB = BL_Project.EnumProjectDB.Ask

    ''' <summary>
    ''' Exposes the string Status as an enum. When Status does not parse, TryParse leaves v at the
    ''' enum's zero value and that is returned.
    ''' </summary>
    <Category("General")>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    <Browsable(True)>
    Public Property StatusEnum As EnumGenericStatus
        Get
            Dim v As EnumGenericStatus
            Dim parsed As Boolean
            parsed = System.Enum.TryParse(Status, v)
            Return v
        End Get
        Set(value As EnumGenericStatus)
            Status = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Set to the UTC time by SaveScriptToCloud; ToString falls back to LastModifiedAt when it is
    ''' Nothing.
    ''' </summary>
    Public Property Created As Date?
    '_______ Interfaces
    Public Overloads Function GetDefaultParameters() As List(Of ParameterKeyPair)
        ' Returns a new list, so callers can add or remove entries without changing
        ' InputParamaters. GetParameters gives the same content.
        Dim Result As New List(Of ParameterKeyPair)
        Result.AddRange(InputParamaters)
        Return Result
    End Function
    Public Overloads Function GetParameters() As List(Of ParameterKeyPair)
        Dim Result As New List(Of ParameterKeyPair)
        Result.AddRange(InputParamaters)
        Return Result
    End Function
    ''' <summary>
    ''' Re-links each deserialized item to its script and status owner before running its JSON
    ''' follow-up. A failing item is logged as a silent warning and the loop moves on, so one bad
    ''' object does not stop the whole script from loading.
    ''' </summary>
    Public Sub ResolveJSONkeys(DXLIst As List(Of _BL_GENERICITem_BaseClass), DXScript As BL_Project)
        For Each DXObject As _BL_GENERICITem_BaseClass In DXLIst
            DXObject.DXstatus.MyOwner = DXObject
            DXObject.MyScript = DXScript
            Try
                DXObject.SerializationFollowUp(BL_Project.EnumScenario.MatchObject, BL_Project.SerializationType.Json)
            Catch ex As Exception
                DXScript.DXstatus.Add(C_Message.Level.xWarning, $"Error loading DX Object: {DXObject.ObjectName} - {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End Try
        Next
    End Sub
    <Category("General")>
    <Browsable(True)>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property ScriptSaveInformation As String
        Get
            ' "S3" when the script is not held inline, otherwise the size of the inline Base64
            ' text.
            If JSONScript Is Nothing Then
                Return "S3"
            Else
                Return $"DDB: {AISize(JSONScript.Length)}"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Snapshot of a version used for comparison: its name, its parameter lists and the fully
    ''' loaded script. ToString shows the script's version key.
    ''' </summary>
    Public Class Comparable
        Public Property Name As String
        Public Property InputParameters As List(Of ParameterKeyPair)
        Public Property OutputParameters As List(Of ParameterKeyPair)
        Public Property Script As BL_Project

        Public Overrides Function ToString() As String
            Return Script.MyPTVSSKey.ToString()
        End Function
    End Class
    Public Overrides Async Function GetComparableObjectWithName() As Task(Of Object)
        ' Downloads and deserializes the whole script, so building a comparable costs a full
        ' LoadScript. If loading fails, Script is Nothing.
        Dim Script As BL_Project = Await LoadScript()
        Dim Result As New Comparable
        Result.Name = Name
        Result.Script = Script
        ' The lists are assigned, not copied, so the comparable shares this version's list
        ' instances.
        Result.InputParameters = InputParamaters
        Result.OutputParameters = OutputParameters
        Return Result
    End Function

    ''' <summary>
    ''' Points the parent PTM at the given version key. The PTM is read with
    ''' OverwriteLocalWithCloud, so the change is applied to the current cloud copy. Returns True
    ''' when the PTM save succeeds, either first time or after the user agrees to override. It
    ''' returns False for a Nothing key, a missing PTM, a cancelled or declined conflict prompt, or
    ''' any other save error.
    ''' </summary>
    Public Shared Async Function MakeThisVersionDefault(PTVSSObjectKey As SSObjectKey) As Task(Of Boolean)
        If PTVSSObjectKey Is Nothing Then Return False
        Dim PCT As SSObjectKey = PTVSSObjectKey.PartitionAsObjectKey
        Dim PTM As SDProcessTypeM = Await PCT.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
        If PTM Is Nothing Then Return False
        PTM.DefaultProcessTypeVersionSSObjectKey = PTVSSObjectKey
        Dim API_Status As SSAPI.EnumAPIStatus = Await PTM.MyObjectKey.Save(False)
        Select Case API_Status
            Case SSAPI.EnumAPIStatus.OK

            ' Save(False) reports this when the cloud copy changed since it was read. Only Yes
            ' leads to a second save, through the partition key with Save(True).
            Case SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged
                Dim Result = MessageBox.Show("While the current Version of this Script was being maintained, the Script was changed in the Cloud! Would you like to make this Version the default Version anyway?",
                                             "Script was changed in the Cloud",
                                             MessageBoxButtons.YesNoCancel,
                                             MessageBoxIcon.Question)
                Select Case Result
                    Case DialogResult.Cancel

                        Return False
                    Case DialogResult.No
                        Return False 'The Version will not be saved here
                    Case DialogResult.Yes
                        API_Status = Await PCT.Save(True)
                        Select Case API_Status
                            Case SSAPI.EnumAPIStatus.OK

                            Case Else
                                ' A failed second save is reported with forced interaction and the
                                ' default is not confirmed.
                                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to set this Version as a default: {API_Status}", C_Message.InteractionLevel.TechnicalForceInteraction)
                                Return False
                        End Select
                End Select
            Case Else
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to set this Version as a default: {API_Status}", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
        End Select
        Return True 'Indicates that the version can be used
    End Function

    ''' <summary>
    ''' SaveDefaultVersion and SaveNonDefaultVersion both create a new version key under the parent.
    ''' AutoSave reuses the autosave key derived from the script's current version key.
    ''' </summary>
    Public Enum SaveType
        SaveDefaultVersion
        SaveNonDefaultVersion
        AutoSave
    End Enum
    ''' <summary>
    ''' Returns the new version object, or Nothing when no parent can be found or a default or
    ''' non-default save fails. Autosave failures are logged silently and still return PTV.
    ''' </summary>
    Public Shared Async Function SaveScriptToCloud(DXScript As BL_Project, SaveType As SaveType, VersionTitle As String, Optional AddtoPTMKey As SSObjectKey = Nothing) As Task(Of SDProcessTypeVersion)
        Dim BackUpFileName As String
        Dim CurrentScriptSSKey As SSObjectKey
        Dim ScriptParentSSObjectKey As SSObjectKey
        Dim ScriptPTVSSObjectKey As SSObjectKey
        Dim PTV As SDProcessTypeVersion
        ' A script needs either its own version key or an explicit parent key to know where the
        ' new version belongs.
        If DXScript.MyPTVSSKey Is Nothing AndAlso AddtoPTMKey Is Nothing Then Return Nothing
        'Make Backup
        BackUpFileName = DXScript.BackUpFileName
        CurrentScriptSSKey = DXScript.MyPTVSSKey
        'Make a new Version
        If AddtoPTMKey Is Nothing AndAlso DXScript.MyPTVSSKey IsNot Nothing Then
            ScriptParentSSObjectKey = DXScript.MyPTVSSKey.PartitionAsObjectKey
        Else
            ScriptParentSSObjectKey = AddtoPTMKey
        End If
        If ScriptParentSSObjectKey Is Nothing Then Return Nothing
        ' VersionTitle falls back to the script's name when Nothing. JSONScript stays Nothing
        ' because the script text goes to S3 below.
        Dim NewPTV As New SDProcessTypeVersion With {
            .Name = If(VersionTitle, DXScript.ObjectName),
            .Created = Now.ToUniversalTime,
            .LastModifiedAt = Now.ToUniversalTime,
            .LastModifiedBy = SSAPI.CurrentCognitoUser.Username,
            .StatusEnum = EnumGenericStatus.Active,
            .InputParamaters = DXScript.ConnectionParameters.Where(Function(u) u.IsInput).Select(Function(x) SDParameterMetadata.GetParamaterKeyPairFromDXConstant(x)).Concat(DXScript.UserConstants.Where(Function(u) u.IsInput).Select(Function(x) SDParameterMetadata.GetParamaterKeyPairFromDXConstant(x))).ToList(),
            .OutputParameters = DXScript.UserConstants.Where(Function(u) u.IsOutput).Select(Function(x) SDParameterMetadata.GetParamaterKeyPairFromDXConstant(x)).ToList,
            .JSONScript = Nothing
        }
        PTV = NewPTV
        If SaveType = SDProcessTypeVersion.SaveType.AutoSave Then
            ' Autosave writes to the autosave key of the current version, so a script that was
            ' never saved as a version cannot be autosaved.
            If CurrentScriptSSKey Is Nothing Then Return Nothing
            ScriptPTVSSObjectKey = CurrentScriptSSKey.AsAutoSaveObjectKey
            ' Replaces the locally held object under the autosave key with the new PTV, so the
            ' save below writes this object.
            ScriptPTVSSObjectKey.OverrideLocalObject(PTV)
        Else
            ScriptPTVSSObjectKey = SSObjectKey.NewObjectKey(PTV, ScriptParentSSObjectKey.AsPartition)
        End If
        ' Set for both branches, so even the autosave key ends up in the parent's partition with
        ' the parent as ParentSSObjectKey.
        ScriptPTVSSObjectKey.Partition = ScriptParentSSObjectKey.AsPartition
        ScriptPTVSSObjectKey.ParentSSObjectKey = ScriptParentSSObjectKey.PartitionAsObjectKey
        PTV.MyObjectKey = ScriptPTVSSObjectKey
        ' The whole project is serialized and compressed once; both save branches upload the same
        ' string.
        Dim ScriptJSON As String = MSerialize(DXScript)
        Dim ScriptString As String = DXCompression.CompressIntoBase64String(ScriptJSON)
        Select Case SaveType
            Case SDProcessTypeVersion.SaveType.SaveDefaultVersion, SDProcessTypeVersion.SaveType.SaveNonDefaultVersion
                ' The script is pointed at the new version before the record is saved, and pointed
                ' back when the record save or the upload fails.
                DXScript.MyPTVSSKey = ScriptPTVSSObjectKey
                Select Case Await ScriptPTVSSObjectKey.Save(False)
                    Case SSAPI.EnumAPIStatus.OK
                    Case Else
                        DXScript.DXstatus.Add(C_Message.Level.xAbort, $"Unable to save Version {PTV} - {ScriptPTVSSObjectKey.LastAPIStatus}", C_Message.InteractionLevel.TechnicalForceInteraction)
                        DXScript.MyPTVSSKey = CurrentScriptSSKey
                        Return Nothing 'Abort
                End Select

                'Save the JSON Script String into S3
                Dim API_Status As SSAPI.EnumAPIStatus = Await SSAPI.UploadStringToS3(ScriptPTVSSObjectKey, ConstS3ScriptObjectName, ScriptString)
                Select Case API_Status
                    Case SSAPI.EnumAPIStatus.OK

                    Case Else
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to save Version (S3): {API_Status}", C_Message.InteractionLevel.TechnicalForceInteraction)
                        DXScript.MyPTVSSKey = CurrentScriptSSKey
                        Return Nothing
                End Select
                ' The default case goes through MakeThisVersionDefault, which saves the parent PTM
                ' itself. The non-default case saves the parent key directly, and its result is
                ' not checked.
                If SaveType = SDProcessTypeVersion.SaveType.SaveDefaultVersion Then
                    Await SDProcessTypeVersion.MakeThisVersionDefault(ScriptPTVSSObjectKey)
                Else
                    Select Case Await ScriptParentSSObjectKey.Save(False)
                        Case SSAPI.EnumAPIStatus.OK

                        Case Else
                    End Select
                End If
                ' Save markers are updated only on the default and non-default paths. An autosave
                ' records LastBackedUpAt instead.
                DXScript.LastSavedAt = Now.ToUniversalTime
                DXScript.ScriptLastSavedVersion = DX.ScriptWorker.DXVersion
                If File.Exists(BackUpFileName) Then File.Delete(BackUpFileName)
            Case SDProcessTypeVersion.SaveType.AutoSave
                ' Autosave never changes DXScript.MyPTVSSKey, so the script stays on its real
                ' version. Failures are silent and skip to the label, leaving LastBackedUpAt
                ' unchanged.
                Select Case Await ScriptPTVSSObjectKey.Save(False)
                    Case SSAPI.EnumAPIStatus.OK

                    Case Else
                        DXScript.DXstatus.Add(C_Message.Level.xWarning, $"Unable to autosave Version {PTV} - {ScriptPTVSSObjectKey.LastAPIStatus}", C_Message.InteractionLevel.TechnicalSilent)
                        GoTo ContinueFollowingAutoSave
                End Select
                'Save the JSON Script String into S3
                Dim API_Status As SSAPI.EnumAPIStatus = Await SSAPI.UploadStringToS3(ScriptPTVSSObjectKey, ConstS3ScriptObjectName, ScriptString)
                Select Case API_Status
                    Case SSAPI.EnumAPIStatus.OK

                    Case Else
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to autosave Version (S3): {API_Status}", C_Message.InteractionLevel.TechnicalSilent)
                        GoTo ContinueFollowingAutoSave
                End Select
                DXScript.LastBackedUpAt = Now.ToUniversalTime 'Just means it was back up locally and on the Cloud
ContinueFollowingAutoSave:
        End Select
        Return PTV 'Return a success result with the Object saved
    End Function
    Public Enum EnumScriptAssignmentType
        Dynamic
        Latest
        Specific
        Missing
    End Enum
    ''' <summary>
    ''' Classifies a script assignment key. A Nothing key is Missing. A key equal to its own
    ''' partition key is the PTM itself, so it is Dynamic and follows whatever default the PTM has.
    ''' Otherwise the key is a version: Latest when it is the PTM's current default, Specific
    ''' otherwise, and Missing when the PTM cannot be loaded.
    ''' </summary>
    Public Shared Async Function GetVersionType(PTMorV As SSObjectKey) As Task(Of EnumScriptAssignmentType)
        Dim IsProject As Boolean = True
        ' IsProject is always True here, so each test reduces to the condition on its right.
        If IsProject = (PTMorV Is Nothing) Then Return EnumScriptAssignmentType.Missing
        If IsProject = (PTMorV.PartitionAsObjectKey IsNot Nothing AndAlso PTMorV.PartitionAsObjectKey.Equals(PTMorV)) Then Return EnumScriptAssignmentType.Dynamic
        ' The PTM is read with OverwriteLocalWithCloud, so Latest versus Specific is judged
        ' against the cloud's current default.
        Dim PTM As SDProcessTypeM = Await PTMorV.PartitionAsObjectKey.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
        'Version <> Nothing
        If PTM Is Nothing Then Return EnumScriptAssignmentType.Missing
        Dim PTMReference As SSObjectKey = PTM.DefaultProcessTypeVersionSSObjectKey
        If PTMReference IsNot Nothing AndAlso PTMReference.Equals(PTMorV) Then
            Return EnumScriptAssignmentType.Latest
        Else
            Return EnumScriptAssignmentType.Specific
        End If
    End Function
    ''' <summary>
    ''' Returns the decompressed script JSON, or Nothing after an abort message when the S3 download
    ''' fails.
    ''' </summary>
    Public Async Function GetDeCompressedJSONScript() As Task(Of String)
        Dim Response As SSAPI.APIResponse
        If JSONScript Is Nothing Then
            Response = Await SSAPI.DownloadStringFromS3(MyObjectKey, ConstS3ScriptObjectName)
            If Response Is Nothing OrElse Response.APIStatus <> SSAPI.EnumAPIStatus.OK Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to load script from S3 for {MyObjectKey.ToKeyString} - Reason: {Response?.APIStatus}", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing
            End If
            ' A body starting with an XML declaration is treated as an S3 error reply rather than
            ' script data, and its text is shown in the message.
            If Response.ResponseString.StartsWith("<?xml") Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to load script from S3 for {MyObjectKey.ToKeyString} - Reason: {Response.ResponseString}", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing
            End If
            Return DecompressBase64String(Response.ResponseString).ToString
        Else
            Return DecompressBase64String(JSONScript)
        End If
    End Function
    ''' <summary>
    ''' Builds a live BL_Project from this version. The project becomes its own script and status
    ''' owner, and its MyPTVSSKey is set to this version's key, so a later SaveScriptToCloud files
    ''' new versions under this version's parent. Child objects are re-linked through
    ''' ResolveJSONkeys before the project's own follow-up runs.
    ''' </summary>
    Public Async Function LoadScript() As Task(Of BL_Project)
        Dim DXDeserializedObjectString As String = Await GetDeCompressedJSONScript()
        If DXDeserializedObjectString Is Nothing Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to load script for {MyObjectKey}", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If
        Dim DXDeserializedObject As BL_Project = MDeserialize(Of BL_Project)(DXDeserializedObjectString)
        DXDeserializedObject.DXstatus.MyOwner = DXDeserializedObject
        DXDeserializedObject.MyScript = DXDeserializedObject
        DXDeserializedObject.MyPTVSSKey = MyObjectKey
        DXDeserializedObject.LastLoadedAt = Now.ToUniversalTime
        DXDeserializedObject.LastSavedPath = "" 'New: Autosave protection: AUTOSAVE CANNOT OVERWRITE DEFAULT VERSION
        ResolveJSONkeys(DXDeserializedObject.DXObjects.Select(Function(x) x.Value).ToList, DXDeserializedObject)
        DXDeserializedObject.SerializationFollowUp(BL_Project.EnumScenario.MatchObject, BL_Project.SerializationType.Json)
        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"DX Project/ DX Script {DXDeserializedObject.ObjectName} has been loaded", C_Message.InteractionLevel.TechnicalSilent)
        Return DXDeserializedObject
    End Function
    ''' <summary>
    ''' Clones the PTM behind the source object under NewName and gives it a cloned version as
    ''' default. Returns the new PTM key, or Nothing when the source version or script cannot be
    ''' loaded or the new PTM cannot be saved.
    ''' </summary>
    Public Shared Async Function CreateNewExecutableSSObjectBasedOnSourceExecutableObject(TargetExecutionObjectKey As SSObjectKey, NewName As String, SourceExecutionObjectKey As SSObjectKey) As Task(Of SSObjectKey)
        Dim ExecutionObjectSSKey As SSObjectKey = Await GetPTVFromProcessExecutionObject(SourceExecutionObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        If ExecutionObjectSSKey Is Nothing Then Return Nothing
        Dim PTV As SDProcessTypeVersion = Await ExecutionObjectSSKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        Dim DXScript As BL_Project = Await PTV.LoadScript()
        If DXScript Is Nothing Then Return Nothing
        'Connect it to the new Project Object
        Select Case TargetExecutionObjectKey.ObjectType
            Case "PTM"

            Case ConstObjectType

            Case "ScheduledProcess"

            Case "Process"

        End Select
        ' Clone of the partition key gives a new PTM key. That PTM is then read with LocalOnly.
        Dim PTVNewExectable As SSObjectKey = Await ExecutionObjectSSKey.PartitionAsObjectKey.Clone(Nothing, NewName)
        Dim NewPTM As SDProcessTypeM = Await PTVNewExectable.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.LocalOnly)
        Dim NewPTV As SSObjectKey
        'Create a new copy of the PTV in the script
        If SourceExecutionObjectKey.ObjectType = ConstObjectType Then
            NewPTV = Await SourceExecutionObjectKey.Clone(PTVNewExectable.Partition, $"Cloned from {SourceExecutionObjectKey.KeyName}")
        Else
            Dim OriginalPTVkey As SSObjectKey = NewPTM.DefaultProcessTypeVersionSSObjectKey
            Dim PartitionString As String = PTVNewExectable.Partition
            Dim OriginalPTV As _SSObject = Await NewPTM.DefaultProcessTypeVersionSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
            NewPTV = Await OriginalPTVkey.Clone(PartitionString, $"Cloned from {OriginalPTV.Name}")
            OriginalPTVkey = Nothing
            PartitionString = Nothing
        End If
        'Set it as the default
        NewPTM.DefaultProcessTypeVersionSSObjectKey = NewPTV
        Select Case Await PTVNewExectable.Save(False)
            Case SSAPI.EnumAPIStatus.OK
                ' With SaveDefaultVersion, SaveScriptToCloud saves the loaded script as one more
                ' version under the new PTM. MakeThisVersionDefault then makes that version the
                ' default, replacing the clone set just above. The result of this call is not
                ' checked.
                Await SaveScriptToCloud(DXScript, SaveType.SaveDefaultVersion, $"Cloned from {SourceExecutionObjectKey.KeyName}", PTVNewExectable)
            Case Else
                Return Nothing

        End Select
        Return PTVNewExectable

    End Function
    ''' <summary>
    ''' Resolves any owning object to a version key. A Process gives its own version key. A Process
    ''' without one but with an executing object recurses on that object, reading it fresh from the
    ''' cloud. ScheduledProcess and CPT give their process type key, and PTM and PTV keys are used
    ''' as they are. A PTM result is replaced by its cloud default, so a Process pointing at PTM X
    ''' yields X's current default version.
    ''' </summary>
    Public Shared Async Function GetPTVFromProcessExecutionObject(OwnerSSkey As SSObjectKey, RetrievalMode As SSObjectKey.EnumRetrievalMode) As Task(Of SSObjectKey)
        Dim ScriptowningObject As SDCustomerProcess
        Dim ScriptOwningProcessType As CustomerProcessType
        Dim Scripted As SDProcessTypeM
        Dim ObjectType As SSObjectKey

        Try
            Dim ControlString As String = OwnerSSkey.ObjectType
            Select Case ControlString
                Case "Process"
                    ScriptowningObject = Await OwnerSSkey.ToSSObjectAsync(Of SDCustomerProcess)(RetrievalMode)
                    If ScriptowningObject Is Nothing Then
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Process does not exist: {OwnerSSkey}", C_Message.InteractionLevel.TechnicalForceInteraction)
                        Return Nothing
                    ElseIf ScriptowningObject.ProcessTypeVersionSSObjectKey Is Nothing AndAlso ScriptowningObject.ExecutingObjectSSObjectKey IsNot Nothing Then
                        ObjectType = Await GetPTVFromProcessExecutionObject(ScriptowningObject.ExecutingObjectSSObjectKey, SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
                    Else
                        ObjectType = ScriptowningObject.ProcessTypeVersionSSObjectKey
                    End If

                Case "ScheduledProcess"
                    Dim ScheduledProcess As ScheduledProcess = Await OwnerSSkey.ToSSObjectAsync(Of ScheduledProcess)(RetrievalMode)
                    ObjectType = ScheduledProcess.ProcessTypeSSObjectKey
                Case "CPT"
                    ScriptOwningProcessType = Await OwnerSSkey.ToSSObjectAsync(Of CustomerProcessType)(RetrievalMode)
                    ObjectType = ScriptOwningProcessType.ProcessTypeSSObjectKey
                Case "PTM", ConstObjectType
                    ObjectType = OwnerSSkey
                ' Any other object type has no script and yields Nothing without a message.
                Case Else
                    Return Nothing
            End Select
            If ObjectType Is Nothing Then Return Nothing
            If ObjectType.ObjectType = "PTM" Then
                Scripted = Await ObjectType.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
                Return Scripted.DefaultProcessTypeVersionSSObjectKey
            Else
                Return ObjectType
            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to get PTV from process owner {OwnerSSkey}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates an instance through Activator.CreateInstance, so DXType needs a public parameterless
    ''' constructor. The result is converted to _BL_GenericItem_Interface, which fails for types
    ''' that do not implement it.
    ''' </summary>
    Public Shared Function NewDXItem(DXType As Type) As _BL_GenericItem_Interface
        Dim Result As _BL_GenericItem_Interface = Activator.CreateInstance(DXType)
        Return Result
    End Function

    Public Overrides Sub FollowUpDeserialization()
        'Disabled, not required here
    End Sub
End Class
