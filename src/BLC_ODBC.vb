' Wraps an ODBC data source as a DX connection object whose connection string and password live in
' the base class's property store under "EncryptedConnectionString" and "EncryptedPassword", the
' same keys the constructor registers as user parameters. Connect resolves the stored string
' through DXCP, appends the password part, and opens an OdbcConnection held in a WithEvents field,
' so server info messages reach InfoMessageHandler. GetAvailableTables calls Connect itself and
' caches the table schema per resolved connection string. ODBC failures are written to DXstatus,
' and the methods return False, Nothing or a partial list.
Imports System.Data.Odbc

Public Class BLC_ODBC
    Inherits _BLC_Connection_BaseClass

#Region "Base Parameter List"
    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCODBC"
    ''' <summary>
    ''' Copied into _Typename by the constructor, so TypeName and the default ObjectName "New ODBC"
    ''' come from it.
    ''' </summary>
    Public Const ConstTypeName As String = "ODBC"
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DisplayName("ODBC Connectionstring")>
    <ComponentModel.Category("ODBC")>
    <ComponentModel.TypeConverter(GetType(V_PropertyGridCombo_ODBC_Connections))>
    <System.ComponentModel.Description("Enter and ODBC Connectionstring here. There are several sample strings in the dropdown list that can be used to connect to the ODBC servers.")>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Property SEC___ConnectionString As String
        Get
            ' No backing field: reads and writes go through the base class's property store under
            ' one key. The value comes back as stored, and callers that need it resolved pass it
            ' through DXCP, as Check and Connect do.
            Return GetConnectionPropertiesfromCloud("EncryptedConnectionString")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedConnectionString", value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' This connection type has no generated path to show, so it returns Nothing.
            Return Nothing
        End Get
    End Property

#End Region

    <System.ComponentModel.Browsable(False)>
    <ComponentModel.DisplayName("Autoexecution #DX Statement for Password")>
    <ComponentModel.Category("ODBC")>
    <System.ComponentModel.Description("Do not enter password here! This is the #DX Statement that retrieves the Password for the SAP User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it.")>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Property PWDDXSTatement As String
        Get
            ' The code only stores and returns the text under "EncryptedPassword". Connect appends
            ' it to the connection string without DXCP resolution.
            Return GetConnectionPropertiesfromCloud("EncryptedPassword")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPassword", value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            ' Same value as PWDDXSTatement; Connect and GetDXObjectProperty read the password
            ' through this alias.
            Return PWDDXSTatement
        End Get
    End Property

    Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        ' Tokens are upper-cased first, so "ConnectionString" and "connectionstring" both match.
        ' The connection string is returned as stored, without the DXCP resolution that Connect
        ' applies.
        Select Case DXS.Token.ToUpper
            Case "CONNECTIONSTRING"
                Return SEC___ConnectionString

            Case "ENCRYPTEDPASSWORD"
                ' This returns the password as entered in the connection's parameters.
                Return Jelszo

            Case Else
                ' Unknown tokens set the statement's status to Failed as well as returning
                ' Nothing.
                DXS.ResolutionStatus = DXStatement.EnumResolutionStatus.Failed
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on InfoMessageHandler follows whichever
    ''' OdbcConnection Connect assigns here. Assigning Nothing detaches the handler from the
    ''' previous instance.
    ''' </summary>
    Friend WithEvents ODBCConn As OdbcConnection

    Public Sub New()
        MyBase.New
        _Typename = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.ODBC
        ConnectionType = EnumConnectiontype.ODBC
        ConnectionKind = EnumConnectionKind.LocalDatabase

        ' The parameter names are the keys the connection string and password properties read.
        UserParameterList = {New ParameterKeyPair With {.Name = "EncryptedConnectionString", .ParameterMetadata = New SDParameterMetadata With {.Caption = "ODBC Connection String", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
                    New ParameterKeyPair With {.Name = "EncryptedPassword", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Password part of the Connection String (e.g. Pwd=...)", .ParameterType = BL_USERConstants.EnumInputType.DXPassword.ToString, .Required = False, .DefaultValue = ""}}}.ToList

        ObjectName = "New " & TypeName
    End Sub

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' The string is resolved with secure properties included before the test, so a value that
        ' resolves to blank or whitespace fails just like an empty one. No connection is
        ' attempted.
        If Trim(DXCP(SEC___ConnectionString, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)) = "" Then
            DXstatus.Add(C_Message.Level.xError, "ODBC ConnectionString is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' MySQL's driver (name starting with lowercase "myodbc") and MariaDB's ("maodbc.dll", "libmaodbc.so")
    ''' take MySQL syntax; every other driver takes SQL Server syntax.
    ''' </summary>
    Public Shared Function IsMySQLDriver(Driver As String) As Boolean
        ' For example, "myodbc8w.dll" and "libmaodbc.so" give True. "MyODBC" gives False because
        ' the prefix test is case-sensitive, and "sqlsrv32.dll" gives False.
        Return Driver.StartsWith("myodbc", StringComparison.CurrentCulture) OrElse Driver.Contains("maodbc")
    End Function

    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        Try
            ' Clearing the field first means that if the OdbcConnection constructor throws,
            ' ODBCConn is left as Nothing rather than as the previous connection.
            ODBCConn = Nothing
            ' The password part from Jelszo is appended after a semicolon. For example,
            ' "DSN=Sales" and "Pwd=secret" become "DSN=Sales;Pwd=secret".
            ODBCConn = New OdbcConnection(String.Join(";", DXCP(SEC___ConnectionString, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), Jelszo))
            ODBCConn.ConnectionTimeout = DX.ScriptWorker.ConnectionTimeOutInSeconds
            ODBCConn.Open()
            ' After Open, the Open state returns True and the Closed state gets a second Open.
            ' Broken or any other state is logged and returns False.
            Select Case ODBCConn.State
                Case ConnectionState.Open
                Case ConnectionState.Closed
                    ODBCConn.Open()
                Case ConnectionState.Broken
                    DXstatus.Add(C_Message.Level.xError, "ODBC Connection is broken. ", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                Case Else
                    DXstatus.Add(C_Message.Level.xError, "ODBC Connection is broken. ", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
            End Select
            Return True
        Catch oex As OdbcException
            ' Every error code is logged with the same message plus the exception's full text, and
            ' the method returns False. Exceptions other than OdbcException are not caught here.
            Select Case oex.ErrorCode
                Case 9999
                    DXstatus.Add(C_Message.Level.xError, "Unable to Connect to ODBC Data Source", oex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Case 18495
                    DXstatus.Add(C_Message.Level.xError, "Unable to Connect to ODBC Data Source", oex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Case Else
                    DXstatus.Add(C_Message.Level.xError, "Unable to Connect to ODBC Data Source", oex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End Select
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Caps the list from GetAvailableTables. The test runs after each add and uses &gt;, so at
    ''' most 1001 names come back.
    ''' </summary>
    Private Const Const_max_tables As Integer = 1000

    ''' <summary>
    ''' The resolved connection string that resp_id_dt was read with. Together they cache the
    ''' schema, so GetAvailableTables reconnects only when the string changes or nothing is cached
    ''' yet.
    ''' </summary>
    Dim rememberconn As String
    Dim resp_id_dt As DataTable

    Public Function GetAvailableTables(p_pattern As String) As List(Of String)
        Dim retval As New List(Of String)
        Dim p_t As String = ""
        Dim selPattern As String = "*"
        Try
            If DXCP(SEC___ConnectionString, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing) <> rememberconn Or resp_id_dt Is Nothing Then
                rememberconn = DXCP(SEC___ConnectionString, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)
                ' Connect reports its own failures to DXstatus. An exception from GetSchema is
                ' logged by the Catch below, and an empty list is returned.
                Connect(False)
                resp_id_dt = ODBCConn.GetSchema(OdbcMetaDataCollectionNames.Tables)
            End If
            ' A pattern is used only if it contains "*". Nothing, "" or "Orders" fall back to "*",
            ' which matches every table.
            If p_pattern IsNot Nothing AndAlso p_pattern.Contains("*") Then
                selPattern = p_pattern
            End If

            ' DataTable.Select treats * as a wildcard, and single quotes are doubled for its
            ' expression syntax. For example, "Cust'*" becomes TABLE_NAME LIKE 'Cust''*'.
            For Each row As DataRow In resp_id_dt.Select("TABLE_NAME LIKE '" & selPattern.Replace("'", "''") & "'")
                ' Entries are schema-qualified: schema "dbo" and table "Orders" give "dbo.Orders".
                ' A null schema turns into an empty string, giving ".Orders".
                p_t = row("TABLE_SCHEM").ToString & "." & row("TABLE_NAME").ToString
                Select Case p_t
                    Case "master", "sysdb", "model", "tempdb", "msdb"
                    Case Else
                        retval.Add(p_t)
                        If retval.Count > Const_max_tables Then Exit For
                End Select
            Next
        Catch ex As Exception
            ' Names collected before the exception are still returned.
            DXstatus.Add(C_Message.Level.xError, "ODBC Command could not be executed. ", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return retval

    End Function

    Public Sub InfoMessageHandler(sender As Object, e As OdbcInfoMessageEventArgs) Handles ODBCConn.InfoMessage
        Dim mymessage As String = ""
        For Each infoError As OdbcError In e.Errors
            ' Joining onto the running text puts a line feed before each message, so messages "A"
            ' and "B" give vbLf & "A" & vbLf & "B".
            mymessage = String.Join(vbLf, mymessage, infoError.Message)
        Next
        ' All messages from one event go into a single information entry.
        DXstatus.Add(C_Message.Level.xInformation, "Messages from the ODBC Server", mymessage, C_Message.InteractionLevel.TechnicalSilent)
    End Sub
End Class
