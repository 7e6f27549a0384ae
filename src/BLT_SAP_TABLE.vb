' Defines a table object that reads rows and field lists from an SAP system and writes rows back
' to it through the connection held in SAPConn. The constructor fixes the type name, version, icon
' and field-catalog derivation, which the read-only overrides then return. SAPConn is also
' reachable as GenericConnection. Check validates the mode and table name, Import either builds a
' field list locally from a SELECT query or hands the work to SAPSOAPAsync, and Export chooses an
' action and calls SAPSOAPAsync. Table name, filter and SOAP connection text are passed through
' DXCP before every use.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text.Json.Serialization
Imports System.Xml
Imports System.Xml.Serialization
Imports BririNia.BL_SAP_Common

Public Class BLT_SAP_TABLE
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "SAP TABLE"
    Public Const ConstObjectType As String = "DXTSAPTable"
    ''' <summary>
    ''' These backing fields are set only in the constructor and exposed through read-only
    ''' overrides.
    ''' </summary>
    Private _TypeName As String
    Private _Version As String
    Private _image As Image
    Private _SourceFieldListDerivation As EnumFieldCatalogDerivationType
    Private _TargetFieldListDerivation As EnumFieldCatalogDerivationType

    Public Enum TransportVersion
        Initial
    End Enum

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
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
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property
    <DisplayName("SAP Connection")>
    <Category("SAP Table")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(UITypeEditor))>
    <Description("DX Connection to the SAP System")>
    <JsonIgnore>
    Public Property SAPConn As BLC_SAP
        Set(value As BLC_SAP)
            ' Both the incoming and the current connection are passed, so this call must run
            ' before _SAPConn is overwritten.
            UpdateMyChildsParents(value, _SAPConn)
            _SAPConn = value
        End Set
        Get
            Return _SAPConn
        End Get
    End Property
    Private _SAPConn As BLC_SAP
    <DisplayName("SAP Table Name")>
    <Category("SAP Table")>
    <Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(UITypeEditor))>
    <Description("SAP Table name as defined in the Data Dictionary, or SAP Query. Only Transparent Tables can be access, with no strings or deep structures. Queries need to have the special line by line formatting for now")>
    Public Property SAPTableName As String
    <DisplayName("Mode")>
    <Category("SAP Table")>
    <Description("When exporting to SAP, using ""Delete"" here will delete the records with the specififed keys. Otherwise, DX uploads the content of the target table into SAP")>
    Public Property SpecialMode As String
    <XmlIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            Return _SourceFieldListDerivation
        End Get
    End Property
    <XmlIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            Return _TargetFieldListDerivation
        End Get
    End Property
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return SAPConn
        End Get

        Set(value As _BLC_Connection_BaseClass)
            SAPConn = value
        End Set
    End Property
    <DisplayName("Generated Final Path")>
    <Category("SAP Table")>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser() As String
        Get
            ' The description has the DXCP result of the SOAP connection, a blank line, then
            ' "Table Name or Query:" with the name on its own line, a blank line, and "Where
            ' Condition:" with the filter. Placeholders {0}, {2}, {3} and {4} are all line breaks.
            Return DXCP(SAPConn.SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) & vbCrLf & vbCrLf & String.Format("Table Name or Query:{0}{1}{2}{3}Where Condition:{4}{5}", vbCrLf, DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), vbCrLf, vbCrLf, vbCrLf, DXCP(Filter, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
        End Get
    End Property
    <DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Runs before the base check. The comparison is case-sensitive, so only exactly "Delete"
        ' on a non-target table is rejected.
        If SpecialMode = "Delete" And Not IsTarget Then
            DXstatus.Add(C_Message.Level.xError, "Delete may only be used for Target Tables", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        ' The table name is checked only after the base check has passed.
        If Not Await MyBase.Check(p_DeepCheck) Then Return False
        If NZ(DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "SAP Tablename is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function
    <DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Selects script objects whose TypeGroup is "DX Connection" and TypeName is "SAP". With
        ' none, a new connection is created and registered. With exactly one, it is reused. With
        ' two or more, SAPConn is left unchanged.
        Dim MyconList = MyScript.DXObjects.Where(Function(x) x.Value.TypeGroup = "DX Connection" And x.Value.TypeName = "SAP")
        Select Case MyconList.Count
            Case 0
                GetNewConnection()
            Case 1
                SAPConn = MyconList.First.Value
        End Select
        ' No work is awaited, so the wizard always reports True.
        Return Await Task.FromResult(True)
    End Function
    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        SAPConn = New BLC_SAP
        ' The new connection is added to the script registry under the NewObject scenario before
        ' it is returned.
        MyScript.AddToRegistry(SAPConn, BL_Project.EnumScenario.NewObject)
        Return SAPConn
    End Function
    Sub New()
        _TypeName = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.SAP
        _SourceFieldListDerivation = EnumFieldCatalogDerivationType.FromConnection
        _TargetFieldListDerivation = EnumFieldCatalogDerivationType.FromConnection
        ObjectName = "New " & TypeName
    End Sub

    <DebuggerStepThrough>
    Public Overrides Async Function Import(p_Mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        ' The guards run in order: a connection must exist, Connect must succeed, and the table
        ' name must not be Nothing. Each failure records an error and returns Nothing.
        If SAPConn Is Nothing Then
            DXstatus.Add(C_Message.Level.xError, "There is no SAP Connection assigned to this table", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If
        If Not SAPConn.Connect(False, "") Then
            DXstatus.Add(C_Message.Level.xError, "Could  not connect to SAP", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If
        If DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) Is Nothing Then
            DXstatus.Add(C_Message.Level.xError, "No Table/Query exists for the SAP Connection", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If
        ' The name is trimmed and tested case-insensitively. Only SELECT queries in GetFields mode
        ' build their field list here, without calling SAPSOAPAsync.
        If NZ(DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").Trim().StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) And p_Mode = EnumImportMode.GetFields Then
            ' The name is uppercased, which also makes a lowercase "as" in the query match the "
            ' AS " search below.
            Dim multilineQuery = BL_SAP_Common.AnalyzeSelectQuery(Me, SAPTableName.ToUpper())
            Dim NewFieldlist As New List(Of BLF_Field)
            ' Uses the statement marked "S" and splits it on commas into one piece per column.
            Dim SelectLine = multilineQuery.FirstOrDefault(Function(x) x.StatementIndicator = "S").Statement.Split(","c)
            For Each s In SelectLine
                ' With an alias, the name starts after " AS ". For " MATNR AS MATERIAL", IndexOf
                ' gives 6, Substring(10) gives "MATERIAL". Without an alias, the whole piece is
                ' used, so " MATNR" becomes "MATNR". Every field is typed "Text".
                Dim asindex = s.IndexOf(" AS ")
                NewFieldlist.Add(New BLF_Field With {.FieldName = s.Substring(If(asindex = -1, 0, asindex + 4)).Trim(" "c, ","c), .FieldType = "Text"})
            Next

            ' This branch returns Nothing rather than a DataTable.
            Await GetFields(NewFieldlist, False, CT)
            Return Nothing
        Else
            ' SAPSOAPAsync is called only when the SOAP connection text is a non-empty string.
            ' Otherwise Import returns Nothing.
            If DXCP(SAPConn.SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) > "" Then
                ' A SELECT is sent as "SAP QUERY" and anything else as "SAP TABLE". The action is
                ' GET_FIELDS in GetFields mode and DOWNLOAD otherwise.
                If DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).ToUpper().Trim().StartsWith("SELECT") Then
                    Return Await BL_SAP_Common.SAPSOAPAsync(Me, p_Mode, "SAP QUERY", DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), IIf(p_Mode = EnumImportMode.GetFields, "GET_FIELDS", "DOWNLOAD").ToString, "")
                Else
                    Return Await BL_SAP_Common.SAPSOAPAsync(Me, p_Mode, "SAP TABLE", DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), IIf(p_Mode = EnumImportMode.GetFields, "GET_FIELDS", "DOWNLOAD").ToString, "")
                End If

            Else
                Return Nothing
            End If
        End If

    End Function
    ''' <summary>
    ''' Number and Currency map to Integer when Decimals is 0, otherwise to Decimal. A Currency
    ''' field with 2 decimals gives Decimal. Date and TrueFalse map to their types, and any other
    ''' name gives String.
    ''' </summary>
    Public Function ConvertSAPtypeToDXType(DXField As BLF_Field) As Type
        Select Case DXField.FieldType
            Case "Number", "Currency"
                If DXField.Decimals = 0 Then
                    Return GetType(Integer)
                Else
                    Return GetType(Decimal)
                End If
            Case "Date" : Return GetType(Date)
            Case "TrueFalse" : Return GetType(Boolean)
            Case Else
                Return GetType(String)
        End Select
    End Function
    <DebuggerStepThrough>
    Public Overrides Async Function Export(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)

        Dim Mymode As Boolean
        Mymode = True
        ' Mymode is always True, so each test reduces to its condition. GetFields gives
        ' GET_FIELDS. Otherwise, SpecialMode "Delete" gives DELETE, and anything else gives
        ' UPLOAD_EXT.
        Dim MyAction = If(Mymode = (p_mode = EnumImportMode.GetFields), "GET_FIELDS", If(Mymode = (SpecialMode = "Delete"), "DELETE", "UPLOAD_EXT"))

        ' Nothing is sent unless the SOAP connection text is non-empty. The Connect result is not
        ' checked.
        If DXCP(SAPConn.SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) > "" Then
            SAPConn.Connect(False, "")
            ' The returned DataTable is disposed at once, and Export returns True whichever branch
            ' runs.
            Using dt = Await BL_SAP_Common.SAPSOAPAsync(Me, p_mode, "SAP TABLE", DXCP(SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), MyAction, "")
            End Using
        End If
        Return True
    End Function
End Class
