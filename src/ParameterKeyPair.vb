Imports System.ComponentModel
Imports System.Security.AccessControl
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Microsoft.Graph.Models

Public Class ParameterKeyPair
    Inherits SDGenericObjectBase
    Implements IHasAttachment

    Public Function IsFile() As Boolean
        Select Case Me.ParameterMetadata?.ParameterType
            ' True for input and output files. False when metadata is Nothing.
            Case Is = BL_USERConstants.EnumInputType.File.ToString, BL_USERConstants.EnumInputType.OutputFile.ToString
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Overrides Function ToString() As String
        ' These literals must match the enum names that IsFile compares against.
        Select Case Me.ParameterMetadata?.ParameterType
            Case "File"
                If Me.ParameterMetadata Is Nothing Then
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")}{If(Me.ParameterMetadata?.Visibility, ":", "")}: {If(Me.Value, "<No file attached>")}"
                ElseIf Me.ParameterMetadata?.Visibility AndAlso Me.Value Is Nothing Then 'No File attached
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")}"
                ElseIf Me.ParameterMetadata?.Visibility AndAlso Me.Value IsNot Nothing Then 'Default File attached
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")} -> {Me.Value}"
                ElseIf Me.ParameterMetadata?.Visibility = False AndAlso Me.Value Is Nothing AndAlso Me.ParameterMetadata?.Required Then 'No file attached, required
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")} -> Warning! No default file is attached to required parameter"
                ElseIf Me.ParameterMetadata?.Visibility = False AndAlso Me.Value IsNot Nothing Then
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")} -> Default file attached: {Me.Value}"
                Else
                    Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")}"
                End If
            Case "OutputFile"
                ' Only a Process shows the attached file name; other owners show just the name.
                If Me.ParentSSObjectKey IsNot Nothing AndAlso Me.ParentSSObjectKey.ObjectType = "Process" Then
                    Return $"{Me.Name}:  {If(Me.Value, "<No file attached>")}"
                Else
                    Return $"{Me.Name}"
                End If
            Case Else
                ' Missing metadata drops the "*" and ":" marks. Example: Name "Rate", Required
                ' True, Visibility False, Value "5" gives "Rate*: 5".
                Return $"{Me.Name}{If(Me.ParameterMetadata?.Required, "*", "")}{If(Me.ParameterMetadata?.Visibility, ":", "")}: {Me.Value}"
        End Select
    End Function
    ''' <summary>
    ''' Builds a new list and never changes either input. Overriding entries come first, cloned. A
    ''' base entry with the same name keeps the overriding value but takes the base metadata.
    ''' Base-only entries are appended. Example: overriding [A=1], base [A=2 with metadata M, B=3]
    ''' gives [A=1 with M, B=3].
    ''' </summary>
    Public Shared Function MergeParameters(OverridingParameters As List(Of ParameterKeyPair), BaseParameters As List(Of ParameterKeyPair)) As List(Of ParameterKeyPair)
        Dim ReturnList As New List(Of ParameterKeyPair)

        If OverridingParameters IsNot Nothing Then ReturnList.AddRange(OverridingParameters.Select(Function(x) x.Clone).ToList)

        If BaseParameters IsNot Nothing Then
            For Each bp In BaseParameters
                ' The match is by Name only, so renaming a parameter stops it overriding the base
                ' one.
                Dim op = ReturnList.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Name = bp.Name)
                If op Is Nothing Then 'New one
                    ReturnList.Add(bp.Clone)
                Else 'Overriding one, so change just the metadata to the parent one
                    op.ParameterMetadata = bp.Clone.ParameterMetadata
                End If
            Next
        End If

        Return ReturnList
    End Function
    ''' <summary>
    ''' The clone has no ParentSSObjectKey, so its Dirty reports ERROROBJECTNOTFOUND until a parent
    ''' key is assigned, as GetMergedParameters does. Metadata is a new object, so later changes to
    ''' its ParentSSObjectKey do not reach the source.
    ''' </summary>
    Public Shadows Function Clone() As ParameterKeyPair
        Return New ParameterKeyPair With {.Name = Me.Name, .ParentSSObjectKey = Nothing, .Value = Me.Value,
            .ParameterMetadata = If(Me.ParameterMetadata Is Nothing, Nothing, New SDParameterMetadata With {.Caption = Me.ParameterMetadata.Caption,
            .Required = Me.ParameterMetadata.Required, .DefaultValue = Me.ParameterMetadata.DefaultValue, .Visibility = Me.ParameterMetadata.Visibility, .ParameterType = Me.ParameterMetadata.ParameterType,
            .AdditionalMetadata = Me.ParameterMetadata.AdditionalMetadata, .ParentSSObjectKey = Me.ParameterMetadata.ParentSSObjectKey})
        }
    End Function

    <Description("Note: If the parameter name is different from the Script parameters, they may not match correctly.")>
    <JsonInclude> <DisplayName("Parameter Name")>
    Public Property Name As String = "New"
    <JsonInclude> <DisplayName("Parameter Value")> <[ReadOnly](True)>
    Public Property Value As String = Nothing

    <JsonInclude> <[ReadOnly](True)> <DisplayName("Parameter Definition (if exists)")>
    Public Property ParameterMetadata As SDParameterMetadata


    <Browsable(False)> <JsonIgnore> <XmlIgnore>
    Public Overrides ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
        Get
            'Parameters are stored under the Rule/Process/Report/ etc, so the dirty status is determined by the key of that object. If the object is Dirty, all child objects are dirty for saving.
            'ERROR=2, Dirty=1, Saved=0
            Return If(Me.ParentSSObjectKey IsNot Nothing, Me.ParentSSObjectKey.Dirty, SSObjectKey.SSObjectDirtyStatus.ErrorStatus)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the key is Nothing, no process type version is found, or the object
    ''' type is not handled. Otherwise it returns a list, possibly empty.
    ''' </summary>
    Public Shared Async Function GetMergedParameters(ExecutingSSObjectKey As SSObjectKey, OutPutParameterMode As Boolean, Optional PTVOverride As SSObjectKey = Nothing) As Task(Of List(Of ParameterKeyPair))
        Dim ReturnList As New List(Of ParameterKeyPair)
        Dim AdditionalParameters As List(Of ParameterKeyPair) = Nothing

        If ExecutingSSObjectKey Is Nothing Then Return Nothing
        ' The If only awaits the lookup when no override is given.
        Dim PTVKey As SSObjectKey = If(PTVOverride, Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(ExecutingSSObjectKey, SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged))
        If PTVKey Is Nothing Then Return Nothing

        Select Case ExecutingSSObjectKey.ObjectType
            Case "ScheduledProcess"
                Dim ExecutingSSObject = Await ExecutingSSObjectKey.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                If ExecutingSSObject IsNot Nothing Then
                    ' Precedence is own parameters, then customer, then process type version.
                    ' Because the version merge runs last, its metadata replaces the customer's
                    ' for shared names.
                    AdditionalParameters = ExecutingSSObject.InputParamaters
                    'When getting input parameters for a process, we want the Customer parameters as well
                    ReturnList = ParameterKeyPair.MergeParameters(AdditionalParameters, (Await ExecutingSSObjectKey.PartitionAsObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged))?.InputParamaters)
                    AdditionalParameters = Nothing
                    Dim PTV = Await PTVKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                    If PTV IsNot Nothing Then ReturnList = ParameterKeyPair.MergeParameters(ReturnList, PTV.InputParamaters)
                End If
            Case "CPT"
                Dim ExecutingSSObject = Await ExecutingSSObjectKey.ToSSObjectAsync(Of CustomerProcessType)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                If ExecutingSSObject IsNot Nothing Then
                    ' Output parameters skip the customer level; only input parameters merge
                    ' customer values.
                    If OutPutParameterMode = False Then
                        AdditionalParameters = ExecutingSSObject.InputParamaters
                        'When getting input parameters for a process, we want the Customer parameters as well
                        ReturnList = ParameterKeyPair.MergeParameters(AdditionalParameters, (Await ExecutingSSObjectKey.PartitionAsObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged))?.InputParamaters)
                        AdditionalParameters = Nothing
                        Dim PTV = Await PTVKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                        If PTV IsNot Nothing Then ReturnList = ParameterKeyPair.MergeParameters(ReturnList, PTV.InputParamaters)
                    Else
                        ' This list is the loaded object's own list, not a clone, so the loop at
                        ' the end sets parent keys on those entries. The same applies in the
                        ' PTM/PTV case when no merge happens.
                        ReturnList = ExecutingSSObject.OutputParameters
                        Dim PTV = Await PTVKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                        If PTV IsNot Nothing Then ReturnList = ParameterKeyPair.MergeParameters(ReturnList, PTV.OutputParameters)
                    End If
                End If
            Case "PTM", "PTV"
                Dim ExecutingSSObject = Await PTVKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                If ExecutingSSObject IsNot Nothing Then
                    ReturnList = If(OutPutParameterMode, ExecutingSSObject.OutputParameters, ExecutingSSObject.InputParamaters)
                End If

            Case "Process" 'These don't have their own parameters
                'Get the assocated step object instead
                Dim ExecutingSSObject = Await ExecutingSSObjectKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                If ExecutingSSObject IsNot Nothing Then
                    If OutPutParameterMode Then
                        ' Process objects hold no output parameters, so the underlying executing
                        ' object is resolved recursively.
                        If ExecutingSSObject.ExecutingObjectSSObjectKey?.ToKeyString <> ExecutingSSObjectKey.ToKeyString() Then ReturnList = Await ParameterKeyPair.GetMergedParameters(ExecutingSSObject.ExecutingObjectSSObjectKey, OutPutParameterMode, PTVOverride)
                    Else
                        'Display the parameters from the underlying object (if any ...generally there are no parameters at the Process level and can be used to override the default Process object
                        If ExecutingSSObject.InputParamaters.Count > 0 Then ' If the underlying doesn't contain any parameters, we still want to be sure we retrun the parent parameters merged (if required) - for example for running the process as a Job (and have a Rule object as the only object)
                            ReturnList = ExecutingSSObject.InputParamaters
                        ElseIf ExecutingSSObject.ExecutingObjectSSObjectKey.ToKeyString = ExecutingSSObjectKey.ToKeyString() Then
                        Else 'If they are different, then we want to return the parameters from the underlying object, and don't override with the Process object

                            ' When the underlying key equals this Process key, the branch above
                            ' leaves the list empty instead of recursing on the same key.
                            ReturnList = Await ParameterKeyPair.GetMergedParameters(ExecutingSSObject.ExecutingObjectSSObjectKey, OutPutParameterMode, PTVOverride)
                        End If
                    End If

                End If
            Case Else
                Return Nothing
        End Select
        ' An empty list here means the object type was handled but yielded no parameters, unlike
        ' the Nothing returns above.
        If ReturnList Is Nothing Then Return New List(Of ParameterKeyPair)

        ' Parent keys are set on every entry so Dirty follows the executing object and attachments
        ' resolve against it.
        For Each r In ReturnList
            r.ParentSSObjectKey = ExecutingSSObjectKey
            If r.ParameterMetadata IsNot Nothing Then r.ParameterMetadata.ParentSSObjectKey = ExecutingSSObjectKey
        Next
        Return ReturnList
    End Function
#Region "IHasAttachment"
    Public Async Function DownloadAttachment(SSObjectkey As SSObjectKey, Optional TargetFilePath As String = Nothing) As Task(Of String) Implements IHasAttachment.DownloadAttachment
        If SSObjectkey Is Nothing Then Return Nothing 'Doesn't make sense to this in on a local object which is not saved
        ' The default path is the user's Downloads folder. Example: Name "Input", Value "a.csv"
        ' gives "Input_a.csv".
        TargetFilePath = If(TargetFilePath, System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads", $"{Me.Name}_{Me.Value}"))
        Dim APIStatus = Await SSAPI.DownloadFileFromS3(SSObjectkey, Me.Name, TargetFilePath, True)
        If APIStatus <> SSAPI.EnumAPIStatus.OK Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Unable To download Attachment For parameter {0}  ({1})", Me.Name, APIStatus), C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        Else
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, String.Format("File downloaded into the User Download folder {0}  ({1})", Me.Name, TargetFilePath), C_Message.InteractionLevel.TechnicalSilent)
            Return TargetFilePath
        End If

    End Function
    Public Async Function UploadAttachment(SSObjectKey As SSObjectKey, SourceFilePath As String) As Task(Of Boolean) Implements IHasAttachment.UploadAttachment
        ' Return Nothing in a Boolean function returns False.
        If SSObjectKey Is Nothing Then Return Nothing 'Doesn't make sense to this in on a local object which is not saved
        Dim APIStatus = Await SSAPI.UploadFileToS3(SSObjectKey.GetObjectKey(SSObjectKey, Nothing, Nothing), Me.Name, SourceFilePath, True)
        'Note: SSObjectKey contains the full process key, so we will add a reference just to the parameter name after the #. The SSKey to retrieve the original process will look before the first #.
        If APIStatus <> SSAPI.EnumAPIStatus.OK Then
            'Value keeps its previous reference
        ElseIf SSObjectKey.ObjectType = "Process" Then
            ' "#" is replaced because the key is split at "#". Example: "my#data.csv" becomes
            ' "my_data.csv".
            Me.Value = String.Format("{0}", System.IO.Path.GetFileName(SourceFilePath).Replace("#", "_"))
        Else
            ' Non-Process owners append the parameter name after "#". Example: file "my#data.csv",
            ' Name "P1" gives "my_data.csv#P1".
            Me.Value = String.Format("{0}#{1}", System.IO.Path.GetFileName(SourceFilePath).Replace("#", "_"), Me.Name.Replace("#", "_"))
        End If
        If APIStatus <> SSAPI.EnumAPIStatus.OK Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Unable to upload Attachment for parameter {0}  ({1})", Me.Name, APIStatus), C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Else
            Return True
        End If
    End Function

    Public Async Function DeleteAttachment(SSObjectKey As SSObjectKey, Optional ByVal SourceFilePath As String = Nothing) As Task(Of Boolean) Implements IHasAttachment.DeleteAttachment
        If SSObjectKey Is Nothing Then Return Nothing 'Doesn't make sense to this in on a local object which is not saved
        Dim APIStatus = Await SSAPI.DeleteDocumentFromS3(SSObjectKey.GetObjectKey(SSObjectKey, Nothing, Nothing), Me.Name)
        If APIStatus <> SSAPI.EnumAPIStatus.OK Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Unable to delete Attachment for parameter {0}  ({1})", Me.Name, APIStatus), C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Else
            ' Value is cleared only after a successful delete, so a failed delete keeps the
            ' reference.
            Me.Value = Nothing
            Return True
        End If

    End Function
#End Region

End Class
