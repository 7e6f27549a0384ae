' Holds the application's settings and the load and save paths for scripts (BL_Project). Each
' settings-backed property reads and writes My.Settings and saves on every set, and the cloud and
' login settings also log the SSAPI session off. The constructor uses reflection to fill the lists
' of table, connection and step types and the shared TypeRepository. A script is obtained from
' execution parameters, from a cloud process object or from a local file; projects are written as
' DXXML text, which can be enciphered. The two Forbidden methods take the project's internal
' database offline to zip its files into a copy, or to unzip and attach such a copy.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Path
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization


Public Class CScriptWorker
    Inherits ILoggableObject
    ''' <summary>
    ''' LoadDXScriptFromFileAsync compares these constants with the file's extension after dots are
    ''' trimmed and the text is lowercased. Any other extension, the snapshot one included, is
    ''' loaded as a template.
    ''' </summary>
    Public Const FileExtension_Project = "dxp"
    Public Const FileExtension_Template = "dxt"
    Public Const FileExtension_SnapShot = "dxs"
    Public Const FileExtension_Backup = "dxb"
    Public Const FileExtension_TemporaryBackup = "dxb~"


    ''' <summary>
    ''' Receives the messages from every method here. It is hidden from the property grid and from
    ''' both serializers.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Property DXStatus As C_DXSTATUS_Application


    <Browsable(True)>
    <DisplayName("Version")>
    <Category("SmartData Application")>
    <Description("Version of the current SmartData Application")>
    Public ReadOnly Property DXVersion As String
        Get
            ' Splitting on "_" means that only the text between the first and second underscore
            ' counts as the version, so a folder named "DX_2.1.0_x64" gives "2.1.0". A path with
            ' no underscore falls through to the checks below.
            Dim VersionString = DXExecutableApplicationPath.Split("_"c)
            If VersionString.Length > 1 Then
                Return VersionString(1)
            ElseIf VersionString(0).ToLower.Contains("source\repos\smartdata") Then
                If SSAPI.CurrentCognitoUser.Username = "lead.developer@devteam.example" Then
                    Return "PreRelease"
                Else
                    Return "9999.9999.9999"
                End If
            Else
                ' Any other path with no underscore is reported as its own first 40 characters.
                Return Left(VersionString(0), 40)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like every settings-backed setter in this class, the setter writes straight to My.Settings
    ''' and calls Save, so a change survives a restart without any further step.
    ''' </summary>
    <DisplayName("Local SQL Server Instance Name")>
    <Browsable(True)>
    <Category("Internal SQL Server")>
    <Description("Name of the local sql server. This will be inserted into the SQL server connection string as long as the <DX_LOCAL> place holder is present")>
    Public Property SQLInstanceName As String
        Get
            Return My.Settings.SQLInstanceName
        End Get
        Set(value As String)
            My.Settings.SQLInstanceName = value
            My.Settings.Save()
        End Set
    End Property

    <DisplayName("Local SQL Server Version")>
    <Browsable(True)>
    <Category("Internal SQL Server")>
    <Description("If the ConnectionString property starts with (localdb), DX will use this Version number to create its own Internal Instance Version. Make sure that this version of SQLLocalDB is installed locally!")>
    Public Property DBInstanceVersion As String
        Get
            Return My.Settings.InternalInstanceVersion
        End Get
        Set(value As String)
            My.Settings.InternalInstanceVersion = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("SQL Server Instance Connectionstring")>
    <Category("Internal SQL Server")>
    <Description("Internal Server Connection to the SQL Server Instance. If the ConnectionString property starts with (localdb), DX will use SQLLocalDB as its Internal Instance. (For Local SQL instances, use DX_LOCAL, or <DX_LOCAL> for the name of the instance)")>
    Public Property InternalDBConn As String
        Get
            Return My.Settings.InternalDBConn
        End Get
        Set(value As String)
            My.Settings.InternalDBConn = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' The grid shows this as read-only, but code can still set it. The setter logs the SSAPI
    ''' session off before it stores the new address, so no session stays open under the old
    ''' registration.
    ''' </summary>
    <Browsable(True)>
    <[ReadOnly](True)>
    <DisplayName("Registered Email")>
    <Category("Authentication")>
    <Description("This email address serves as the registered user for licensing purposes")>
    Public Property RegisteredEmail As String
        Get
            Return My.Settings.RegisteredEmail
        End Get
        Set(value As String)
            SSAPI.LogOff()
            My.Settings.RegisteredEmail = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("SmartData Internet Access Inventory")>
    <Category("Cloud Settings")>
    <Description("For whitelisting addresses to avoid being blocked by firewall rules")>
    Public ReadOnly Property API_IPAddresses As String
        Get
            Dim Result As New List(Of String)
            ' Resolves the addresses through DNS on every read. It fails if APIAddress is not an
            ' absolute URI; a host that cannot be resolved shows the resolver's error instead.
            Try
                ' A new Uri is built from APIAddress for the lookup and again for the label, so
                ' the host part must parse both times.
                Dim myListOfAPIs = New List(Of System.Net.IPAddress)(System.Net.Dns.GetHostAddresses(New Uri(APIAddress).Host))
                Result.Add(New Uri(APIAddress).Host & ": ")
                For Each IP In myListOfAPIs
                    ' Each address is added as its own entry, and joining a single element gives
                    ' the address's string form.
                    Result.Add(String.Join(", ", IP))
                Next
                ' This entry labels the fixed S3 endpoint, whose resolved addresses follow it.
                Result.Add("s3.us-east-2.amazonaws.com: ")
                myListOfAPIs = myListOfAPIs.Union(New List(Of System.Net.IPAddress)(System.Net.Dns.GetHostAddresses("s3.us-east-2.amazonaws.com"))).ToList
                For Each IP In myListOfAPIs
                    Result.Add(String.Join(", ", IP))
                Next
            Catch ex As System.Net.Sockets.SocketException
                Result.Add(ex.Message)
            End Try
            ' The entries are joined with " | ", so each host label and its addresses appear as
            ' neighbouring entries in a single line for the grid.
            Return String.Join(" | ", Result)
        End Get
    End Property

    <Browsable(True)>
    <DisplayName("API Gateway Address")>
    <Category("Cloud Settings")>
    <Description("SmartData API")>
    Public Property APIAddress As String
        Get
            Return My.Settings.SmartSuiteAPI
        End Get
        Set(value As String)
            My.Settings.SmartSuiteAPI = value
            My.Settings.Save()
            ' Here the session is logged off after the new address is saved. RegisteredEmail logs
            ' off before it saves.
            SSAPI.LogOff()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Cognito User Pool")>
    <Category("Cloud Settings")>
    <Description("UserPool Id")>
    Public Property UserPoolId As String
        Get
            Return My.Settings.CognitoUserPool
        End Get
        Set(value As String)
            My.Settings.CognitoUserPool = value
            My.Settings.Save()
            SSAPI.LogOff()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Cognito Identity Pool")>
    <Category("Cloud Settings")>
    <Description("Cognito Identity Pool")>
    Public Property CognitoIdentityPool As String
        Get
            Return My.Settings.CognitoIdentityPool
        End Get
        Set(value As String)
            My.Settings.CognitoIdentityPool = value
            My.Settings.Save()
            SSAPI.LogOff()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Cognito Application Id")>
    <Category("Cloud Settings")>
    <Description("Cognito Application Id")>
    Public Property ApplicationId As String
        Get
            Return My.Settings.CognitoAppId
        End Get
        Set(value As String)
            My.Settings.CognitoAppId = value
            My.Settings.Save()
            SSAPI.LogOff()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("EC2 Certificate")>
    <Category("Authentication")>
    <Description("Certificate")>
    Public Property EC2Certificate As String
        Get
            Return My.Settings.EC2certificate
        End Get
        Set(value As String)
            My.Settings.EC2certificate = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Number of Preview records")>
    <Category("Performance")>
    <Description("Number of records shown when previewing translations")>
    Public Property PreviewRecords As Integer
        Get
            Return My.Settings.PreviewRecords
        End Get
        Set(value As Integer)
            My.Settings.PreviewRecords = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("SQL Timeout in Seconds")>
    <Category("Performance")>
    <Description("How many seconds should SmartData wait until it terminates a long running Translation or other SQL related process")>
    Public Property SQLTImeOutInSeconds As Integer
        Get
            Return My.Settings.SQLTimeOutInSeconds
        End Get
        Set(value As Integer)
            My.Settings.SQLTimeOutInSeconds = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Connection Timeout in Seconds (Change Requires Restart)")>
    <Category("Performance")>
    <Description("How many seconds should SmartData wait until it terminates a long running import or export using a Connection")>
    Public Property ConnectionTimeOutInSeconds As Integer
        Get
            Return My.Settings.ConnectionTimeOutInSeconds
        End Get
        Set(value As Integer)
            My.Settings.ConnectionTimeOutInSeconds = value
            My.Settings.Save()
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Internet Timeout in Seconds (Change Requires Restart)")>
    <Category("Performance")>
    <Description("How many seconds should SmartData wait until it terminates a connection to the Cloud")>
    Public Property CloudTimeOutInSeconds As Integer
        Get
            Return My.Settings.CloudTimeOutInSeconds
        End Get
        Set(value As Integer)
            My.Settings.CloudTimeOutInSeconds = value
            My.Settings.Save()
        End Set
    End Property


    ''' <summary>
    ''' The constructor fills these type lists by reflection. They are hidden from the grid and from
    ''' serialization because they hold runtime Type objects.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Property ListOfNewSourceTableTypes As List(Of Type)

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Property ListOfNewTargetTableTypes As List(Of Type)

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Property ListOfNewSteps As List(Of Type)

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Property ListOfNewConnectionTypes As List(Of Type)

    ''' <summary>
    ''' Shared, so there is one log for the whole process, whatever number of workers is created.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Shared Property Log As C_DXLog = New C_DXLog
    ''' <summary>
    ''' The same constant goes to CreateZip in ForbiddenSaveDatabaseAs and to UnZip in
    ''' ForbiddenReAttachDatabase, so changing it stops copies made earlier from being reopened.
    ''' </summary>
    Public Const RepositoryName = "DX"


    <Browsable(True)>
    <JsonIgnore>
    <XmlIgnore>
    <[ReadOnly](True)>
    <DisplayName("Executing User Context")>
    <Category("SmartData Application")>
    <Description("This is the current user context within the operating system")>
    Public ReadOnly Property DXUserContext As String
        Get
            ' Shows the operating-system user that C_DXLog reports, not the cloud user.
            Return C_DXLog.WindowsUser
        End Get
    End Property


    ''' <summary>
    ''' Type discovery runs inside a Try, so a reflection failure leaves a worker with a usable
    ''' DXStatus and whatever lists were filled before the failure.
    ''' </summary>
    Public Sub New()

        ' DXStatus is created before the Try so that it exists even when discovery fails part-way.
        DXStatus = New C_DXSTATUS_Application()
        Try
            Dim currentDirName = TorvaVioMainDirectory

            DXStatus.MyOwner = Nothing
            ' Source and target types come from the same "BLT" search, one with "Import" and one
            ' with "Export".
            ListOfNewSourceTableTypes = FindClassesByNameAndMethod("BLT", "Import")
            ListOfNewTargetTableTypes = FindClassesByNameAndMethod("BLT", "Export")
            ' BLTI_SQLLocalDB is appended by hand, so it is always offered as a target.
            ListOfNewTargetTableTypes.Add(GetType(BLTI_SQLLocalDB))

            ListOfNewConnectionTypes = FindClassesByNameAndMethod("BLC", "Connect")
            ListOfNewSteps = FindClassesImplementedInterface(Of _BLS_StepType_Interface)()
            ' Each ISSObject type is registered under the value of its ConstObjectType constant,
            ' which lets a type be found from an object-type string.
            For Each myType In FindClassesImplementedInterface(Of ISSObject)
                Dim ObjectType = myType.GetField("ConstObjectType")
                ' GetField returns Nothing when the type declares no public ConstObjectType, and
                ' such types are skipped rather than registered under an empty key.
                If ObjectType Is Nothing OrElse ObjectType.GetRawConstantValue Is Nothing Then Continue For
                Dim Myobject = ObjectType.GetRawConstantValue.ToString
                ' Dictionary.Add throws on a repeated key. Two types with the same constant, or a
                ' second worker adding to the shared repository, therefore end the loop in the
                ' Catch below.
                TypeRepository.Add(Myobject, myType)

            Next

        Catch ex As Exception
            ' Startup failures go to the system event log rather than to DXStatus.
            C_DXLog.AddtoEventLog("DX Worker could not be initialized: " & ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Shared across all instances and filled only by the constructor's reflection loop.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Shared ReadOnly TypeRepository As New Dictionary(Of String, Type)


    ''' <summary>
    ''' Nothing means that no process folder has been chosen yet. The getter creates one on demand.
    ''' </summary>
    Private Shared _ScriptWorkerCurrentDirectory As String

    <Browsable(True)>
    <[ReadOnly](True)>
    <DisplayName("Current Process Directory")>
    <Category("SmartData")>
    <Description("This is the main root folder SmartData is currently using")>
    Public Shared Property ScriptWorkerCurrentDirectory As String
        Get
            ' The first read creates TorvaVioMainDirectory\Processes\<new GUID> and caches it, and
            ' later reads return that folder. After the value is set to Nothing, the next read
            ' makes a new GUID folder.
            If _ScriptWorkerCurrentDirectory IsNot Nothing Then
                Return _ScriptWorkerCurrentDirectory
            Else
                _ScriptWorkerCurrentDirectory = Combine(TorvaVioMainDirectory, "Processes", Guid.NewGuid.ToString)
                If Not Directory.Exists(_ScriptWorkerCurrentDirectory) Then Directory.CreateDirectory(_ScriptWorkerCurrentDirectory)
                Return _ScriptWorkerCurrentDirectory
            End If
        End Get
        Set(value As String)
            ' Select Case True runs the first case that holds. Nothing and background mode both
            ' clear the cache, and so does a folder that does not exist, which also raises a
            ' warning. Only an existing folder is kept.
            Select Case True
                Case value Is Nothing
                    _ScriptWorkerCurrentDirectory = Nothing
                Case InitialGlobalExecutionParameters.Background
                    _ScriptWorkerCurrentDirectory = Nothing
                Case IO.Directory.Exists(value)
                    _ScriptWorkerCurrentDirectory = value
                Case Else
                    ' A shared setter has no instance, so the warning goes through the
                    ' ScriptWorker instance's DXStatus.
                    ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Working Directory cannot be found, Main directory has been reset", C_Message.InteractionLevel.TechnicalForceInteraction)
                    _ScriptWorkerCurrentDirectory = Nothing
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns True only after a DXXML file has been written. A cancelled dialog, an unsupported
    ''' file type, the JSON branch or any failure returns False.
    ''' </summary>
    Public Function SaveScriptLocally(CurrentProject As BL_Project, ActualFileType As DXFileTypeOption, AskNewPath As Boolean) As Boolean
        Dim SourcePath As String = Nothing
        Dim BackUpPath As String = Nothing
        Dim myFileName As String = Nothing
        Try
            Dim ActualSaveTime As Date?
            Select Case ActualFileType
                Case DXFileTypeOption.Template, DXFileTypeOption.Backup
                    ' Characters that are not allowed in file names are removed by splitting on
                    ' them and joining with "_", so the ObjectName "Sales/Q1" becomes
                    ' "Sales_Q1.dxt".
                    SourcePath = String.Join("_", CurrentProject.ObjectName.Split(GetInvalidFileNameChars)) & "." & FileExtension_Template
                    ' Or evaluates both sides. The dialog appears when a new path is asked for or
                    ' when the project has no saved path yet.
                    If AskNewPath Or NZ(CurrentProject.LastSavedPath, "") = "" Then
                        myFileName = SaveFileName("Save DX Script", "DX Script files (*.dxt)|*.dxt|All files (*.*)|*.*", SourcePath)
                        If NZ(myFileName, "").Trim = "" Then Return False
                        BackUpPath = myFileName
                    Else
                        ' Without a dialog the file goes into the folder of the last saved path,
                        ' but under a name rebuilt from the current ObjectName. With LastSavedPath
                        ' "D:\X\Old.dxt" and ObjectName "New", the file is D:\X\New.dxt.
                        BackUpPath = CurrentProject.LastSavedPath
                        myFileName = Combine(GetDirectoryName(BackUpPath), SourcePath)
                    End If

                Case DXFileTypeOption.TemporaryBackup
                    ' Autosave writes to the project's own BackUpFileName and never asks the user.
                    myFileName = CurrentProject.BackUpFileName
            End Select


            ' Options other than Template, Backup and TemporaryBackup leave the name empty and end
            ' here.
            If NZ(myFileName, "") = "" Then Return False
            ' A ".json" name chosen in the dialog writes MSerialize output instead of DXXML. The
            ' method returns False whether or not that write succeeded, and none of the LastSaved
            ' fields are updated.
            If myFileName.EndsWith(".json") Then
                Dim jsonstring = MSerialize(CurrentProject)
                Try
                    File.WriteAllText(myFileName, jsonstring)
                Catch ex As Exception
                    DXStatus.Add(C_Message.Level.xError, "Unable to save json string to file", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                End Try
                Return False
            End If

            ' The previous timestamp is kept so that a failed write can restore LastSavedAt.
            ActualSaveTime = CurrentProject.LastSavedAt
            Try
                Select Case ActualFileType
                    Case DXFileTypeOption.Template, DXFileTypeOption.Backup
                        CurrentProject.LastSavedPath = myFileName
                        CurrentProject.LastSavedAt = Now.ToUniversalTime
                        CurrentProject.LastSavedBy = SSAPI.CurrentCognitoUser.Username
                        CurrentProject.ScriptLastSavedVersion = ScriptWorker.DXVersion

                        ' The field is emptied before serializing, and the call below passes an
                        ' empty password, so templates and backups are written as plain XML.
                        CurrentProject.SEC___DXJelszo = ""
                        SerializeProject_to_File(CurrentProject, myFileName, "")
                    Case DXFileTypeOption.TemporaryBackup
                        ' Temporary backups do not change the LastSaved fields, so an autosave
                        ' never marks the project as saved.
                        SerializeProject_to_File(CurrentProject, myFileName, "")
                End Select
            Catch ex As Exception
                CurrentProject.LastSavedAt = ActualSaveTime
                ' A failed autosave is logged silently, while a failed user save forces
                ' interaction.
                DXStatus.Add(C_Message.Level.xAbort, "Unable to save file ", ex.ToString, If(ActualFileType = DXFileTypeOption.TemporaryBackup, C_Message.InteractionLevel.TechnicalSilent, C_Message.InteractionLevel.TechnicalForceInteraction))
                Return False
            End Try
            Select Case ActualFileType
                Case DXFileTypeOption.Template, DXFileTypeOption.Backup
                    DXStatus.Add(C_Message.Level.xInformation, "Project/Script " & CurrentProject.ObjectName & " has been saved to " & myFileName, C_Message.InteractionLevel.TechnicalSilent)

                Case DXFileTypeOption.TemporaryBackup
                Case Else
                    DXStatus.Add(C_Message.Level.xWarning, "Unexpected Save of Script " & CurrentProject.ObjectName & " into " & myFileName, C_Message.InteractionLevel.TechnicalForceInteraction)

            End Select

            Return True
        Catch ex As Exception
            DXStatus.Add(C_Message.Level.xWarning, "Unable to save file ", ex.ToString, IIf(ActualFileType = DXFileTypeOption.TemporaryBackup, C_Message.InteractionLevel.TechnicalSilent, C_Message.InteractionLevel.TechnicalForceInteraction))
        Finally
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Resolves FT against VScriptWorker.MyScript when a script is loaded, and against no script
    ''' otherwise. A missing language falls back to DXStatement.DefaultLanguage.
    ''' </summary>
    Public Function DXCP(FT As String, Optional ResolutionDepth As DXStatement.ResolutionDepth = DXStatement.ResolutionDepth.DXStatementsOnly, Optional MyLanguage As DXLanguageBase = Nothing) As String
        If MyLanguage Is Nothing Then MyLanguage = DXStatement.DefaultLanguage

        If VScriptWorker.MyScript IsNot Nothing Then
            Return ResolveScript(VScriptWorker.MyScript, FT, ResolutionDepth, MyLanguage)
        Else
            Return ResolveScript(Nothing, FT, ResolutionDepth, MyLanguage)
        End If
    End Function

    ''' <summary>
    ''' NewTemplate is the option LoadDXScriptFromFileAsync uses when no file name is given. The
    ''' other options are chosen from file extensions or by the caller of SaveScriptLocally.
    ''' </summary>
    Public Enum DXFileTypeOption
        NewTemplate
        Project
        Template
        Backup
        TemporaryBackup
        Any
        Cloud
    End Enum
    ''' <summary>
    ''' There are three routes. With an executing key, the script comes from the local file for a
    ''' "Process" or from the cloud otherwise. With only a local file, a new process is created and
    ''' the file is loaded. With neither, an empty registered project is returned.
    ''' </summary>
    Public Async Function GetScriptFromExecutionParametersAsync(EP As ExecutionParameters) As Task(Of BL_Project)
        Dim MyExecutingSSObjectKey As SSObjectKey
        Dim MyProject As BL_Project
        Dim myScriptStatus As SSObjectKey
        Dim mycustomerSSObjectKey As SSObjectKey
        Dim SavedEx As Exception
        Try
            If EP.ExecutingSSObjectKeyString Is Nothing Then GoTo NoExecutingObject
            MyExecutingSSObjectKey = SSObjectKey.GetObjectKey(EP.ExecutingSSObjectKeyString)
            ' The local file is used only when the executing key's type is "Process". With any
            ' other type the cloud object is loaded even if LocalScript is set.
            If EP.LocalScript IsNot Nothing AndAlso MyExecutingSSObjectKey.ObjectType = "Process" Then
                MyProject = Await ScriptWorker.LoadDXScriptFromFileAsync(EP.LocalScript)
                If MyProject IsNot Nothing Then
                    Await MyProject.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(MyExecutingSSObjectKey)
                    MyProject.LastLoadedAt = Now.ToUniversalTime
                End If
            Else
                MyProject = Await GetScriptFromCloudObjectAsync(SSObjectKey.GetObjectKey(MyExecutingSSObjectKey, Nothing, Nothing), SSObjectKey.GetObjectKey(EP.CustomerSSObjectKeyString))
            End If
            If MyProject Is Nothing Then
                DXStatus.Add(C_Message.Level.xExit, "Unable to retrieve Script from ExecutingSSObject (or Local Script)", "", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing
            End If
            ' Jumps past the no-key branches to the emergency-backup check at Returns.
            GoTo Returns
NoExecutingObject:
            If EP.LocalScript IsNot Nothing AndAlso EP.LocalScript <> "" Then
                ' The customer key is passed as both arguments to CreateProcess. The returned key
                ' becomes the script status of the loaded file.
                myScriptStatus = Await SDCustomerProcess.CreateProcess(SSObjectKey.GetObjectKey(EP.CustomerSSObjectKeyString), SSObjectKey.GetObjectKey(EP.CustomerSSObjectKeyString))
                MyProject = Await ScriptWorker.LoadDXScriptFromFileAsync(EP.LocalScript)
                If MyProject Is Nothing Then
                    DXStatus.Add(C_Message.Level.xExit, "Unable to retrieve Script from Local Script", "", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Return Nothing
                End If
                Await MyProject.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(myScriptStatus)
                MyProject.LastLoadedAt = Now.ToUniversalTime
            Else
                ' With no executing key and no local file, a blank project is created for a new
                ' customer process.
                mycustomerSSObjectKey = Await SDCustomerProcess.CreateProcess(SSObjectKey.GetObjectKey(EP.CustomerSSObjectKeyString), SSObjectKey.GetObjectKey(EP.CustomerSSObjectKeyString))

                MyProject = New BL_Project
                MyProject.DXstatus = New C_DXSTATUS_Project()
                ' The status object must point back at its project, as it does after a load from
                ' file.
                MyProject.DXstatus.MyOwner = MyProject
                MyProject.AddToRegistry(MyProject, BL_Project.EnumScenario.MatchObject)
                Await MyProject.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(mycustomerSSObjectKey)
                MyProject.LastLoadedAt = Now.ToUniversalTime
                ' This project is returned at once and so skips the emergency-backup check below.
                Return MyProject
            End If
Returns:
            ' Background runs never copy the leftover backup or warn about it.
            If EP.Background Then Return MyProject
            If IO.File.Exists(MyProject.BackUpFileName) Then
                ' A temporary backup left on disk is copied, overwriting any earlier copy. For
                ' BackUpFileName "X" the copy is "X.EmergencyCopy.dxb~", whose extension
                ' LoadDXScriptFromFileAsync reads as TemporaryBackup.
                File.Copy(MyProject.BackUpFileName, MyProject.BackUpFileName & ".EmergencyCopy.dxb~", True)
                ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"A locally saved emergency backup script was also found and saved under the path {MyProject.BackUpFileName}.EmergencyCopy.dxb~. You can load it using the Cloud Maintenance Window", C_Message.InteractionLevel.TechnicalSilent)
            End If
            Return MyProject

        Catch ex As Exception
            SavedEx = ex
            DXStatus.Add(C_Message.Level.xError, "Execution Parameters could not be analyzed", SavedEx.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the script version behind a process execution object, loads it, links it to a
    ''' customer process and starts its script status. Nothing means there was no version, the user
    ''' cancelled, or an error occurred.
    ''' </summary>
    Public Async Function GetScriptFromCloudObjectAsync(ExecutingSSObjectKey As SSObjectKey, CustomerSSobjectKey As SSObjectKey) As Task(Of BL_Project)

        Dim myAutoSaveSSobject As SDProcessTypeVersion
        Dim myExecutingScript As SDProcessTypeVersion
        Dim mycustomerSSObjectKey As SDCustomerProcess
        Dim MyProject As BL_Project
        Dim mySSObjectKey As SSObjectKey
        Dim myAns As DialogResult
        Try
            Dim ScriptStatusSSOBjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(ExecutingSSObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)
            If ScriptStatusSSOBjectKey Is Nothing Then Return Nothing
            ' The autosave prompt appears only in interactive runs. Yes switches to the autosaved
            ' version, No keeps the stored one, and Cancel ends the load.
            If Not InitialGlobalExecutionParameters.Background Then
                myAutoSaveSSobject = Await ScriptStatusSSOBjectKey.AsAutoSaveObjectKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)
                If myAutoSaveSSobject IsNot Nothing Then
                    Select Case myAutoSaveSSobject.APIStatus
                        ' A missing autosave, or any status other than OK, continues silently with
                        ' the stored version.
                        Case SSAPI.EnumAPIStatus.Warning_DoesNotExist
                        Case SSAPI.EnumAPIStatus.OK
                            myAns = MessageBox.Show("An AutoSaved Script Version was found in the Cloud. Would you like to load this Version instead? ", "Temporary Unsaved Script Version Found", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                            Select Case myAns
                                Case DialogResult.Cancel
                                    Return Nothing
                                Case DialogResult.No
                                Case DialogResult.Yes
                                    ScriptStatusSSOBjectKey = myAutoSaveSSobject.MyObjectKey
                            End Select
                    End Select
                End If
            End If

            myExecutingScript = Await ScriptStatusSSOBjectKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
            If myExecutingScript Is Nothing Then Return Nothing
            ' A "Process" key reuses its existing customer process. That process is updated with
            ' the chosen version key and the merged input (False) and output (True) parameters,
            ' then saved. Any other key type gets a new process from CreateProcess.
            Select Case ExecutingSSObjectKey.ObjectType
                Case "Process"
                    mySSObjectKey = ExecutingSSObjectKey
                    mycustomerSSObjectKey = Await mySSObjectKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                    mycustomerSSObjectKey.LastModifiedAt = Now.ToUniversalTime
                    mycustomerSSObjectKey.ProcessTypeVersionSSObjectKey = ScriptStatusSSOBjectKey
                    mycustomerSSObjectKey.InputParamaters = Await ParameterKeyPair.GetMergedParameters(ExecutingSSObjectKey, False, Nothing)
                    mycustomerSSObjectKey.OutputParameters = Await ParameterKeyPair.GetMergedParameters(ExecutingSSObjectKey, True, Nothing)
                    mycustomerSSObjectKey.LastModifiedAt = Now.ToUniversalTime
                    Dim myAPIStatus = Await mySSObjectKey.Save(False)
                Case Else
                    mySSObjectKey = Await SDCustomerProcess.CreateProcess(ExecutingSSObjectKey, CustomerSSobjectKey)
            End Select

            MyProject = Await myExecutingScript.LoadScript
            If MyProject Is Nothing Then Return Nothing
            ' The loaded project records which customer process it runs under before its script
            ' status is created for that same key.
            MyProject.MyLocalProcess.MyProcessKey = mySSObjectKey
            If MyProject Is Nothing Then Return Nothing
            Await MyProject.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(mySSObjectKey)
            Return MyProject

        Catch ex As Exception
            DXStatus.Add(C_Message.Level.xError, "Interactive Exception happened ", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' In background mode the project runs with a lock and no cancellation timeout and is closed
    ''' afterwards, and the result of the run is returned. In the foreground the run goes through
    ''' SyncExecuteDXStep, and True is returned once it finishes without an exception.
    ''' </summary>
    Public Async Function AutoStart(AutoProject As BL_Project) As Task(Of Boolean)
        If AutoProject Is Nothing Then Return False
        Dim AutoStartSuccessFull As Boolean
        Try
            If InitialGlobalExecutionParameters.Background Then
                DXStatus.Add(C_Message.Level.xInformation, "Starting AutoStart Script in Background Mode", C_Message.InteractionLevel.TechnicalSilent)
                Using myCT = GetCT(CancellationTimeOut.None)
                    AutoStartSuccessFull = Await AutoProject.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, myCT.Token)
                End Using
                Await AutoProject.CloseAsync
                Return AutoStartSuccessFull
            End If
            DXStatus.Add(C_Message.Level.xInformation, "Starting AutoStart Script in foreground", C_Message.InteractionLevel.TechnicalSilent)
            ' ConfigureAwait(False) lets the rest of the method continue off the calling thread.
            Dim myScriptguid = Await SyncExecuteDXStep(AutoProject, _BLS_StepType_Interface.EnumSubStep.All).ConfigureAwait(False)
            Return True
        Catch ex As Exception
            AutoStartSuccessFull = False
            DXStatus.Add(C_Message.Level.xAbort, "AutoStart Script Failed", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Writes the project as XML (DXXML), the form LoadDXScriptFromFileAsync rebuilds through the XML
    ''' follow-up of AddToRegistry. With a password the XML is stored enciphered by
    ''' BL_DXSecurityAES. Failures throw to the caller.
    ''' </summary>
    Public Sub SerializeProject_to_File(CurrentProject As BL_Project, FileName As String, Password As String)
        Dim XMLText As String = DXXML.SerializeDXObject_to_String(CurrentProject, Nothing, True)
        If NZ(Password, "") <> "" Then XMLText = BL_DXSecurityAES.EncryptPassword(XMLText, Password)
        ' WriteAllText replaces any existing file at FileName.
        File.WriteAllText(FileName, XMLText)
    End Sub

    ''' <summary>
    ''' Reads a file written by SerializeProject_to_File. Returns Nothing when the file cannot be
    ''' deciphered with Password, a wrong password included, so the caller can ask again. The
    ''' caller registers the project, which runs the XML follow-up.
    ''' </summary>
    Public Function DeserializeDXProject(FileName As String, Password As String) As BL_Project
        Dim XMLText As String = File.ReadAllText(FileName)
        If NZ(Password, "") <> "" Then XMLText = BL_DXSecurityAES.DecryptPassword(XMLText, Password, Nothing)
        If XMLText Is Nothing Then Return Nothing
        ' Deserializing gives only the object graph. LoadDXScriptFromFileAsync still registers it
        ' and sets the status owner.
        Return CType(DXXML.DeSerializeDXObject_from_String(XMLText, GetType(BL_Project)), BL_Project)
    End Function

    ''' <summary>
    ''' The method contains no Await, so its work runs synchronously and the task it returns is
    ''' already complete. Any failure is logged and gives Nothing.
    ''' </summary>
    Public Async Function LoadDXScriptFromFileAsync(SuppliedOpenFileName As String) As Task(Of BL_Project)
        Dim myScriptpassword As String = ""
        Dim myFileFormats As DXFileTypeOption
        Dim CurrentProject As BL_Project = Nothing
        Try
            If SuppliedOpenFileName IsNot Nothing Then
                ' Only dots are trimmed, so "Job.DXB~" becomes "dxb~" and is loaded as a
                ' TemporaryBackup.
                Dim myext As String = Path.GetExtension(SuppliedOpenFileName).Trim(".").ToLower
                Select Case myext
                    Case FileExtension_Project

                        myFileFormats = DXFileTypeOption.Project
                    Case FileExtension_Template

                        myFileFormats = DXFileTypeOption.Template
                    Case FileExtension_Backup
                        myFileFormats = DXFileTypeOption.Backup
                    Case FileExtension_TemporaryBackup
                        myFileFormats = DXFileTypeOption.TemporaryBackup

                    Case Else
                        myFileFormats = DXFileTypeOption.Template
                End Select
            Else
                myFileFormats = DXFileTypeOption.NewTemplate
            End If

            Select Case myFileFormats

                Case DXFileTypeOption.NewTemplate
                    'Here we create a new empty project and load it
                    myScriptpassword = ""
                    CurrentProject = New BL_Project
                    CurrentProject.ScriptCreatedVersion = ScriptWorker.DXVersion

                Case DXFileTypeOption.Template
                    CurrentProject = DeserializeDXProject(SuppliedOpenFileName, "")

                Case DXFileTypeOption.Project
GetPasswordDeserialize:
                    ' The prompt repeats until the file deciphers. An empty or cancelled password
                    ' ends the load with Nothing.
                    Dim myPair = VDXPassWord.GetPassword("Enter Password For " & GetFileNameWithoutExtension(SuppliedOpenFileName), False, False, Nothing)
                    myScriptpassword = myPair.Value
                    If myScriptpassword = "" Or myScriptpassword Is Nothing Then Return Nothing

                    CurrentProject = DeserializeDXProject(SuppliedOpenFileName, myScriptpassword)
                    ' DeserializeDXProject returns Nothing for a wrong password, so the loop asks
                    ' again.
                    If CurrentProject Is Nothing Then GoTo GetPasswordDeserialize


                Case DXFileTypeOption.Backup, DXFileTypeOption.TemporaryBackup
                    myScriptpassword = ""
                    CurrentProject = DeserializeDXProject(SuppliedOpenFileName, myScriptpassword)
                    If CurrentProject Is Nothing Then Return Nothing

                Case Else
                    Return Nothing
            End Select
            If CurrentProject Is Nothing Then Return Nothing
            ' Registering runs the XML follow-up. The status owner is then pointed at the loaded
            ' project, as in the blank-project path of GetScriptFromExecutionParametersAsync.
            CurrentProject.AddToRegistry(CurrentProject, BL_Project.EnumScenario.MatchObject)
            CurrentProject.DXstatus.MyOwner = CurrentProject
            Return CurrentProject

        Catch ex As Exception
            DXStatus.Add(C_Message.Level.xAbort, "Unable To load file", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stamps the status into the internal database, takes it offline, zips each physical file into
    ''' a separate archive next to the chosen name, and brings it back online. The result is that of
    ''' BringDBOnline.
    ''' </summary>
    Public Async Function ForbiddenSaveDatabaseAs(MyVirtualScript As BL_Project, Optional DBFilename As String = Nothing) As Task(Of Boolean)
        Dim myfileList As List(Of String)
        Dim OrigFile As String
        Dim DestFile As String
        Dim pathofDestFile As String
        Dim myResult As Boolean = False

        Try
            myfileList = Await MyVirtualScript.MyIntDataConn.DBGetPhyisicalFilePaths
            ' First throws on an empty file list, and the Catch reports it.
            OrigFile = myfileList.First
            If DBFilename Is Nothing Then
                ' The suggested name is the folder of the first database file plus ObjectName and
                ' a UTC timestamp.
                DestFile = SaveFileName("Copy Database", "DX Database (mdf)|*.mdf;", IO.Path.Combine(GetDirectoryName(OrigFile), MyVirtualScript.ObjectName & "_" & Format(Now.ToUniversalTime, "yyyyMMddHHmmss")))
            Else
                DestFile = DBFilename
            End If
            If NZ(DestFile, "") = "" Then Return False
            ' The status stamp is written before going offline, so the copied files include it.
            Await MyVirtualScript.MyIntDataConn.SaveStatusStamptoDatabase


            If Not Await MyVirtualScript.MyIntDataConn.TakeDBOffline Then
                DXStatus.Add(C_Message.Level.xInformation, "Unable to take the database offline", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End If
            ' The last four characters are cut off, so "D:\B\Proj.mdf" becomes "D:\B\Proj", and a
            ' file named proj.mdf is zipped to "D:\B\Proj__proj.mdf". ForbiddenReAttachDatabase
            ' depends on that "__" separator.
            pathofDestFile = DestFile.Substring(0, DestFile.Length - 4)
            For Each myfile In myfileList
                ' If any file fails to zip, the database is brought back online before False is
                ' returned.
                If CreateZip(RepositoryName, myfile, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword, pathofDestFile & "__" & GetFileName(myfile)) Is Nothing Then Await MyVirtualScript.MyIntDataConn.BringDBOnline() : Return False
            Next

            myResult = Await MyVirtualScript.MyIntDataConn.BringDBOnline()
            ' The message is logged whether or not the database came back online.
            DXStatus.Add(C_Message.Level.xInformation, "Encrypted Database has been saved", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return myResult

        Catch ex As Exception
            DXStatus.Add(C_Message.Level.xAbort, "Unable to Save encrypted Database ", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reverses ForbiddenSaveDatabaseAs. It gathers the archives that share a prefix, takes the
    ''' current database offline, unzips them into a new folder and attaches that folder's files
    ''' under a new database name.
    ''' </summary>
    Public Async Function ForbiddenReAttachDatabase(MyDXScript As BL_Project, Optional DBFileName As String = Nothing) As Task(Of Boolean)
        Dim myFilesList As List(Of String)
        Dim OrigFiles As List(Of String)
        Dim myDestFile As String
        Dim Result As Boolean
        Dim TempDir As String
        Dim myDestFilesList As List(Of String)
        Try
            If DBFileName Is Nothing Then
                DBFileName = OpenFileName("Project Database to attach", "DX Project Database (mdf)|*.mdf;", "")
            End If
            If NZ(DBFileName, "") = "" Then Return False
            ' InStr is 1-based. A name without "__" gives 0 and is rejected.
            Dim myOKFilename = InStr(1, DBFileName, "__", CompareMethod.Text)
            If myOKFilename < 1 Then Throw New Exception("Invalid extension or file name")

            ' For "D:\B\Proj__proj.mdf" the prefix is "D:\B\Proj", and every file in that folder
            ' whose path starts with it is collected.
            myFilesList = Directory.GetFiles(GetDirectoryName(DBFileName)).Where(Function(x) x.StartsWith(DBFileName.Substring(0, myOKFilename - 1))).ToList
            ' Fewer than two files is treated as an incomplete set.
            If myFilesList.Count < 2 Then Throw New Exception("Could not find all the database files")
            ' The current database goes offline before attaching; if an unzip or the attach
            ' fails it is brought back online.
            If Not Await MyDXScript.MyIntDataConn.TakeDBOffline Then
                DXStatus.Add(C_Message.Level.xError, "Unable to take the current database offline", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End If


            OrigFiles = New List(Of String)
            ' A single new folder receives the contents of every archive, so the attach below sees
            ' them together.
            TempDir = Combine(ScriptWorkerCurrentDirectory, "__DXI_ReAttached_" & Guid.NewGuid.ToString)
            For Each Me_File In myFilesList
                myDestFile = Combine(ScriptWorkerCurrentDirectory, "__DXI_ReAttached_" & Guid.NewGuid.ToString & GetExtension(Me_File))
                Result = UnZip(MyDXScript, Me_File, TempDir, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword, RepositoryName)
                ' If an archive fails to unzip, the original database is brought back online
                ' before False is returned.
                If Result = False Then Await MyDXScript.MyIntDataConn.BringDBOnline() : Return False
                OrigFiles.Add(Combine(TempDir, GetFileName(Me_File)))
            Next
            myDestFilesList = Directory.GetFiles(TempDir).ToList
            ' A new GUID name keeps the attached copy apart from the database that was taken
            ' offline.
            MyDXScript.MyIntDataConn.DatabaseName = "__DXI" & Guid.NewGuid.ToString
            Result = Await MyDXScript.MyIntDataConn.AttachDB(myDestFilesList)
            If Result Then
                MyDXScript.MyIntDataConn.GetStatusFromDatabase()
                DXStatus.Add(C_Message.Level.xInformation, "Decrypted Database has been attached successfully", C_Message.InteractionLevel.TechnicalSilent)
            Else
                ' A failed attach restores the original database, so the project is not left
                ' without one online.
                Await MyDXScript.MyIntDataConn.BringDBOnline()
                DXStatus.Add(C_Message.Level.xError, "Unable to attach decrypted Database! Check the logs.", C_Message.InteractionLevel.TechnicalForceInteraction)
            End If
            Return Result
        Catch ex As Exception
            DXStatus.Add(C_Message.Level.xAbort, "Unable to attach the decrypted Database ", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return False
    End Function
End Class
