' Describes one user parameter of a script: its key, default value, caption, required flag and
' input type, plus a cached run-time value. TransferParameterKeyPairToConstant supplies values by
' reading the matching pair of a customer process. It decrypts, normalizes check boxes or
' downloads files, and stores the result in _RunTimeValue. The default indexer later returns that
' cached value, or derives one through GetDefaultValue for defaulted and output types. After a
' run, TransferConstantToParameterKeyPair writes the cached value back and uploads output files.
' Required inputs must be cached before the indexer reads them, or the indexer throws.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class BL_USERConstants
    ''' <summary>
    ''' Kinds that IsInput, IsOutput, GetDefaultValue and GetRunTimeValue branch on; only OutputFile
    ''' counts as output, and ScripletDefaulted, None and NotUsed_DXStatement are neither input nor
    ''' output.
    ''' </summary>
    Enum EnumInputType
        Text = 10
        Number = 9
        DateTime = 8
        Selection = 11
        CheckBox = 12
        File = 20
        OutputFile = 25
        Directory = 21
        SSConnectionUID = 101
        SSCustomerUID = 100
        StaticFile = 27
        None = 0
        NotUsed_DXStatement = 1
        ScripletDefaulted = 5
        ConnectionString = 90
        DXPassword = 99
    End Enum

    <DisplayName("Name of User Parameter")>
    Public Property Key As String
    <DisplayName("Default Value of User Parameter")>
    Public Property Value As String
    <DisplayName("Caption for the User Parameter")>
    Public Property Caption As String
    <DisplayName("Required?")>
    Public Property Required As Boolean = True
    <JsonIgnore>
    <XmlIgnore>
    <Browsable(False)>
    Public Property ConnectionObject As _BLC_Connection_BaseClass

    <DisplayName("Type of User Input")>
    Public Property InputType As EnumInputType
    Dim LockObject As New Object
    Dim _Extraproperties As String
    <DisplayName("Parameter Extra Properties (Selection values for selection, etc)")>
    Public Property ExtraProperties As String
        Get
            ' A default is filled in once from the current InputType and kept afterwards, even if
            ' InputType later changes; types other than DateTime and Selection return Nothing
            ' until a value is set.
            If _Extraproperties IsNot Nothing Then Return _Extraproperties
            Select Case InputType
                Case EnumInputType.DateTime
                    _Extraproperties = "MM/dd/yyyy"
                Case EnumInputType.Selection
                    _Extraproperties = "<value1>, <value2>,<Value3>"
            End Select
            Return _Extraproperties
        End Get
        Set
            _Extraproperties = Value
        End Set
    End Property
    <DisplayName("Visibility on Web UI")>
    Public Property Visibility As Boolean

    ''' <summary>
    ''' Cache read by the indexer and IsMissing, and written by GetRunTimeValue and
    ''' TransferParameterKeyPairToConstant.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public _RunTimeValue As String = Nothing '''''need to reset this for every new run

    <XmlIgnore>
    <JsonIgnore>
    Default Public ReadOnly Property RunTimeValue(DXO As _BL_GENERICITem_BaseClass, Optional ForceEnter As Boolean = False) As String
        Get
            ' Output parameters bypass the cache, so each read recomputes the Outputfiles path;
            ' any other cached value, including an empty string, is returned as is.
            If _RunTimeValue IsNot Nothing And Not IsOutput Then Return _RunTimeValue ' Clear the runtimevalue to refetch
            ' Optional inputs return the unresolved default Value without filling the cache,
            ' unless ForceEnter asks for a real lookup.
            If IsInput And Not Required And Not ForceEnter Then Return Value
            If Not GetRunTimeValue(DXO) Then
                ' A failed lookup on an optional parameter falls through and returns whatever the
                ' cache holds, possibly Nothing.
                If Required Then
                    If DXO Is Nothing Then
                        ' The message prefers a non-blank Caption over Key and goes to the item's
                        ' status when an item is given, otherwise to the global script status.
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, String.Format("Required User Input '{0}' is missing", IIf(NZ(Caption, "").Trim <> "", Caption, Key)), C_Message.InteractionLevel.EndUser)
                    Else
                        DXO.DXstatus.Add(C_Message.Level.xAbort, String.Format("Required User Input '{0}' is missing", IIf(NZ(Caption, "").Trim <> "", Caption, Key)), C_Message.InteractionLevel.EndUser)
                    End If

                    Throw New DXMissingUserParameter("Required User Parameter missing for " & Key)
                End If
            End If
            Return _RunTimeValue
        End Get
    End Property
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property IsMissing As Boolean
        Get
            ' Optional parameters are never reported missing; required ones count as missing until
            ' the cache holds a value.
            If Required Then
                Return _RunTimeValue Is Nothing
            Else
                Return False
            End If
        End Get
    End Property
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property IsInput As Boolean
        Get
            Select Case InputType
                Case EnumInputType.OutputFile
                    Return False
                Case EnumInputType.ScripletDefaulted, EnumInputType.None, EnumInputType.NotUsed_DXStatement
                    Return False
                Case EnumInputType.SSConnectionUID
                    ' SSConnectionUID parameters count as input only when an attached connection
                    ' object reports itself as input.
                    If Me.ConnectionObject IsNot Nothing Then Return ConnectionObject.IsInput
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property IsOutput As Boolean
        Get
            ' Only OutputFile is an output; the first branch returns the same False as Case Else.
            Select Case InputType
                Case EnumInputType.ScripletDefaulted, EnumInputType.None, EnumInputType.NotUsed_DXStatement
                    Return False

                Case EnumInputType.OutputFile
                    Return True

                Case Else
                    Return False
            End Select

        End Get
    End Property

    Function GetDefaultValue(DXO As _BL_GENERICITem_BaseClass) As String
        Select Case InputType
            Case EnumInputType.None
                ' None returns Value without resolving placeholders.
                Return Value
            Case EnumInputType.OutputFile
                If DXO Is Nothing Then
                    Return Value
                Else
                    ' Keeps only the file name of the resolved value and places it under
                    ' Outputfiles; a value resolving to C:\tmp\out.csv becomes
                    ' FinalFilePath("Outputfiles\out.csv").
                    Dim MyParameterTocheck As String = System.IO.Path.GetFileName(DXO.DXCP(Value, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                    Return BLC_Folder.FinalFilePath($"Outputfiles\{MyParameterTocheck}")
                End If
            Case Else
                If DXO Is Nothing Then
                    ' Without an item, placeholders are resolved through the global script worker
                    ' instead.
                    Return DX.ScriptWorker.DXCP(Value, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)

                Else
                    Return DXO.DXCP(Value, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                End If
        End Select
    End Function
    Public Overrides Function ToString() As String
        Return Key
    End Function
    Private Function GetRunTimeValue(MYDXO As _BL_GENERICITem_BaseClass) As Boolean
        ' Defaulted, None and OutputFile parameters always succeed, taking their value from
        ' GetDefaultValue.
        Select Case InputType
            Case EnumInputType.ScripletDefaulted
                _RunTimeValue = GetDefaultValue(MYDXO)
                Return True
            Case EnumInputType.None
                _RunTimeValue = GetDefaultValue(MYDXO)
                Return True
            Case EnumInputType.OutputFile
                _RunTimeValue = GetDefaultValue(MYDXO)
                Return True
        End Select

        ' Non-input types succeed without changing the cache; input types report failure whether
        ' or not the run is in background, so their value must already have been cached by
        ' TransferParameterKeyPairToConstant.
        If Not IsInput Then Return True
        If DX.InitialGlobalExecutionParameters.Background Then Return False

        Return False ' Backgorund not specified, not in cache so cannot retreive

    End Function
    Public Function MyParameterKeyPair(MyProcess As SDCustomerProcess) As ParameterKeyPair
        ' Output parameters are looked up in the output list and all others in the input list,
        ' matching Name to Key with case-sensitive equality; null entries are skipped, and a null
        ' process or list yields Nothing.
        If IsOutput Then
            Return MyProcess?.OutputParameters?.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Name = Me.Key)
        Else
            Return MyProcess?.InputParamaters?.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Name = Me.Key)
        End If
    End Function
    Public Async Function TransferParameterKeyPairToConstant(MyProcess As SDCustomerProcess) As Task(Of Boolean)
        Dim MyInputParam = Me.MyParameterKeyPair(MyProcess)
        If MyInputParam Is Nothing Then Return False

        Dim MyValueIN As String
        ' Keys starting with ENCRYPTED in any case, and DXPassword types, are decrypted when they
        ' are inputs; for non-inputs, the value becomes the encrypted current cache instead.
        If Me.Key.ToUpper.StartsWith("ENCRYPTED") Or Me.InputType = EnumInputType.DXPassword Then
            If Me.IsInput Then
                MyValueIN = BL_DXSecurityAES.DecryptPassword(MyInputParam.Value, "DX", Nothing)
            Else
                MyValueIN = BL_DXSecurityAES.EncryptPassword(Me._RunTimeValue, "DX")
            End If
        Else
            MyValueIN = MyInputParam.Value
        End If

        Select Case InputType
            Case EnumInputType.OutputFile
                ' Output files start with an empty cache and a removed Outputfiles folder; delete
                ' errors, such as a missing folder, are ignored.
                _RunTimeValue = Nothing
                Try
                    System.IO.Directory.Delete(BLC_Folder.FinalFilePath("Outputfiles"), True)
                Catch
                End Try
            Case EnumInputType.CheckBox
                ' Compared as strings after trimming: "1" gives "X", while "0" or an empty string
                ' gives an empty string.
                If MyValueIN.Trim > "0" Then
                    Me._RunTimeValue = "X"
                Else
                    Me._RunTimeValue = ""

                End If

            Case EnumInputType.File ' Will write a file name with path.... copy the file and set the parameter to the file path in cache on the local system
                If MyValueIN Is Nothing Then
                    Me._RunTimeValue = Nothing
                    Return True
                End If

                ' An attachment reference starts with Org and has at least five '#'-separated
                ' parts. For example, "OrgA#B#C#D#data.csv" gives customer "OrgA#B", object key
                ' "OrgA#B#C#D" and file name data.csv, and that customer must equal the process
                ' partition.
                Dim MyValues = MyValueIN?.Split("#"c)
                Dim MyisAttachment = MyValues?.Length >= 5
                Dim MyIsOrg = MyValueIN?.StartsWith("Org")

                If MyisAttachment And MyIsOrg Then
                    Dim MyCustomer = String.Join("#", MyValues(0), MyValues(1))
                    Dim MyPrimId = String.Join("#", MyValues(0), MyValues(1), MyValues(2), MyValues(3))
                    ' This is an attachement parameter that has a key (Org) Print Account
                    ' Will download and set parameter to file location

                    If MyCustomer <> MyProcess.MyObjectKey.Partition Then
                        MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Customer mismatch not allowed for file parameter: {MyCustomer} vs {MyProcess.ExecutingObjectSSObjectKey.Partition}", C_Message.InteractionLevel.TechnicalSilent)
                        Me._RunTimeValue = Nothing
                        Return False
                    End If

                    ' The target path is rebuilt under InputFiles and rejected if the name leads
                    ' outside that folder, for example through ..\ segments.
                    Dim MyFileName As String = BLC_Folder.FinalFilePath($"InputFiles\{MyValues(4)}")
                    If Not IsPathInsideFolder(BLC_Folder.FinalFilePath("InputFiles"), MyFileName) Then
                        MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Invalid file name for parameter {Me.Key}", C_Message.InteractionLevel.TechnicalSilent)
                        Me._RunTimeValue = Nothing
                        Return False
                    End If
                    ' The cache is set before the download result is checked and is reset to
                    ' Nothing on failure, so a failed download leaves no path behind.
                    Dim MyFileAttachment = Await MyInputParam.DownloadAttachment(SSObjectKey.GetObjectKey(MyPrimId), MyFileName)
                    Me._RunTimeValue = MyFileName

                    If MyFileAttachment Is Nothing Then
                        MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Unable to download Attachment for parameter {Me.Key}  ({MyFileAttachment})", C_Message.InteractionLevel.TechnicalSilent)
                        Me._RunTimeValue = Nothing
                        Return False
                    End If
                    MyProcess.MyDXScriptStatus.Add(C_Message.Level.xInformation, $"Downloaded File Parameter for {Me.Key}  ({MyFileAttachment})", C_Message.InteractionLevel.TechnicalSilent)
                    ' Registers the downloaded copy for clean-up under the name Input plus Key.
                    MyProcess.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.ImportedFromScriptParameter, "Input" & Me.Key, MyFileName)


                Else
                    ' A plain value is taken as the name of a file attached to the process's own
                    ' object.
                    Dim MyFileName As String = BLC_Folder.FinalFilePath($"InputFiles\{MyValueIN}")
                    If Not IsPathInsideFolder(BLC_Folder.FinalFilePath("InputFiles"), MyFileName) Then
                        MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Invalid file name for parameter {Me.Key}", C_Message.InteractionLevel.TechnicalSilent)
                        Me._RunTimeValue = Nothing
                        Return False
                    End If
                    Dim MyFileAttachment = Await MyInputParam.DownloadAttachment(MyProcess.MyObjectKey, MyFileName)

                    Me._RunTimeValue = MyFileName

                    If MyFileAttachment Is Nothing Then
                        MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Unable to download Attachment for parameter {Me.Key}  ({MyFileAttachment})", C_Message.InteractionLevel.TechnicalSilent)
                        Me._RunTimeValue = Nothing
                        Return False
                    End If
                    MyProcess.MyDXScriptStatus.Add(C_Message.Level.xInformation, $"Downloaded File Parameter for {Me.Key}  ({MyFileAttachment})", C_Message.InteractionLevel.TechnicalSilent)
                    MyProcess.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.ImportedFromScriptParameter, "Input" & Me.Key, MyFileName)
                End If


            Case Else
                ' Every other type caches the value as received, or as decrypted or encrypted
                ' above.
                Me._RunTimeValue = MyValueIN
        End Select
        Return True

    End Function
    Public Async Function TransferConstantToParameterKeyPair(MyProcess As SDCustomerProcess) As Task(Of Boolean)
        Dim MyInputParam = Me.MyParameterKeyPair(MyProcess)
        If MyInputParam Is Nothing Then Return False
        ' False means nothing was written: either no matching pair exists or the cache was never
        ' filled.
        If Me._RunTimeValue Is Nothing Then Return False

        Dim MyValueOUT As String
        Select Case InputType
            Case EnumInputType.OutputFile
                ' Output files upload the file at the cached path to the process object instead of
                ' setting the pair's value.
                If Not Await MyInputParam.UploadAttachment(MyProcess.MyObjectKey, Me._RunTimeValue) Then
                    MyProcess.MyDXScriptStatus.Add(C_Message.Level.xError, $"Unable to upload Attachment for parameter {Me.Key}", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If
                MyProcess.MyDXScriptStatus.Add(C_Message.Level.xInformation, $"Uploaded Attachment for parameter {Me.Key} from file {Me._RunTimeValue} ", C_Message.InteractionLevel.TechnicalSilent)
            Case Else
                MyValueOUT = Me._RunTimeValue
                MyInputParam.Value = MyValueOUT
        End Select
        Return True

    End Function
    Private Shared Function IsPathInsideFolder(MyFolder As String, MyPath As String) As Boolean
        Dim MyRoot As String = System.IO.Path.GetFullPath(MyFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Return System.IO.Path.GetFullPath(MyPath).StartsWith(MyRoot, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
