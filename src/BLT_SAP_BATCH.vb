' Holds an SAP batch input recording as a table step and sends it to SAP through the connection's
' SOAP path. The script text lives in SAPScriptNew, which converts the older SAPScript list into
' text on first read; Check and GetFields both need that text to be present. GetFields locks the
' step, pulls field variables out of the script and passes them to the DataTable overload of
' GetFields. Export connects first, then uploads under a session name taken from BatchName or from
' the start of ObjectName, with the upload mode chosen by BackGround.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Renci.SshNet.Common
Imports System.Data.Odbc

''' <summary>
''' Object representation  of a DX SAP Batch Input Recording
''' </summary>
Partial Public Class BLT_SAP_BATCH
    Inherits _BLT_Table_BaseClass

    Public Const ConstObjectType As String = "DXTSAPBatch"
    ''' <summary>
    ''' Backing field for SAPConn; assign through the property so UpdateMyChildsParents runs.
    ''' </summary>
    Private _SAPConn As BLC_SAP

    <Browsable(False), JsonIgnore, XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False), JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = "SAP BATCH"

    <Browsable(False), JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2017/001"

    <Browsable(False), XmlIgnore, JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.SAP

    <DisplayName("SAP Connection") _
    , Category("SAP BATCH") _
    , Description("DX Connection to the SAP System") _
    , Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    <JsonIgnore>
    Public Property SAPConn As BLC_SAP
        Set(value As BLC_SAP)
            ' Runs while _SAPConn still holds the old connection, so both the new and the old
            ' value are passed before the field is replaced.
            UpdateMyChildsParents(value, _SAPConn)
            _SAPConn = value
        End Set
        Get
            Return _SAPConn
        End Get
    End Property

    <DisplayName("Generated Final Path"), Category("SAP BATCH")>
    <JsonIgnore, XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' Resolves DX statements in the SOAP connection and appends the batch name in
            ' brackets; a resolved "X" with BatchName "ZREC" gives "X[ZREC]".
            Return DXCP(Me.SAPConn.SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) & String.Format("[{0}]", BatchName)
        End Get
    End Property

    <DisplayName("Run in Background") _
    , Category("SAP BATCH") _
    , Description("If yes, DX will execute the batch script in the background and continue execution with the next DX step. Otherwise, the Batch Script will be executed in the foreground and DX will wait until it finishes.")>
    Public Property BackGround As Boolean = True

    <DisplayName("SAP Batch Input Script") _
    , Category("SAP BATCH") _
    , Description("The lines of the batch input recording as they are recorded in transaction 'SHDB'.") _
    , Browsable(False)>
    Public Property SAPScript As New List(Of ScriptLine)

    ''' <summary>
    ''' Nothing means no text-form script yet, which makes the getter try to convert SAPScript.
    ''' </summary>
    Private _SAPScriptNew As String = Nothing
    <DisplayName("SAP Batch Input Script") _
    , Category("SAP BATCH") _
    , Description("If sending by WebAutomation, insert the script here") _
    , Editor(GetType(DXLanguageSAPBatch), GetType(Drawing.Design.UITypeEditor))>
    Public Property SAPScriptNew As String
        Get
            ' If we have an old SCRIPT, we convert it to new and drop the old
            If _SAPScriptNew Is Nothing AndAlso SAPScript IsNot Nothing Then
                ' Conversion happens at most once, because SAPScript is set to Nothing right after
                ' and the condition then stays false.
                _SAPScriptNew = DXLanguageSAPBatch.ConvertToFormattedScriptLines(SAPScript)
                SAPScript = Nothing
            End If
            Return _SAPScriptNew
        End Get
        Set(value As String)
            _SAPScriptNew = value
        End Set
    End Property

    <DisplayName("SAP Batch Input Name") _
    , Category("SAP BATCH") _
    , Description("SAP Batch Script Name as saved in Transaction 'SHDB'. When retrieving the Fields, DX will try to import the Script from SAP using this Batch Recording Name. It will also serve as the name of the uploaded batch input session")>
    Public Property BatchName As String

#Disable Warning IDE1006
    Private Property AspireTransportExists As Boolean = True
#Enable Warning IDE1006

    <XmlIgnore, Browsable(False)>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.Manual

    <XmlIgnore, Browsable(False)>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromScript

    ''' <summary>
    ''' Exposes SAPConn under the base connection type; the setter goes through SAPConn, so parent
    ''' updates still apply.
    ''' </summary>
    Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return Me.SAPConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            Me.SAPConn = value
        End Set
    End Property

    <DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' The base checks run first, and their failure ends the check.
        If Await MyBase.Check(p_DeepCheck) = False Then Return False

        ' If no Script then nothing else to check
        If Me.SAPScriptNew Is Nothing Then
            ' Only Nothing is rejected here; an empty or whitespace script passes Check but is
            ' rejected by GetFields.
            Me.DXstatus.Add(C_Message.Level.xError, "SAP Batch Script is missing", _
                                                          C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Return True
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(ct As CancellationToken) As Task(Of Boolean)

        Return True
    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        Me.SAPConn = New BLC_SAP
        Return Me.SAPConn
    End Function

    'Default constructor
    Public Sub New()
        ' The TypeName initializer has already run, so a new object is named "New SAP BATCH".
        Me.ObjectName = "New " & Me.TypeName
    End Sub

    <DebuggerStepThrough>
    Public Overrides Async Function GetScript() As Task(Of Boolean)

        'Check that the Connection object is set up
        If Await Me.GenericConnection.Check = False Then
            Me.DXstatus.Add(C_Message.Level.xWarning, "To retrieve the Script, please set up the Connection first", _
                                                      C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If 'If the Connection Object exists

        'Get the Name of the Recorded Batch to some variable    
        Dim RecordingName As String = InputBox("Enter the Recorded Script Name in Transaction SHDB", _
                                                   "Defaulting Script", _
                                                   Me.BatchName)
        ' InputBox returns an empty string on Cancel, so Cancel also ends here with False.
        If RecordingName.Trim = "" Then Return False
        ' The result of Connect is not used; the SOAP connection test below picks the path.
        Me.SAPConn.Connect(False, "")

        ' In VB string comparison Nothing counts as empty, so this is true only for a non-empty
        ' SOAPConnection.
        If Me.SAPConn IsNot Nothing AndAlso Me.SAPConn.SOAPConnection > "" Then

            'Get the Script from SAP
            Using dt As DataTable = Await BL_SAP_Common.SAPSOAPAsync(Me, _
                                                     EnumImportMode.GetFields, _
                                                     "SAP BATCH", _
                                                     Me.DXCP(RecordingName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), _
                                                     "GET_FIELDS", "")

            End Using
            Me.DXstatus.Add(C_Message.Level.xInformation, "Script has been updated", _
                                    C_Message.InteractionLevel.TechnicalForceInteraction)
        Else
            Me.GetScriptFromSAP()
        End If

        Return True
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function GetFields(ct As CancellationToken) As Task(Of Boolean)
        ' Filled by LockObject and disposed in Finally to release the lock.
        Dim SynchronisationLockHandle As IDisposable = Nothing
        Dim Locked As Boolean

        ' A script made only of whitespace counts as missing too.
        If Me.SAPScriptNew Is Nothing _
          OrElse Me.SAPScriptNew.Trim = "" Then
            Me.DXstatus.Add(C_Message.Level.xError, "No batch input script available (DX can retrieve the script from transaction SHDB in SAP with the BatchName, or you may enter the script yourself)", _
                                                    C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        ' try to lock the step
        Locked = LockManagement.LockObject(Me, _
                                           SynchronisationLockHandle, _
                                           TaskContext.GetCurrentTaskId)

        If Locked = False Then
            Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Try
            ' Stamped in UTC before extraction, so the stamp changes even if extraction then
            ' fails.
            Me.ConfigLastChanged = Now.ToUniversalTime

            'Get the Fields for this DXTable (Statement in this case)      
            Dim fieldVars As New DataTable
            ' Collects the field variables found in the script text into fieldVars, which the
            ' overload below turns into the step's fields.
            DXLangDXFieldVariables.GetFieldVariables(SAPScriptNew, Me, fieldVars)
            Await Me.GetFields(fieldVars, ct)
        Catch ex As Exception
            ' Logs the full exception text and returns False; Finally still releases the lock.
            DXstatus.Add(C_Message.Level.xError, "Error during finding fields in SAP Batch Script", ex.ToString(), C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            SynchronisationLockHandle.Dispose()
        End Try
        Return True
    End Function

    Public Sub GetScriptFromSAP()

    End Sub

    ''' <summary>
    ''' Builds an included Text field of length 132, with both caption and name set to FieldName.
    ''' </summary>
    Public Function NewScriptField(FieldName As String) As BLF_Field
        Dim newfield As New BLF_Field
        newfield.Caption = FieldName
        newfield.FieldLength = 132
        newfield.FieldName = FieldName
        newfield.FieldType = "Text"
        newfield.Include = True
        Return newfield
    End Function

    <DebuggerStepThrough>
    <DXNotYetImplemented>
    Public Overrides Async Function Import(p_Mode As EnumImportMode, ct As CancellationToken) As Task(Of DataTable)

        Return Nothing
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function Export(p_mode As EnumImportMode, ct As CancellationToken) As Task(Of Boolean)
        ' Nothing is sent unless Connect succeeds.
        If Me.SAPConn.Connect(False, "") = False Then
            Me.DXstatus.Add(C_Message.Level.xError, "Could  not connect to SAP", _
                                                      C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        ' The upload is sent only when the resolved SOAP connection is non-empty; Connect above
        ' has already refused an empty one.
        If Me.DXCP(Me.SAPConn.SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) > "" Then

            Using myDt As DataTable = Await BL_SAP_Common.SAPSOAPAsync(Me, _
                                                                  p_mode, _
                                                                  "SAP BATCH", _
                                                                  If(String.IsNullOrWhiteSpace(Me.BatchName), Me.ObjectName.Substring(0, Math.Min(8, Me.ObjectName.Length)), Me.DXCP(Me.BatchName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)), _
                                                                 If(Me.BackGround, "UPLOAD_EXT", "UPLOAD_DIR").ToString, "")
            End Using
        End If
        ' Returns True whether or not an upload was sent; the returned table is disposed without
        ' being read.
        Return True
    End Function

End Class
