' Reads and writes rows of an ODBC table or stored procedure through a BLC_ODBC connection, and
' identifies itself to the base table class as type "ODBC". Import and Export follow the same
' order. They connect first, then read the driver from the open connection to pick a MySQL or SQL
' Server dialect, then build the command text. Import fills a DataTable. Export pushes GetData
' rows back through an adapter. Both close the connection in Finally. ODBCConn and
' GenericConnection share one backing field, so either setter re-parents the connection.
Imports System.Data.Odbc

Partial Public Class BLT_ODBC
    Inherits _BLT_Table_BaseClass

    ''' <summary>
    ''' Fed into _TypeName by the constructor, so TypeName and the default ObjectName both come from
    ''' it.
    ''' </summary>
    Public Const ConstTypeName As String = "ODBC"
    Public Const ConstObjectType As String = "DXTODBC"
    Private _TypeName As String
    Private _Version As String
    Private _image As Image
    ''' <summary>
    ''' Both derivation fields are set to FromConnection in the constructor and are not reassigned
    ''' in this class, so source and target field catalogs both come from the connection.
    ''' </summary>
    Private _SourceFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
    Private _TargetFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
    ''' <summary>
    ''' Backing field shared by ODBCConn and GenericConnection; both setters end up writing it
    ''' through the ODBCConn setter.
    ''' </summary>
    Private _ODBCConn As BLC_ODBC

#Region "Properties"

    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property objecttype() As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property


    ''' <summary>
    ''' _TypeName must be assigned before ObjectName is built, because TypeName reads it; the result
    ''' is "New ODBC".
    ''' </summary>
    Public Sub New()
        _TypeName = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.ODBC
        _SourceFieldListDerivation = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromConnection
        _TargetFieldListDerivation = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromConnection
        ObjectName = "New " & TypeName
    End Sub

    <System.ComponentModel.Category("ODBC")>
    <System.ComponentModel.DisplayName("ODBC Connection")>
    <System.ComponentModel.Description("Choose a sample ODBC string above and change the parameters accordingly")>
    <System.ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property ODBCConn As BLC_ODBC
        Set(value As BLC_ODBC)
            ' Called while _ODBCConn still holds the previous connection, so both new and old are
            ' passed before the field is overwritten; swapping these two lines would pass the new
            ' value twice.
            UpdateMyChildsParents(value, _ODBCConn)
            _ODBCConn = value
        End Set
        Get
            Return _ODBCConn
        End Get
    End Property

    ''' <summary>
    ''' A value whose trimmed text starts with "{" switches Import and Export to stored-procedure
    ''' mode; anything else is used as a table name in a generated SELECT.
    ''' </summary>
    <System.ComponentModel.Category("ODBC")>
    <System.ComponentModel.DisplayName("ODBC Table or Stored Procedure")>
    <System.ComponentModel.Description("Name of the ODBC Table or Stored Procedure within the ODBC Database. It may need to contain the Domain/Schema name as well. E.g. dbo.Table. If supported, the dropdown will retrieve a list of these tables. You may also use search patterns on the table names. (Do not include the schema in the search in this case). For Stored Procedures, include command within brackets. e.g. {SP_get_User(4)}")>
    <System.ComponentModel.TypeConverter(GetType(V_PropertyGridCombo_ODBC_Connections))>
    Public Property ODBCTableName As String

    <System.ComponentModel.Category("ODBC")>
    <System.ComponentModel.DisplayName("Generated Final Path")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' Expects ODBCConn to be assigned; the connection string and table name each pass
            ' through DXCP, giving text such as "DSN=Sales [dbo.Orders]".
            Return $"{DXCP(ODBCConn.ODBCConn.ConnectionString, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)} [{DXCP(ODBCTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)}]"
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property SourceFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _SourceFieldListDerivation
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property TargetFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _TargetFieldListDerivation
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return ODBCConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' Goes through the ODBCConn property rather than the field, so the re-parenting in its
            ' setter still runs.
            ODBCConn = value
        End Set
    End Property

#End Region

#Region "Table Implementation"

    ''' <summary>
    ''' Replaces any current connection with a fresh one via the setter, and returns that same
    ''' instance.
    ''' </summary>
    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ODBCConn = New BLC_ODBC
        Return ODBCConn
    End Function

    <System.Diagnostics.DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Base checks run first; the table-name check is reached only when they pass.
        If Await MyBase.Check(p_DeepCheck) = False Then Return False
        ' The name is tested after DXCP, so a name that resolves to empty fails here even if the
        ' raw property is filled.
        If DXC.NZ(DXCP(ODBCTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "ODBC Tablename is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function

    <System.Diagnostics.DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(ByVal CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' No wizard steps; always reports success.
        Return Await Task.FromResult(True)
    End Function

    <System.Diagnostics.DebuggerStepThrough>
    Public Overrides Async Function Import(ByVal p_Mode As _BLT_Table_BaseClass.EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of DataTable)
        ' Created up front so the caught-exception path returns an empty or partly filled table;
        ' only a failed connect returns Nothing.
        Dim _dt As New DataTable

        Try
            ' The connection must be open before the command is built, because the driver name
            ' used to pick the dialect is read from it.
            If Not ODBCConn.Connect(False, "") = True Then
                DXstatus.Add(C_Message.Level.xError, "Unable to connect to ODBC datasource", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If

            Using _sqlcmd As New System.Data.Odbc.OdbcCommand
                _sqlcmd.Connection = ODBCConn.ODBCConn
                _sqlcmd.CommandTimeout = DX.ScriptWorker.ConnectionTimeOutInSeconds

                Dim _SQLp As BLD_SQLParts
                Dim _sp As String
                ' Select Case True takes the first true case: MySQL drivers get the MySQL dialect
                ' and "CALL ", every other driver gets SQL Server and "EXEC ".
                Select Case True
                    Case BLC_ODBC.IsMySQLDriver(_sqlcmd.Connection.Driver)
                        _SQLp = New BLD_SQLParts(MyScript, BLD_SQLParts.DBProvider.MySQL)
                        _sp = "CALL " ' CALL STOREDPROCEDURE(parameterlist)
                    Case Else
                        _SQLp = New BLD_SQLParts(MyScript, BLD_SQLParts.DBProvider.MSSQLServer)
                        _sp = "EXEC " ' EXEC @return_value = [dbo].[sp_GetDisplayForm] @TableOwner = N'dbo', @TableName = N'Suppliers', @DisplayForm = , @UserEmail = NULL
                End Select

                ' In GetFields mode the field list is emptied before the command is built.
                If p_Mode = EnumImportMode.GetFields Then Fields.Clear()
                ' Example: "{SP_get_User(4)}" loses its outer braces and becomes "EXEC
                ' SP_get_User(4)", or "CALL SP_get_User(4)" on a MySQL driver; Trim only strips
                ' braces from the two ends.
                If ODBCTableName.Trim.StartsWith("{"c) Then
                    _sqlcmd.CommandType = CommandType.StoredProcedure
                    _sqlcmd.CommandText = $"{_sp}{DXCP(ODBCTableName.Trim.Trim("{}".ToCharArray), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)}"
                Else
                    ' Otherwise the SELECT comes from BLD_SQLParts using this table's settings and
                    ' the mode, with FromFinal set from the resolved table name passed through GB.
                    _SQLp.GetPartsFromSourceTable(Me, p_Mode)
                    _SQLp.FromFinal = _SQLp.GB(DXCP(ODBCTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                    _sqlcmd.CommandText = _SQLp.SQLStatement
                End If

                Dim _da As New System.Data.Odbc.OdbcDataAdapter(_sqlcmd)
                _da.Fill(_dt)
                _da.Dispose()
            End Using
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Could not import ODBC table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            ' Runs on every exit, including the early Return Nothing, so the connection is not
            ' left open; the null test covers a connection object that was never created.
            If ODBCConn.ODBCConn IsNot Nothing Then
                If ODBCConn.ODBCConn.State = ConnectionState.Open Then ODBCConn.ODBCConn.Close()
            End If
        End Try
        ' Nothing else in the method is awaited, so all the work above runs synchronously before
        ' this returns.
        Return Await Task.FromResult(_dt)
    End Function

    <System.Diagnostics.DebuggerStepThrough>
    Public Overrides Async Function Export(ByVal p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of Boolean)
        Try
            If Not ODBCConn.Connect(False, "") = True Then
                DXstatus.Add(C_Message.Level.xError, "Unable to connect to ODBC datasource", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            Using _sqlcmd As New OdbcCommand
                _sqlcmd.Connection = ODBCConn.ODBCConn
                _sqlcmd.CommandTimeout = DX.ScriptWorker.ConnectionTimeOutInSeconds

                ' Unlike Import, the stored-procedure form here always uses "EXEC ", whatever the
                ' driver.
                If ODBCTableName.Trim.StartsWith("{"c) Then
                    _sqlcmd.CommandType = CommandType.StoredProcedure
                    _sqlcmd.CommandText = $"EXEC {DXCP(ODBCTableName.Trim.Trim("{}".ToCharArray), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)}"
                Else
                    ' The dialect is chosen only for the generated SELECT path.
                    Dim _SQLPG As BLD_SQLParts
                    Select Case True
                        Case BLC_ODBC.IsMySQLDriver(_sqlcmd.Connection.Driver)
                            _SQLPG = New BLD_SQLParts(MyScript, BLD_SQLParts.DBProvider.MySQL)
                        Case Else
                            _SQLPG = New BLD_SQLParts(MyScript, BLD_SQLParts.DBProvider.MSSQLServer)
                    End Select
                    _SQLPG.GetPartsFromSourceTable(Me, p_mode)
                    _SQLPG.FromFinal = _SQLPG.GB(DXCP(ODBCTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
                    _sqlcmd.CommandText = _SQLPG.SQLStatement
                End If
                Dim Da As New OdbcDataAdapter(_sqlcmd)

                ' The builder derives its UPDATE from SelectCommand, so that query must return a
                ' primary key or unique column, or GetUpdateCommand throws and the Catch below
                ' reports failure.
                Da.SelectCommand = New OdbcCommand(_sqlcmd.CommandText, _sqlcmd.Connection)
                Dim _CB As New OdbcCommandBuilder(Da)
                Da.UpdateCommand = _CB.GetUpdateCommand()

                ' Update sends only rows whose RowState is not Unchanged, so unchanged rows from
                ' GetData cause no statements; the table is disposed once written.
                Using dt As DataTable = Await GetData(p_mode)
                    Da.Update(dt)
                End Using
            End Using
        Catch ex As Exception
            ' Logged with the same text as Import's failure, then False is returned after Finally
            ' closes the connection.
            DXstatus.Add(C_Message.Level.xError, "Could not import ODBC table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            If ODBCConn.ODBCConn IsNot Nothing Then
                If ODBCConn.ODBCConn.State = ConnectionState.Open Then ODBCConn.ODBCConn.Close()
            End If
        End Try
        ' True means the whole write ran with no exception.
        Return Await Task.FromResult(True)
    End Function

#End Region

End Class
