' Manages SQL Server LocalDB databases and the LocalDB instance they live in. A connection object
' holding a DatabaseName can create, attach, bring online, take offline, measure, query and delete
' its database. Shared members check, create, empty and remove the instance named in
' ScriptWorker.SQLInstanceName. Every SQL call opens its own SqlConnection through
' GetSQLConnection, which targets either the object's database or master. Statements that create,
' alter or drop databases go through RunSQLCommandNonQueryOnMaster, and instance-level work runs
' the sqllocaldb command-line tool as a child process. Most failures are logged to a status list
' and come back as False or Nothing rather than as exceptions.
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel
Imports System.Xml.Serialization


Partial Public Class BLC_SQLLocalDB
    Inherits _BLC_Connection_BaseClass

    ''' <summary>
    ''' Results of CheckMyInternalSQLServer, which tests in this order: not a LocalDB connection,
    ''' tool not installed, instance missing, connection failure, leftover user databases, or an
    ''' unexpected exception (unknown_error).
    ''' </summary>
    Public Enum SQLServerInstanceState
        ok
        NotSqlLocalDb
        SqlLocalDb_Running
        SqlLocalDb_ok_but_OrphanedDatabasesMayExist
        SqlLocalDb_Not_Installed
        SqlLocalDb_InstanceMissingOrUnavailable
        SqlLocalDb_UnableToConnectToInstance
        unknown_error
    End Enum

    ''' <summary>
    ''' Returns the constant below for every instance; the attributes hide it from the property
    ''' grid, JSON and XML serialization.
    ''' </summary>
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore, XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCSQL"
    Public Const ConstTypeName As String = "SQLLocalDB"
    ''' <summary>
    ''' Backing fields for the overridden read-only properties; the constructor sets each of them
    ''' once.
    ''' </summary>
    Protected _Typename As String
    Protected _Version As String
    Protected _image As Image
    Protected _ConnectionType As EnumConnectiontype
    Protected _ConnectionKind As EnumConnectionKind
    Protected _UserParameterList As List(Of ParameterKeyPair)
    ''' <summary>
    ''' String.Format templates that take the database name as {0}. ROLLBACK IMMEDIATE rolls back
    ''' other sessions' open transactions at once, so the ALTER does not wait for them to finish.
    ''' </summary>
    Private Const TSQLTakeDBOffline As String = "ALTER DATABASE [{0}] SET OFFLINE WITH ROLLBACK IMMEDIATE"
    ''' <summary>
    ''' Forcing SINGLE_USER first cuts off other connections, because DROP DATABASE fails while
    ''' other sessions still use the database.
    ''' </summary>
    Private Const ConstDeleteDatabase_DisconnectUsers As String = "ALTER DATABASE [{0}] SET SINGLE_USER WITH ROLLBACK IMMEDIATE"
    Private Const ConstDeleteDatabase_DeleteHistory As String = "EXEC msdb.dbo.sp_delete_database_backuphistory @database_name = @DatabaseName"
    ''' <summary>
    ''' The name sits inside brackets as an identifier; callers pass it to String.Format as {0}.
    ''' </summary>
    Private Const ConstDeleteDatabase_DROPDB As String = "DROP DATABASE [{0}]"
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False), XmlIgnore, System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Browsable(False), XmlIgnore> Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property
    <System.Text.Json.Serialization.JsonIgnore, Browsable(False), XmlIgnore> Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property
    <System.Text.Json.Serialization.JsonIgnore, Browsable(False), XmlIgnore> Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the database inside the LocalDB instance. It becomes the Initial Catalog of the
    ''' object's connections and the {0} of the SQL templates. An empty value makes CreateDB
    ''' generate a name and makes BringDBOnline return False.
    ''' </summary>
    <DisplayName("Database Name"), Category("Local Data"), Description("Name of the Local SQL Server Database"), TypeConverter(GetType(V_PropertyGridCombo_SQLLOCALDB_Databases))>
    Public Property DatabaseName As String

    ''' <summary>
    ''' Returns Nothing for every instance; the attributes keep it out of both serializers.
    ''' </summary>
    <XmlIgnore, System.Text.Json.Serialization.JsonIgnore, DisplayName("Final Generated Path")>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the physical_name column of sys.database_files, the file paths of the object's own
    ''' database. If the query failed, it returns Nothing; RunSQLCommandForDataTable has already
    ''' logged the error on this object.
    ''' </summary>
    Public Async Function DBGetPhyisicalFilePaths() As Task(Of List(Of String))
        ' The Using block disposes the DataTable once the paths have been copied out as strings.
        Using dt = Await Me.RunSQLCommandForDataTable(Me, "SELECT * FROM sys.database_files;")
            If dt Is Nothing Then Return Nothing

            Dim l As New List(Of String)

            For Each r As DataRow In dt.Rows
                l.Add(r("physical_name").ToString)
            Next
            Return (l)
        End Using
    End Function

    ''' <summary>
    ''' Builds a connection string by putting InstanceName in place of the &lt;DX_LOCAL&gt;
    ''' placeholder in InternalDBConn and appending an Initial Catalog. Single quotes in the
    ''' database name are doubled because the value sits inside quotes, so O'Brien becomes
    ''' 'O''Brien'.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString(InstanceName As String, DatabaseName As String) As String
        Get

            ' A Nothing database name selects master. The shared administrative helpers rely on
            ' this so they can work on databases that do not exist yet or are offline.
            If DatabaseName Is Nothing Then Return $"Data Source={DX.ScriptWorker.InternalDBConn.Replace("<DX_LOCAL>", InstanceName)};Initial Catalog='master'"
            Return $"Data Source={DX.ScriptWorker.InternalDBConn.Replace("<DX_LOCAL>", InstanceName)};Initial Catalog='{DatabaseName.Replace("'", "''")}'"
        End Get
    End Property

    ''' <summary>
    ''' Sets the fixed type metadata, an empty parameter list and an empty DatabaseName, so a new
    ''' object has no database until CreateDB names one.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me._Typename = BLC_SQLLocalDB.ConstTypeName
        Me._Version = "2016/001"
        Me._image = My.Resources.SDResources.Local_Data
        Me.ConnectionType = EnumConnectiontype.SQLLocalDB
        Me.ConnectionKind = EnumConnectionKind.LocalDatabase
        Me.UserParameterList = New List(Of ParameterKeyPair)

        Me.DatabaseName = ""


        ' Reads TypeName, so it must run after _Typename is set. The result, New SQLLocalDB, is
        ' also the prefix that NewDBName later uses.
        Me.ObjectName = "New " & Me.TypeName
    End Sub


    ''' <summary>
    ''' Returns the bytes in use by the object's database: database_size minus unallocated space
    ''' from sp_spaceused, each converted by SizetoBytes. For example, 16.00 MB and 2.00 MB give
    ''' 16777216 - 2097152 = 14680064. It returns Nothing and logs on this object when there are no
    ''' rows or any exception occurs, including a failed connection from GetSQLConnection.
    ''' </summary>
    Public Async Function GetSize() As Task(Of Long?)
        Try
            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using cn = Await GetSQLConnection(Me, ct.Token)
                    Using cmd As SqlCommand = cn.CreateCommand()
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "sp_spaceused"
                        ' Only the first row is read. Called with no arguments, sp_spaceused
                        ' returns database_size and unallocated space in the first row of its
                        ' first result set.
                        Dim r As SqlDataReader = cmd.ExecuteReader
                        If r.HasRows = False Then
                            Me.DXstatus.Add(C_Message.Level.xError, "Could not query Database", C_Message.InteractionLevel.TechnicalSilent)
                            Return Nothing
                        Else
                            Dim s As Long
                            r.Read()
                            ' Both values are rounded to whole units by SizetoBytes before
                            ' subtracting, so the result is only as exact as those units.
                            s = SizetoBytes(r("database_size").ToString) - SizetoBytes(r("unallocated space").ToString)
                            Return s
                        End If

                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim exSQL = ex
            Me.DXstatus.Add(C_Message.Level.xError, "Database Error", exSQL.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True without contacting the server, whatever p_DeepCheck is.
    ''' </summary>
    Public Overloads Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function


    ''' <summary>
    ''' Always throws NotImplementedException. The methods in this class open connections through
    ''' the shared GetSQLConnection instead.
    ''' </summary>
    <DXNotYetImplemented>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        Throw New NotImplementedException("Use SharedConnect instead")
    End Function


#Region "Shared Open and dispose connection methods"


    ''' <summary>
    ''' Opens and returns a new SqlConnection on the instance in ScriptWorker.SQLInstanceName: to
    ''' master when DXConnection is Nothing, otherwise to that object's DatabaseName. The caller
    ''' owns the connection and must dispose it; every caller here does so with Using. The method
    ''' never returns Nothing. Any failure is logged to the shared status list and then thrown as an
    ''' Aborting process exception, which each caller's own Catch block handles.
    ''' </summary>
    Public Overloads Shared Async Function GetSQLConnection(ByVal DXConnection As BLC_SQLLocalDB, CT As Threading.CancellationToken) As Task(Of SqlConnection)

        Dim cnNoDB As Boolean = (DXConnection Is Nothing)
        Dim cn As SqlConnection = Nothing

        Try


            If cnNoDB = True Then
                cn = New SqlConnection(BLC_SQLLocalDB.ConnectionString(DX.ScriptWorker.SQLInstanceName, Nothing))
                Await cn.OpenAsync(CT)
                Return cn
            Else
                cn = New SqlConnection(BLC_SQLLocalDB.ConnectionString(DX.ScriptWorker.SQLInstanceName, DXConnection.DatabaseName))
                Await cn.OpenAsync(CT)
                Return cn
            End If

        Catch ex As SqlException

            ' A SqlException is logged with its error code and then falls out of the Try block to
            ' the dispose-and-throw below, so both Catch branches end the same way.
            Dim ex2 As SqlException = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to connect To SQL Server SQL Error code: {ex2.ErrorCode}: {ex2.ToString}",
                                     If(ex2.InnerException IsNot Nothing, ex2.InnerException.ToString, ""), C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            Dim ex2 As Exception = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to connect To SQL Server  {ex2.ToString}", If(ex2.InnerException IsNot Nothing, ex2.InnerException.ToString, ""), C_Message.InteractionLevel.TechnicalSilent)
            If cn IsNot Nothing Then cn.Dispose()
            Throw New Exception("Aborting process")
        End Try

        ' Reached only from the SqlException branch, because both success paths return inside the
        ' Try block.
        If cn IsNot Nothing Then cn.Dispose()
        Throw New Exception("Aborting process")
    End Function

#End Region


    ''' <summary>
    ''' Appends a new GUID, in its 36-character hyphenated form, to at most the first 25 characters
    ''' of ObjectName, so each call gives a different name. For example, New SQLLocalDB (14
    ''' characters) gives a 50-character name. Because ObjectName may contain spaces, quotes or
    ''' brackets, callers escape the result.
    ''' </summary>
    Public Function NewDBName() As String
        Return Microsoft.VisualBasic.Left(Me.ObjectName, 25) & System.Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' Creates the object's database, first generating a name when DatabaseName is empty. It runs
    ''' through the master helper because the database does not exist yet to connect to.
    ''' BringDBOnline later looks for the primary file at the same path when it re-attaches. Any
    ''' failure is logged and returns False.
    ''' </summary>
    Public Overridable Async Function CreateDB() As Task(Of Boolean)
        Try


            ' A generated name is stored on the object, so later calls such as DeleteDB or
            ' BringDBOnline target the same database.
            If DXC.NZ(Me.DatabaseName, "") = "" Then
                Me.DatabaseName = Me.NewDBName
            End If

            Dim locdir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' Only the data file is named. With no LOG ON clause, SQL Server chooses the log
            ' file's name and location itself.
            Dim locfile As String = FileIO.FileSystem.CombinePath(locdir, Me.DatabaseName) & ".mdf"
            ' The ] character is doubled inside the bracketed name, and ' is doubled inside
            ' the N'...' and file-name literals. The .mdf file is placed directly in the
            ' local application data folder under the database name.
            Dim sqlString As String = String.Format("CREATE Database [{0}] ON (Name= N'{1}', FileName='{2}') ", Me.DatabaseName.Replace("]", "]]"), Me.DatabaseName.Replace("'", "''"), locfile.Replace("'", "''"))
            ' RunSQLCommandNonQueryOnMaster has already logged the SQL error when this is False;
            ' the message here adds which database was meant.
            If Await RunSQLCommandNonQueryOnMaster(sqlString) = True Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"New Internal Database has been created ( {Me.DatabaseName} )", C_Message.InteractionLevel.TechnicalSilent)
                Return True
            Else
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Could not create Internal Database ( {Me.DatabaseName} )", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If


        Catch ex As Exception
            Dim exSQL = ex
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to create Database", exSQL.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries SET ONLINE through master and, if that fails, re-attaches from the expected .mdf path.
    ''' Returns True only when one of the two steps succeeded.
    ''' </summary>
    Public Overridable Async Function BringDBOnline() As Task(Of Boolean)

        Try

            ' Without a usable name, False is returned before any SQL is sent.
            If DXC.NZ(Me.DatabaseName, "") = "" Then Return False

            ' The name is escaped for the bracketed identifier. If SET ONLINE fails, the
            ' database is re-attached from its primary file.
            If Await RunSQLCommandNonQueryOnMaster($"ALTER DATABASE [{Me.DatabaseName.Replace("]", "]]")}] SET ONLINE") = True Then
                Me.DXstatus.Add(C_Message.Level.xInformation, "Database is Online ", Me.DatabaseName, C_Message.InteractionLevel.TechnicalSilent)
                Return True
            Else
                ' Refers to this same object, so AttachDB uses this object's DatabaseName for the
                ' re-attached database.
                Dim DBReAttach = Me
                ' The database cannot be asked for its files, so it is re-attached from the primary
                ' file CreateDB made for it. With no such file, AttachDB logs "No Database files
                ' are specified" and returns False.
                Dim phyList As List(Of String) = {FileIO.FileSystem.CombinePath(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Me.DatabaseName) & ".mdf"}.Where(AddressOf IO.File.Exists).ToList
                Return Await DBReAttach.AttachDB(phyList)
            End If

        Catch ex As Exception
            Dim frmEx = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to bring Database online.", frmEx.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

    End Function

    Public Shared Async Function GrantAccess(server As String, windowsAccount As String, Optional serverRole As String = Nothing) As Task(Of Boolean)

        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using cn = Await GetSQLConnection(Nothing, ct.Token)
                    ' Grant login + membership in sysadmin to our MSI’s Windows account
                    Dim sb As New System.Text.StringBuilder()
                    ' Copies @p0 into a sysname variable, so the existence test and QUOTENAME use
                    ' the same value.
                    sb.AppendLine("DECLARE @login sysname = @p0;")
                    ' The login is created only when no server principal already has that name, so
                    ' repeated calls do not fail on an existing login.
                    sb.AppendLine("IF NOT EXISTS (SELECT * FROM sys.server_principals WHERE name = @login)")
                    sb.AppendLine("BEGIN")
                    ' CREATE LOGIN does not accept a variable as the login name, so the statement
                    ' is built as text, with QUOTENAME bracketing the name, and run with EXEC.
                    sb.AppendLine("    DECLARE @stmt nvarchar(max) = N'CREATE LOGIN ' + QUOTENAME(@login) + N' FROM WINDOWS;';")
                    sb.AppendLine("    EXEC (@stmt);")
                    sb.AppendLine("END")

                    If Not String.IsNullOrWhiteSpace(serverRole) Then
                        ' e.g. "sysadmin" for full local DB rights; or "dbcreator" for create DB
                        sb.AppendLine("DECLARE @stmt2 nvarchar(max) = N'ALTER SERVER ROLE ' + QUOTENAME(@p1) + N' ADD MEMBER ' + QUOTENAME(@login) + N';';")
                        ' Errors from the role change, such as an unknown role, are raised
                        ' to the caller, so the method returns False.
                        sb.AppendLine("EXEC (@stmt2);")
                    End If

                    Using cmd As New SqlCommand(sb.ToString, cn)
                        cmd.Parameters.AddWithValue("@p0", windowsAccount)
                        ' @p1 is added only in the same case that put the role statement into the
                        ' batch, so the parameter list always matches the text.
                        If Not String.IsNullOrWhiteSpace(serverRole) Then cmd.Parameters.AddWithValue("@p1", serverRole)
                        ' Runs synchronously on the open connection. Any SQL error jumps to the
                        ' Catch block, which logs only the message and returns False.
                        cmd.ExecuteNonQuery()
                    End Using

                End Using
            End Using

            Return True
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to grant access to Database Instance{ex.Message}", C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Attaches existing files as the object's database with CREATE DATABASE ... FOR ATTACH on
    ''' master, one FILENAME entry per path. For example, the single path D:\a.mdf gives CREATE
    ''' Database [Name] ON (FILENAME = 'D:\a.mdf') FOR ATTACH; two paths are joined by a comma.
    ''' Returns False with a log entry for a Nothing or empty list, a failed statement or an
    ''' exception.
    ''' </summary>
    Public Async Function AttachDB(NewDBFilePaths As List(Of String)) As Task(Of Boolean)
        Try

            If NewDBFilePaths Is Nothing OrElse NewDBFilePaths.Count = 0 Then
                Me.DXstatus.Add(C_Message.Level.xError, "No Database files are specified", Me.DatabaseName, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            Dim sqlstring As String = "CREATE Database [{0}] ON {1} FOR ATTACH"


            ' The ] character is doubled inside the bracketed name, and ' is doubled inside each
            ' FILENAME literal, so names and paths containing them still form valid SQL.
            If Await RunSQLCommandNonQueryOnMaster(String.Format(sqlstring, If(Me.DatabaseName, "").Replace("]", "]]"), String.Join(",", NewDBFilePaths.Select(Function(x) $"(FILENAME = '{x?.Replace("'", "''")}')")))) = True Then
                Me.DXstatus.Add(C_Message.Level.xInformation, "Database has been attached", Me.DatabaseName, C_Message.InteractionLevel.TechnicalSilent)
            Else
                ' Every failed statement is reported as missing files at abort level, whatever the
                ' cause; RunSQLCommandNonQueryOnMaster has already logged the actual SQL error.
                Me.DXstatus.Add(C_Message.Level.xAbort, "Database files could not be found", Me.DatabaseName, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Return True

        Catch ex As Exception
            Dim frmEx = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to bring Database online.", frmEx.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the object's database OFFLINE from master and returns the helper's result. SQL errors
    ''' are logged inside that helper, so this Catch block only sees other exceptions.
    ''' </summary>
    Public Overridable Async Function TakeDBOffline() As Task(Of Boolean)
        Try


            Return Await RunSQLCommandNonQueryOnMaster(String.Format(TSQLTakeDBOffline, Me.DatabaseName))


        Catch ex As Exception
            Dim exFRM = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to take Database {Me.DatabaseName} offline.", exFRM.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the object's database in three steps on master: force single-user mode to cut off
    ''' other sessions, delete its msdb backup history, then DROP DATABASE. The first two steps are
    ''' best effort; their outcomes do not affect the return value, and their exceptions are only
    ''' logged. The result depends on the DROP alone. For a database that is online, DROP DATABASE
    ''' also deletes its files.
    ''' </summary>
    Public Async Function DeleteDB() As Task(Of Boolean)

        Try
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Deleting Database {Me.DatabaseName}", C_Message.InteractionLevel.TechnicalSilent)
            Dim B_discon = False
            Try
                ' Disconnect users
                B_discon = Await RunSQLCommandNonQueryOnMaster(String.Format(ConstDeleteDatabase_DisconnectUsers, Me.DatabaseName))
            Catch ex As Exception
                Dim exDB = ex
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Unable to Disconnect Users from database", exDB.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End Try
            Dim B_delhis As Boolean
            Try
                B_delhis = Await RunSQLCommandNonQueryOnMaster(ConstDeleteDatabase_DeleteHistory, {New KeyValuePair(Of String, String)("@DatabaseName", Me.DatabaseName)}.ToList)
            Catch ex As Exception
                Dim exDB = ex
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Unable to Delete History of database", exDB.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End Try
            Dim B_dropDB = Await RunSQLCommandNonQueryOnMaster(String.Format(ConstDeleteDatabase_DROPDB, Me.DatabaseName))
            ' The deletion counts as successful exactly when the DROP statement succeeded.
            Dim B_deletefiles = B_dropDB
            If B_deletefiles Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Database successfully deleted {Me.DatabaseName}", C_Message.InteractionLevel.TechnicalSilent)
                Return True
            End If
        Catch ex As Exception
            Dim sqlex = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to delete {Me.DatabaseName}", sqlex, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        ' Reached when the DROP returned False or an exception escaped the outer Try block.
        Return False
    End Function

    ''' <summary>
    ''' Lists the names of the user databases on the instance that Connection points to, leaving out
    ''' the four system databases. Connection must already be open, and it stays open for the
    ''' caller. Unlike most methods here, this one rethrows after logging, so
    ''' CheckMyInternalSQLServer and RemoveDXSQlServerDatabases handle the failure in their own
    ''' Catch blocks.
    ''' </summary>
    Public Shared Async Function GetAvailableDatabases(Connection As SqlConnection) As Task(Of List(Of String))

        Const sqlCheckDatabase As String = "SELECT name from sys.databases Where name NOT IN ('master','model','msdb','tempdb') "

        Dim l As New List(Of String)()

        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Getting Database names: {sqlCheckDatabase}", C_Message.InteractionLevel.TechnicalSilent)

        Try


            Using CmdCHK As New SqlCommand(sqlCheckDatabase, Connection)

                Using dr As SqlDataReader = Await CmdCHK.ExecuteReaderAsync

                    ' Column 0 is the name column, the only column selected; an empty instance
                    ' gives an empty list.
                    While dr.Read
                        l.Add(dr(0).ToString)
                    End While

                End Using
            End Using
            Return l
        Catch ex As Exception
            Dim exsql = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unexpected SQL Connection error", exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Returns schema-qualified names such as dbo.Customers for the object's database, taken from
    ''' the connection's Tables schema collection. With SqlClient, that collection lists views as
    ''' well as base tables. Returns an empty list when there are none, and Nothing after logging on
    ''' this object when an error occurs.
    ''' </summary>
    Public Async Function GetAvailableTables(Optional p_pattern As String = Nothing) As Task(Of List(Of String))
        Dim tableNames As List(Of String)

        Try

            tableNames = New List(Of String)()

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using CN As SqlConnection = Await GetSQLConnection(Me, ct.Token)
                    Dim table As DataTable = CN.GetSchema("Tables")
                    For Each row As DataRow In table.Rows
                        tableNames.Add(row.Field(Of String)("TABLE_SCHEMA") & "." & row.Field(Of String)("TABLE_NAME"))
                    Next row
                End Using
            End Using


            Return tableNames


        Catch ex As Exception
            Dim exSQL = ex

            Me.DXstatus.Add(C_Message.Level.xError, "Unable to read table names", exSQL.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs CommandStr as a non-query on this object's own database and returns True when no
    ''' exception occurred. DXO only chooses where errors are logged: its status list when given,
    ''' otherwise the shared list, in both cases together with the failing command text.
    ''' </summary>
    Public Async Function RunSQLCommandNonQueryOnDB(DXO As _BL_GenericItem_Interface, CommandStr As String) As Task(Of Boolean)

        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using CN As SqlConnection = Await GetSQLConnection(Me, ct.Token)
                    Using cmd As SqlCommand = CN.CreateCommand()
                        ' This is the only helper here that sets CommandTimeout; the others keep
                        ' the SqlCommand default of 30 seconds.
                        cmd.CommandTimeout = DX.ScriptWorker.SQLTImeOutInSeconds
                        cmd.CommandText = CommandStr
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim exsql = ex

            If DXO IsNot Nothing Then
                DXO.DXstatus.Add(C_Message.Level.xError, $"SQL error {exsql.Message}", exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
                DXO.DXstatus.Add(C_Message.Level.xError, $"Faulty SQL Command: {CommandStr}", C_Message.InteractionLevel.TechnicalSilent)
            Else
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"SQL error {exsql.Message}", exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Faulty SQL Command: {CommandStr}", C_Message.InteractionLevel.TechnicalSilent)
            End If
            Return False
        End Try

        Return True


    End Function
    ''' <summary>
    ''' Shared helper that runs CommandStr against master on the current instance, so it works for
    ''' databases that do not exist yet, are offline or are being dropped. Parameters are added by
    ''' name as string values, which lets callers pass a database name without quoting it. Any
    ''' exception, including the connection failure thrown by GetSQLConnection, is logged at
    ''' end-user level and returns False.
    ''' </summary>
    Public Shared Async Function RunSQLCommandNonQueryOnMaster(CommandStr As String, Optional Parameters As List(Of KeyValuePair(Of String, String)) = Nothing) As Task(Of Boolean)

        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using CN As SqlConnection = Await GetSQLConnection(Nothing, ct.Token)

                    If CN Is Nothing Then Return False

                    Using cmd As SqlCommand = CN.CreateCommand()

                        cmd.CommandText = CommandStr
                        If Parameters IsNot Nothing Then
                            For Each p In Parameters
                                cmd.Parameters.AddWithValue(p.Key, p.Value)
                            Next
                        End If
                        ' The affected-row count is not checked, so DDL statements, which report
                        ' no rows, still count as success once they complete.
                        Dim rowCount As Integer = Await cmd.ExecuteNonQueryAsync()
                    End Using
                End Using

                Return True
            End Using

        Catch ex As Exception
            Dim ex2 = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"SQL error {ex2.Message}", ex2.InnerException, C_Message.InteractionLevel.EndUser)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the whole result of CommandStr on this object's own database into a new DataTable. The
    ''' Catch block writes to DXO's status list without checking it, so callers pass a non-Nothing
    ''' DXO; DBGetPhyisicalFilePaths passes the object itself. Returns Nothing after any error.
    ''' </summary>
    Public Async Function RunSQLCommandForDataTable(DXO As _BL_GenericItem_Interface, CommandStr As String, Optional UseMaster As Boolean = False) As Task(Of DataTable)

        Dim DT As DataTable
        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using CN As SqlConnection = Await GetSQLConnection(Me, ct.Token)
                    Using cmd As SqlCommand = CN.CreateCommand()
                        cmd.CommandText = CommandStr
                        Using DR As SqlDataReader = cmd.ExecuteReader()
                            DT = New DataTable
                            ' Load reads the reader to the end before it is disposed, so the table
                            ' stays usable after the connection closes.
                            DT.Load(DR)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim exsql = ex
            DXO.DXstatus.Add(C_Message.Level.xError, "SQL Error", exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
            DXO.DXstatus.Add(C_Message.Level.xError, "SQL Detail ", CommandStr, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

        Return DT


    End Function

    ''' <summary>
    ''' Runs CommandStr on the object's database and returns the first column of the first row
    ''' through ExecuteScalar, with optional string parameters added by name. It returns Nothing
    ''' both on error, after logging to DXO or the shared list, and when there are no rows. A SQL
    ''' NULL comes back as DBNull.Value instead.
    ''' </summary>
    Public Async Function RunSQLCommandForObject(DXO As _BL_GenericItem_Interface, CommandStr As String, Parameters As List(Of KeyValuePair(Of String, String))) As Task(Of Object)

        Dim o As Object
        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using CN As SqlConnection = Await GetSQLConnection(Me, ct.Token)
                    Using cmd As SqlCommand = CN.CreateCommand()
                        cmd.CommandText = CommandStr
                        If Parameters IsNot Nothing Then
                            For Each p In Parameters
                                cmd.Parameters.AddWithValue(p.Key, p.Value)
                            Next
                        End If

                        o = cmd.ExecuteScalar

                    End Using
                End Using
            End Using
        Catch ex As Exception
            Dim exsql = ex
            If DXO Is Nothing Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "SQL error" & exsql.ToString, exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "SQL Detail", CommandStr, C_Message.InteractionLevel.TechnicalSilent)
            Else
                DXO.DXstatus.Add(C_Message.Level.xError, "SQL error", exsql.ToString, C_Message.InteractionLevel.TechnicalSilent)
                DXO.DXstatus.Add(C_Message.Level.xError, "SQL Detail", CommandStr, C_Message.InteractionLevel.TechnicalSilent)
            End If


            Return Nothing
        End Try

        Return o


    End Function

    ''' <summary>
    ''' Converts a size text, a number followed by a unit as sp_spaceused writes it, into bytes. The
    ''' unit is what is left after removing digits and dots and trimming; the number is what is left
    ''' after removing everything else, parsed with the invariant culture so the dot is the decimal
    ''' point. CLng rounds to the nearest whole unit, halves to even, before multiplying, so 2.40 MB
    ''' gives 2097152 and 2.50 KB gives 2048. Any other unit, or none, throws.
    ''' </summary>
    Public Function SizetoBytes(p_datasize As String) As Long
        Select Case Trim(Text.RegularExpressions.Regex.Replace(p_datasize, "[0-9.]", ""))

            Case "B"
                Return CLng(Decimal.Parse(Text.RegularExpressions.Regex.Replace(p_datasize, "[^0-9.]", ""), Globalization.CultureInfo.InvariantCulture))
            Case "KB"
                Return CLng(Decimal.Parse(Text.RegularExpressions.Regex.Replace(p_datasize, "[^0-9.]", ""), Globalization.CultureInfo.InvariantCulture)) * 1024
            Case "MB"
                Return CLng(Decimal.Parse(Text.RegularExpressions.Regex.Replace(p_datasize, "[^0-9.]", ""), Globalization.CultureInfo.InvariantCulture)) * (1024 * 1024)
            Case "GB"
                ' 1024*1024*1024 is 1073741824, which still fits in an Integer, and multiplying it
                ' by the Long from CLng gives a Long, so 3 GB gives 3221225472 without overflow.
                Return CLng(Decimal.Parse(Text.RegularExpressions.Regex.Replace(p_datasize, "[^0-9.]", ""), Globalization.CultureInfo.InvariantCulture)) * (1024 * 1024 * 1024)

            Case Else
                Throw New Exception("DataSize Unit Conversion Error")
        End Select
    End Function

    ''' <summary>
    ''' CheckMyInternalSQLServer uses this result to decide whether any LocalDB checks apply at all.
    ''' </summary>
    Public Shared Function IsConnectionStringLocalDB() As Boolean
        ' The comparison ignores case. A data source starting with "(LocalDB)" counts as
        ' LocalDB.
        Return DX.ScriptWorker.InternalDBConn.StartsWith("(localdb)", StringComparison.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' Stores a new instance name, DX_ followed by the first 8 hex digits of a new GUID, for
    ''' example DX_3f2a9c1b, in ScriptWorker.SQLInstanceName. Every connection string and sqllocaldb
    ''' call in this class reads that name, so calling this before CreateLocalDbInstance gives the
    ''' new instance that name. Always returns True.
    ''' </summary>
    Public Shared Function GenerateNewSqlLocalDBInstanceName() As Boolean
        ' The N format writes the GUID as 32 hex digits without hyphens, so the 8-character prefix
        ' contains only hex digits.
        DX.ScriptWorker.SQLInstanceName = $"DX_{System.Guid.NewGuid().ToString("N").Substring(0, 8)}"
        Return True
    End Function

    ''' <summary>
    ''' Checks the configured LocalDB setup in order and returns at the first problem found: the
    ''' connection string is not LocalDB, SqlLocalDB.exe is not on the path, sqllocaldb info does
    ''' not list the instance, the connection to master fails, or user databases remain. It returns
    ''' ok only when every check passes. The inner Try block maps connection or listing failures to
    ''' SqlLocalDb_UnableToConnectToInstance; the outer one maps anything else to unknown_error.
    ''' </summary>
    Public Shared Async Function CheckMyInternalSQLServer() As Task(Of SQLServerInstanceState)

        Try

            If IsConnectionStringLocalDB() = False Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "This is not a LocalDB connection, skipping check of LocalDB", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return SQLServerInstanceState.NotSqlLocalDb
            End If

            If V_File_Utility.ExistsOnPath("SqlLocalDB.exe") = False Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Local SQL Server (SQLLOCALDB) may not be installed (Could not find it on 'Path')", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return SQLServerInstanceState.SqlLocalDb_Not_Installed
            End If

            If Await BLC_SQLLocalDB.isLocalDbInstanceAvailable() = False Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"LocalDb Instance {DX.ScriptWorker.SQLInstanceName}  is not available", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return SQLServerInstanceState.SqlLocalDb_InstanceMissingOrUnavailable
            End If

            'sql instance is there
            Try

                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Connecting to Instance with connectionstring: {BLC_SQLLocalDB.ConnectionString(DX.ScriptWorker.SQLInstanceName, Nothing)}", C_Message.InteractionLevel.TechnicalSilent)
                Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)

                    Using Connection As SqlConnection = Await BLC_SQLLocalDB.GetSQLConnection(Nothing, ct.Token)


                        Dim l As List(Of String) = Await BLC_SQLLocalDB.GetAvailableDatabases(Connection)
                        ' Every remaining user database counts as possibly orphaned, because this
                        ' check cannot tell which object created it; RemoveDXSQlServerDatabases
                        ' drops them all.
                        If l.Count <> 0 Then
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"There are {l.Count} possibly orphaned database(s)", C_Message.InteractionLevel.TechnicalSilent)
                            Return SQLServerInstanceState.SqlLocalDb_ok_but_OrphanedDatabasesMayExist
                        End If
                    End Using

                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "SQL Server connectivity is ok", C_Message.InteractionLevel.TechnicalSilent)
                    Return SQLServerInstanceState.ok
                End Using

            Catch ex As Exception
                Dim exSQL = ex
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to connect to LocalDB Instance {DX.ScriptWorker.SQLInstanceName} ", exSQL.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Return SQLServerInstanceState.SqlLocalDb_UnableToConnectToInstance
            End Try


        Catch ex As Exception
            Dim exFRM = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Error while checking the Internal Database Server Instance {exFRM.Message}", exFRM, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return SQLServerInstanceState.unknown_error
        End Try

    End Function
    ''' <summary>
    ''' Drops every user database on the instance. For each one, the msdb backup history is deleted
    ''' first, and the DROP is attempted only if that succeeded, each on a fresh master connection.
    ''' Returns True once the loop has finished, even if some drops failed; the logged count, such
    ''' as 2 out of 3, reports partial success. Returns False only when connecting or listing threw.
    ''' </summary>
    Public Shared Async Function RemoveDXSQlServerDatabases() As Task(Of Boolean)

        Try

            Using ct As Threading.CancellationTokenSource = DX.GetCT(CTType:=DX.CancellationTimeOut.SQL)
                Using Connection As SqlConnection = Await BLC_SQLLocalDB.GetSQLConnection(Nothing, ct.Token)


                    Dim l As List(Of String) = Await BLC_SQLLocalDB.GetAvailableDatabases(Connection)

                    Dim success As Integer = 0

                    'remove history and Drop database,  NEVER delete files ( done by windows )
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Removing Databases from the Server Instance", C_Message.InteractionLevel.TechnicalSilent)

                    ' The listing connection stays open during the loop, but each statement runs
                    ' through RunSQLCommandNonQueryOnMaster on its own connection.
                    For Each DBName In l
                        If Await BLC_SQLLocalDB.RunSQLCommandNonQueryOnMaster(ConstDeleteDatabase_DeleteHistory, {New KeyValuePair(Of String, String)("@DatabaseName", DBName)}.ToList) = True Then
                            If Await BLC_SQLLocalDB.RunSQLCommandNonQueryOnMaster(String.Format(ConstDeleteDatabase_DROPDB, DBName)) = True Then
                                success += 1

                            End If
                        End If
                    Next

                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"{success} out of {l.Count} Internal Databases were successfully removed from Instance {DX.ScriptWorker.SQLInstanceName}. Check Log for details.", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Connection.Close()
                End Using
            End Using

            Return True


        Catch ex As Exception
            Dim frmEx = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"Unable to remove Internal Databases from Instance {DX.ScriptWorker.SQLInstanceName}", frmEx.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Stops and then deletes the instance by starting SqlLocalDB.exe twice through Shell. Shell
    ''' does not wait for the process, hence the fixed five-second pause between stop and delete.
    ''' True means only that both commands were launched; their exit codes are not observed.
    ''' </summary>
    Public Shared Async Function RemoveDXSQlServerInstance() As Task(Of Boolean)
        Try
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Removing Server Instance", C_Message.InteractionLevel.TechnicalSilent)

            Shell($"SqlLocalDB.exe stop {DX.ScriptWorker.SQLInstanceName}", AppWinStyle.MinimizedFocus)
            System.Threading.Thread.Sleep(5000)
            Shell($"SqlLocalDB.exe delete {DX.ScriptWorker.SQLInstanceName}", AppWinStyle.MinimizedFocus)

            'status removed SQL Instance
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"Removed Instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return True

        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"Unable to remove Internal Database Server Instance {DX.ScriptWorker.SQLInstanceName}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs sqllocaldb with args as a hidden child process, reads both output streams, logs them,
    ''' and returns True only for exit code 0. If the process cannot start, for example because
    ''' sqllocaldb is not on the path, the exception is caught and the result is False.
    ''' </summary>
    Private Shared Async Function RunLocalDbCommand(args As String) As Task(Of Boolean)
        Try
            ' 2. make some Redirects
            Dim psi As New ProcessStartInfo() With {
                                        .FileName = "sqllocaldb",
                                        .Arguments = args,
                                        .UseShellExecute = False,
                                        .RedirectStandardOutput = True,
                                        .RedirectStandardError = True,
                                        .CreateNoWindow = True
                }

            ' create the Process 
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Run sqllocaldb with command: {args}", C_Message.InteractionLevel.TechnicalSilent)

            Using proc As Process = Process.Start(psi)
                ' 4. Stream to REadToEnd to Text
                Dim stdOut As String = proc.StandardOutput.ReadToEnd()
                Dim stdErr As String = proc.StandardError.ReadToEnd()
                proc.WaitForExit() ' Warten bis das Programm exited

                'If you need to see what was actually executed and where it came from, check the standard output.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Message from sqllocaldb {stdOut}", C_Message.InteractionLevel.TechnicalSilent)
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Error from sqllocaldb {stdErr}", C_Message.InteractionLevel.TechnicalSilent)

                ' Do something with the StdOutput and StdError-Stream
                If proc.ExitCode <> 0 Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"sqllocaldb {args} failed: {stdErr}{Environment.NewLine}{stdOut}", C_Message.InteractionLevel.TechnicalSilent)
                    Return Await Task.FromResult(False)
                End If
            End Using
            Return Await Task.FromResult(True)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to run localdb server instance command with arguments: {args}", C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return Await Task.FromResult(False)
    End Function


    ''' <summary>
    ''' Runs sqllocaldb info, which prints one instance name per line, and returns whether any line,
    ''' trimmed and compared without regard to case, equals ScriptWorker.SQLInstanceName. For
    ''' example, an output line DX_3F2A9C1B matches the name dx_3f2a9c1b. This tests only that the
    ''' instance exists, not that it is running; errors also give False.
    ''' </summary>
    Private Shared Async Function isLocalDbInstanceAvailable() As Task(Of Boolean)
        Try
            ' 2. make some Redirects
            Dim psi As New ProcessStartInfo() With {
                                        .FileName = "sqllocaldb",
                                        .Arguments = "info",
                                        .UseShellExecute = False,
                                        .RedirectStandardOutput = True,
                                        .CreateNoWindow = True
               }

            ' create the Process 
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"check localdb server instance existence: ({DX.ScriptWorker.SQLInstanceName})", C_Message.InteractionLevel.TechnicalSilent)

            Using proc As Process = Process.Start(psi)
                ' 4. Stream to REadToEnd to Text
                Dim stdOut As String = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit() ' Warten bis das Programm exited

                'If you need to see what was actually executed and where it came from, check the standard output.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Message from sqllocaldb {stdOut}", C_Message.InteractionLevel.TechnicalSilent)

                ' Lines are split on CRLF only, the Windows line ending, and empty entries are
                ' dropped, so a trailing newline does not produce an empty line to compare.
                Return Await Task.FromResult(stdOut.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Any(Function(l) l.Trim.Equals(DX.ScriptWorker.SQLInstanceName, StringComparison.OrdinalIgnoreCase)))
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to check localdb server instance existence {ex.ToString}", C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return Await Task.FromResult(False)
    End Function

    ''' <summary>
    ''' Creates the instance named in ScriptWorker.SQLInstanceName and then starts it, both through
    ''' RunLocalDbCommand with the name in quotes on the command line. The start is attempted only
    ''' if create succeeded, and the result is True only when both exit with code 0.
    ''' </summary>
    Public Shared Async Function CreateLocalDbInstance() As Task(Of Boolean)

        If Await RunLocalDbCommand($"create ""{DX.ScriptWorker.SQLInstanceName}""") = False Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"Could not create LocalDB instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Await Task.FromResult(False)
        End If

        If Await RunLocalDbCommand($"start ""{DX.ScriptWorker.SQLInstanceName}""") = True Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Created and Started LocalDB instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalSilent)
            Return Await Task.FromResult(True)
        End If

        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Could not start LocalDB instance {DX.ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
        Return Await Task.FromResult(False)
    End Function

    ''' <summary>
    ''' Runs SQL on the object's database through RunSQLCommandForObject with no parameters and
    ''' returns the scalar as text. Returns Nothing on error or when there are no rows; a SQL NULL
    ''' arrives as DBNull and becomes an empty string.
    ''' </summary>
    Public Overridable Async Function GetSingleValueFromDB(DBO As _BL_GenericItem_Interface, SQL As String) As Task(Of String)
        Dim o As Object
        o = Await Me.RunSQLCommandForObject(DBO, SQL, Nothing)
        If o IsNot Nothing Then
            Return o.ToString
        End If
        Return Nothing
    End Function


End Class
