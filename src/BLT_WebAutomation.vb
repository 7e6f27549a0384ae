' Runs a web script once per data row through a WebAutomation instance tied to a web connection,
' and records each row's outcome in an upload status. Export loads the step's data and passes
' every row to WebExport. WebExport creates the automation, resolves and runs the script for each
' row, counts failures against Tolerance, and replaces the automation after a run of rows. The
' live instance sits in the WebAutomation property from creation until the Finally block disposes
' it. When the step is a target, GetFields builds its field list from the variables the script
' uses, under a lock.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization

Public Class BLT_WebAutomation
    Inherits _BLT_Table_BaseClass

    Public Const ConstObjectType As String = "DXTWebAutomation"
    Private _TypeName As String
    Private _Version As String
    Private _image As Image

    <xmlignore,jsonignore, Browsable(False)> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    <jsonignore, Browsable(False)> Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property
    <jsonignore, Browsable(False)> Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <xmlignore, jsonignore, Browsable(False)> Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <DisplayName("WEB Connection "), Category("Connection"), Description("Choose a WEB Connection. Each Web Connection can store multiple user ids and password as needed for the web sites"),
     Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    <jsonignore()>
    Public Property WEBConn As BLC_WEBAutomation
        Set(value As BLC_WEBAutomation)
            ' This runs before the assignment, so it receives both the new connection and the one
            ' still held in _WEBConn.
            UpdateMyChildsParents(value, _WEBConn)
            _WEBConn = value
        End Set
        Get
            Return _WEBConn
        End Get
    End Property
    Private _WEBConn As BLC_WEBAutomation


    <DisplayName("WebScript"), Category("WebAutomation"), Description("If sending by WebAutomation, insert the script here"),
        Editor(GetType(DXLanguageWebScripting), GetType(Drawing.Design.UITypeEditor))>
    Public Property WebScript As String

    <DisplayName("Browser Runs in Background"), Category("WebAutomation"), Description("Run Web Browser in the Background")>
    Public Property BackGround As Boolean

    ''' <summary>
    ''' Used only in WebExport, and only when more than 20 rows are processed. With 25 rows and the
    ''' default 20, the limit is 25 * 20 / 100 = 5.0, so the sixth failure aborts the run.
    ''' </summary>
    <DisplayName("Fault Tolerance Percentage"), Category("WebAutomation"), Description("Enter a failure percentage after which the process will be cancelled automatically. (This settings only activates if there are more than 20 records to be uploaded)." & vbCrLf & "For example, enter '50' if the process should fail after 50 percent of the records have failed (assuming there are more than 20 records to be uploaded)")>
    Public Property Tolerance As Integer = 20


    ''' <summary>
    ''' Stored as a string so that it can hold either a number or a DX statement that resolves to
    ''' one later.
    ''' </summary>
    Private Property _ParallelMaxThreads As String = "1"
    <DisplayName("Parallel Session Count"), Category("WebAutomation"), Description("Enter the number or the DX Statement how many parallel sessions for the Web Script should execute at the same time. Leave it empty or enter '1' if no parallel processing should take place. If using a DX statement, it should resolve to a valid numeric character.")>
    Public Property ParallelMaxThreads As String

        Get
            Return _ParallelMaxThreads
        End Get
        Set(ByVal value As String)
            ' Integer input is normalised: " 04" parses as 4 and is stored as "4". Because of the
            ' "#" format, 0 is stored as an empty string. Any other text is kept trimmed, as
            ' entered.
            Dim parsedValue As Integer
            If Not Int32.TryParse(value, parsedValue) Then
                _ParallelMaxThreads = value.Trim
            Else
                _ParallelMaxThreads = Format(CInt(value), "#")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both field lists come from the script, not from a catalogue, which matches GetFields
    ''' deriving targets from the script's variables.
    ''' </summary>
    <xmlignore(), Browsable(False)> Public Overrides ReadOnly Property SourceFieldListDerivation() As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript
        End Get
    End Property

    <xmlignore(), Browsable(False)> Public Overrides ReadOnly Property TargetFieldListDerivation() As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript
        End Get
    End Property

    <DisplayName("Generated Final Path"), Category("Web Automation"), jsonignore(), xmlignore()> Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Return $"{WEBConn.UserDisplayGeneratedFinalPath}"
        End Get
    End Property

    ''' <summary>
    ''' Holds the runtime automation only while WebExport runs; it is excluded from XML and JSON
    ''' serialisation.
    ''' </summary>
    <xmlignore(), jsonignore()>
    Public Property WebAutomation As WebAutomation



    ''' <summary>
    ''' Maps the generic base connection onto WEBConn. CType throws if the value given is not a
    ''' BLC_WEBAutomation.
    ''' </summary>
    Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return WEBConn
        End Get

        Set(ByVal value As _BLC_Connection_BaseClass)
            WEBConn = CType(value, BLC_WEBAutomation)
        End Set
    End Property

    <DebuggerStepThrough()> Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Threading.Tasks.Task(Of Boolean)
        ' The base checks run first; only if they pass is a non-empty script required.
        If Await MyBase.Check(p_DeepCheck) = False Then Return False

        If String.IsNullOrEmpty(WebScript) Then
            DXstatus.Add(C_Message.Level.xError, "SAP Batch Script is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Return True
    End Function

    <DebuggerStepThrough()>
    Public Overrides Async Function AddNewWizard(CT As CancellationToken) As Task(Of Boolean)
        Return Await Task.FromResult(True)
    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ' Goes through the WEBConn setter, so the previous connection is passed to
        ' UpdateMyChildsParents before it is replaced.
        WEBConn = New BLC_WEBAutomation
        Return WEBConn
    End Function

    Public Sub New()
        _TypeName = "Web Automation"
        _Version = "2017/001"
        _image = My.Resources.SDResources.Excel
        ObjectName = "New " & TypeName
    End Sub

    <DebuggerStepThrough()>
    Overrides Async Function GetFields(CT As CancellationToken) As Task(Of Boolean)

        ' Only target steps derive fields from the script; source steps fall back to the base
        ' implementation.
        If IsTarget = True Then
            Dim ll As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
            ' The lock is keyed on the current task id, or Guid.Empty outside a task. It is taken
            ' before the Try, so a refused lock returns without reaching the Finally's Dispose.
            If LockManagement.LockObject(Me, ll, If(TaskContext.GetCurrentTaskId(), Guid.Empty)) = False Then
                DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Try
                ConfigLastChanged = Now.ToUniversalTime
                Dim dt As New DataTable
                ' Fills dt with one column for each field variable found in the script.
                DXLangDXFieldVariables.GetFieldVariables(Me.WebScript, Me, dt)

                ' An empty table is only logged; the code still goes on to GetFields(dt) with no
                ' columns.
                If dt.Columns.Count = 0 Then DXstatus.Add(C_Message.Level.xError, "Unable to find fields in SAP Batch Script", C_Message.InteractionLevel.TechnicalSilent)
                Return Await GetFields(dt, CT)
            Catch ex As Exception
                Dim fieldError As Exception = ex
                DXstatus.Add(C_Message.Level.xError, "Error during finding fields in Web Script", fieldError.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                ' Releases the lock on success, on failure, and on the early return from
                ' GetFields(dt).
                ll.Dispose()
            End Try
        Else
            Return Await MyBase.GetFields(CT)
        End If
    End Function

    <DebuggerStepThrough()> <DXNotYetImplemented()> Overrides Async Function Import(p_Mode As EnumImportMode, CT As CancellationToken) As Task(Of DataTable)

        Return Nothing

    End Function

    ''' <summary>
    ''' Always runs serially from row 0. Any exception is logged and turned into False rather than
    ''' passed up.
    ''' </summary>
    <DebuggerStepThrough()> Overrides Async Function Export(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of Boolean)

        Dim success As Boolean = False
        Try
            ' The Using keeps the table alive until WebExport finishes with its rows, then
            ' disposes it.
            Using dt As DataTable = Await GetData(p_mode)
                If dt Is Nothing Then Return False
                Return Await WebExport(p_mode, dt.Select().ToList(), False, 0, CT)
            End Using
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "WebAutomation Failed", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return False
    End Function

    <DebuggerStepThrough()> Public Async Function WebExport(p_mode As EnumImportMode, Rows As List(Of Data.DataRow), parallel As Boolean, parallelRowStart As Integer, CT As CancellationToken) As Task(Of Boolean)


        ' The status object collects each row's outcome; it is saved at the end and disposed when
        ' the Using block ends.
        Using p_UploadStatus As BL_UploadStatus = Await BL_UploadStatus.Init(Me, BL_UploadStatus.EnumLoggingMode.NoIdentifier)
            Dim countRecords As Integer = 0
            Dim countSuccessfullRecords As Integer = 0
            Dim totalcount As Integer = Rows.Count

            ' An empty row list returns False before any automation is created, and no status is
            ' saved.
            If totalcount < 1 Then Return False
            Dim failed As Integer = 0

            Dim uploadStatusField As BLF_Field = Me.Fields.FirstOrDefault(Function(x) x.FieldType = "Upload Status")
            ' Only the first row is tested. If it already has an upload status, every row with a
            ' status is dropped, so a rerun processes only unfinished rows. totalcount was taken
            ' earlier, so progress text and tolerance still use the original count.
            If uploadStatusField IsNot Nothing AndAlso Not Rows(0)(uploadStatusField.FieldName).Equals(DBNull.Value) Then Rows.RemoveAll(Function(x) Not x(uploadStatusField.FieldName).Equals(DBNull.Value))

            Try
                Me.WebAutomation = New WebAutomation(Me, Me.BackGround)

                For Each row In Rows
                    DXstatus.CurrentDataRow = row
                    countRecords += 1
                    ' Incremented for every row before its script runs, whatever the outcome; it
                    ' drives the recycling check below.
                    countSuccessfullRecords += 1
                    Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, "Processing Web Automation " & countRecords & " out of " & totalcount, False)

                    ' Execute the Web Script for every row

                    Dim EnumWebScriptExecutionStatus As WebAutomation.EnumWebScriptExecutionStatus = Await Me.WebAutomation.ExecuteScript(DXCP(WebScript, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing), totalcount, countRecords, countSuccessfullRecords, failed, parallel, p_UploadStatus, row, DXstatus, CT)


                    ' Ok and ExitedCurrent go on to the next row. ExitedAll leaves the loop, but
                    ' the status is still saved at the end.
                    Select Case EnumWebScriptExecutionStatus
                        Case WebAutomation.EnumWebScriptExecutionStatus.Ok
                        Case WebAutomation.EnumWebScriptExecutionStatus.ExitedAll
                            Exit For
                        Case WebAutomation.EnumWebScriptExecutionStatus.ExitedCurrent

                        Case WebAutomation.EnumWebScriptExecutionStatus.Failed
                            failed += 1
                            ' Division with / is floating point, so fractional limits work. With
                            ' 50 rows and Tolerance 20, the limit is 10, and the eleventh failure
                            ' throws.
                            If totalcount > 20 And failed > ((totalcount * Tolerance / 100)) Then
                                DXstatus.Add(C_Message.Level.xAbort, "Too many failed records (Error tolerance level exceeded)", C_Message.InteractionLevel.EndUser)
                                ' The exception is caught just below, logged, and followed by the
                                ' Finally cleanup and the status save.
                                Throw New Exception("Too many failed records (Tolerance Check): " & failed & " out of " & totalcount)
                            End If
                    End Select


                    ' Once the counter passes 100, the automation is disposed and a fresh one is
                    ' created with the same background setting.
                    If countSuccessfullRecords > 100 Then
                        countSuccessfullRecords = 0
                        Me.WebAutomation.Dispose()
                        Me.WebAutomation = Nothing
                        Me.WebAutomation = New WebAutomation(Me, Me.BackGround)
                    End If
                Next
            Catch ex As Exception
                ' In parallel runs, parallelRowStart turns the local position into an absolute
                ' row, so start 200 plus the fifth row reports 205. Parallel failures log only the
                ' message; serial failures log the full exception.
                If parallel Then
                    DXstatus.Add(C_Message.Level.xError, "WebAutomation Failed (Parallel Execution stopped at row " & (parallelRowStart + countRecords).ToString & " )", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
                Else
                    DXstatus.Add(C_Message.Level.xError, "WebAutomation Failed at row (" & countRecords.ToString & " )", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                End If
            Finally
                ' Runs even after the tolerance exception, so the automation is never left open on
                ' Me.
                If Me.WebAutomation IsNot Nothing Then Me.WebAutomation.Dispose()
                Me.WebAutomation = Nothing
                If failed > 0 Then DXstatus.Add(C_Message.Level.xWarning, $"User messages exist ({failed})", C_Message.InteractionLevel.TechnicalSilent)
            End Try

            ' The result reflects saving the status, not how many rows succeeded; a run that hit
            ' the tolerance limit can still return True here.
            Return Await p_UploadStatus.SaveToTableOrLog(CT)

        End Using

    End Function

End Class
