' Runs the program's internal working database on SQL Server LocalDB. It creates the database or
' brings it online, keeps each script table's data in its own table, and turns migrations into
' T-SQL that it either runs or only checks. Saving a table goes from SaveIntTable to
' GetEmptyDataTable (drop, create, read an empty schema), then to SqlBulkCopy, then to
' CheckIntTable, which refreshes the row count and size held in the table's status.
' ExecuteTranslation prepares the target table, asks BuildSQL for the statement, and runs it in
' the way the import mode selects; BuildSQL uses AddSQLFrom, AddSQLWhere, ProcessTranslation and
' FindCombSQL to build it. Errors are mostly written into the status of the table, translation or
' connection instead of being thrown, and callers act on the Boolean or Nothing results. The
' status of every script object can also be packed into a compressed stamp, kept inside the
' database as a scalar function, and restored from it.
Imports System.ComponentModel
Imports Microsoft.Data.SqlClient
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization
Imports Microsoft.SqlServer.Management

''' <summary>
''' Table names built through BracketT are always addressed in the dbo schema. DataRows in a table's
''' status is 0 right after creation, Nothing after a drop or a failed check, and the server row
''' count after a successful CheckIntTable.
''' </summary>
Public Class BLCI_SQLLocalDB
    Inherits BLC_SQLLocalDB
    Implements _BLCI_Connection_Interface
    ''' <summary>
    ''' Used only for QuoteIdentifier in BracketF and BracketT, and shared by all instances.
    ''' </summary>
    Shared SQLCB As SqlCommandBuilder = New SqlCommandBuilder
    Public Const InternalConstTypeName As String = "Internal Database"
    ''' <summary>
    ''' SaveIntTable compares this with the result of GetSize; above it the database is shrunk with
    ''' TRUNCATEONLY before new data is written.
    ''' </summary>
    Friend Const DatabaseShrinkTriggerSize As Long = 5000000000 ' 5gb
    ''' <summary>
    ''' Format string whose {0} receives a boolean T-SQL condition; e.g. the condition 1=1 gives
    ''' IIF(1=1,'true','false'), which GetControlCondition selects and CheckExpression parses.
    ''' </summary>
    Private ConditionSQL As String

    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property
    ''' <summary>
    ''' Sets the type name and the condition template, and links the status object to this instance
    ''' as its owner.
    ''' </summary>
    Public Sub New()


        _Typename = InternalConstTypeName
        ConditionSQL = "IIF({0},'true','false') "
        DXstatus.MyOwner = Me
    End Sub

    <JsonIgnore()>
    Public Overrides ReadOnly Property ObjectPath As String
        Get
            Return "Local Database"
        End Get
    End Property
    ''' <summary>
    ''' The setter discards the value, so the name always follows DatabaseName.
    ''' </summary>
    Public Overrides Property ObjectName As String
        Get
            Return DatabaseName
        End Get
        Set(value As String)
            'do nothing
        End Set
    End Property

    <Browsable(True)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public ReadOnly Property SQLServerVersion As String
        Get
            Dim O As Object
            ' A property getter cannot await, so Task.Run with GetResult blocks the calling thread
            ' until the query completes; the three server properties are asked for in one SELECT.
            O = Task.Run(Function() RunSQLCommandForObject(Me, "SELECT SERVERPROPERTY('productversion'), SERVERPROPERTY('productlevel'), SERVERPROPERTY('edition')", Nothing)).GetAwaiter().GetResult
            ' When the query returns Nothing the property returns Nothing instead of throwing.
            Return O?.ToString
        End Get

    End Property
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Overrides ReadOnly Property IsInput As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' One entry of the status stamp: the object's key in MyScript.DXObjects and its status. An
    ''' empty key marks the script's own status.
    ''' </summary>
    Class SerializableStatus
        Public Property ObjKey As String 'Key to the object in the MyScript Object Model
        Public Property Status As C_DXSTATUS_BaseClass
    End Class

    Private Function GetStampFromStatus() As String

        Dim mystatus As List(Of SerializableStatus) = New List(Of SerializableStatus)
        ' Entries follow the order of MyScript.DXObjects; the script's own status is appended last
        ' with an empty key.
        For Each O In MyScript.DXObjects
            mystatus.Add(New SerializableStatus With {.ObjKey = O.Key, .Status = O.Value.DXstatus})
        Next
        mystatus.Add(New SerializableStatus With {.ObjKey = "", .Status = MyScript.DXstatus})
        ' The list is serialized to JSON, compressed and Base64-encoded, giving the text that
        ' SaveStatusStamptoDatabase embeds in the database.
        Return DXCompression.CompressIntoBase64String(DXJSON.MSerialize(mystatus))
    End Function

    Private Function GetStatusFromStamp(Stamp As String) As Boolean

        ' A missing stamp reports False; otherwise the result is True even when some keys no
        ' longer match any object.
        If Stamp Is Nothing Then Return False
        Dim mystatus As List(Of SerializableStatus) = DXJSON.MDeserialize(Of List(Of SerializableStatus))(DXCompression.DecompressBase64String(Stamp)) ' desarialize string to system status
        For Each statusObj In mystatus
            ' The empty key restores the script's own status; any other key is looked up among the
            ' current objects.
            If statusObj.ObjKey = "" Then
                MyScript.DXstatus = statusObj.Status ' migrate the table status, including status messages
                ' The deserialized status is linked back to its owner, as the constructor does for
                ' the connection.
                MyScript.DXstatus.MyOwner = MyScript
            Else
                ' FirstOrDefault on the dictionary yields a default pair whose Key is Nothing, so
                ' keys of objects that no longer exist are skipped.
                Dim MDXO = MyScript.DXObjects.FirstOrDefault(Function(x) x.Key = statusObj.ObjKey)
                If MDXO.Key Is Nothing Then Continue For
                MDXO.Value.DXstatus = statusObj.Status ' migrate the table status, including status messages
                MDXO.Value.DXstatus.MyOwner = MDXO.Value
            End If
        Next
        Return True
    End Function

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' A shallow check ends after the base connection test; a deep check also drops tables no
        ' script object uses.
        If Not Await MyBase.Check(p_DeepCheck) Then Return False ' Base Class performs connection test
        If p_DeepCheck Then
            Await DBGarbageCollection() ' Garbage Collection (Empty Tables)
        End If
        Return True

    End Function

    Public Overrides Async Function CreateDB() As Task(Of Boolean) Implements _BLCI_Connection_Interface.CreateDB

        ' A fresh GUID gives each created database a distinct name: __DXI followed by the GUID
        ' text.
        DatabaseName = "__DXI" & System.Guid.NewGuid.ToString
        Return Await MyBase.CreateDB()
    End Function


    ''' <summary>
    ''' This iterates over all Data tables in the DB. It deletes all empty tables
    ''' </summary>
    Public Async Function DBGarbageCollection() As Task(Of Boolean) Implements _BLCI_Connection_Interface.DBGarbageCollection
        Dim DXList As List(Of String)
        Dim Countdeleted As Integer = 0
        Dim Exception1 As Exception
        DXList = Await GetAvailableTables(Nothing)
        ' When no tables are listed, nothing is dropped and the result is False.
        If DXList Is Nothing OrElse DXList.Count = 0 Then Return False ' we do not create the DX Table, if we cannot access the internal database
        Try
            For Each Tablename In DXList
                ' A table is kept only if a DX Table object with that name exists in the script.
                ' The key is built the same way as the script's keys, with ':dbo.' reduced to ':',
                ' so table names carrying a dbo prefix still match.
                If Not MyScript.DXObjects.ContainsKey(BL_Project.DXObjectKey("DX Table", Tablename).Replace(":dbo.", ":")) Then
                    Countdeleted += 1
                    ' Each unused table is dropped; Countdeleted counts the drops attempted.
                    Await RunSQLCommandNonQueryOnDB(Me, "DROP TABLE IF EXISTS " & BracketT(Tablename))
                End If
            Next

            ' Reported only when something was dropped, together with the total number of tables
            ' listed.
            If Countdeleted > 0 Then DXstatus.Add(C_Message.Level.xInformation, $"Removed {Countdeleted} unused Internal Table(s) from the Internal Database (Out of {DXList.Count})", C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            Exception1 = ex
            DXstatus.Add(C_Message.Level.xError, "Unable to clear database", Exception1.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        ' True even after a caught error; the error is recorded only in DXstatus.
        Return True
    End Function
    ''' <summary>
    ''' Checks every source Table translation
    ''' </summary>
    Public Async Function TranslationsCheckOnly(p_migration As BLS_Migration) As Task(Of Boolean) Implements _BLCI_Connection_Interface.TranslationsCheckOnly
        Dim Result As DataTable

        ' CheckOnly compiles the SQL under SET NOEXEC, so no rows are changed.
        Result = Await ExecuteTranslation(p_migration, _BLT_Table_BaseClass.EnumImportMode.CheckOnly)
        ' there is no result table. If the execution failed, DxStatus will already return the error
        ' in case of an informational only, it will still be treated as a success
        If Result IsNot Nothing Then Result.Dispose() ' otherwise the connection will still be blocked
        ' Success means the translation status has no message, or its most important message is
        ' informational.
        If p_migration.Translation.DXstatus.MyMostImportantMessage IsNot Nothing AndAlso p_migration.Translation.DXstatus.MyMostImportantMessage.Severity <> C_Message.Level.xInformation Then Return False
        Return True
    End Function

    Public Async Function RenameIntTable(DXTable As _BLT_Table_BaseClass, OldName As String) As Task(Of Boolean) Implements _BLCI_Connection_Interface.RenameIntTable

        Dim Exception1 As Exception
        Try

            ' Quotes in both names are doubled for the string literals, and 'dbo.' is removed from
            ' the new name because sp_rename takes a bare new name; e.g. old name dbo.A and object
            ' name dbo.B give EXEC sp_rename 'dbo.A' , 'B'.
            Await RunSQLCommandNonQueryOnDB(Me, "EXEC sp_rename '" & Replace(OldName, "'", "''") & "' , '" & Replace(Replace(DXTable.ObjectName, "dbo.", ""), "'", "''") & "'")
        Catch ex As Exception
            Exception1 = ex
            DXTable.DXstatus.Add(C_Message.Level.xError, "Unable to rename internal table", Exception1.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        ' Returns True even when the rename failed; the error only goes into the table's status.
        Return True
    End Function

    ''' <summary>
    ''' Order matters: the old table is dropped, rebuilt from the current field definitions, then
    ''' read with no rows, so the returned DataTable carries only the new schema. If creation
    ''' produced no table, the result is Nothing, because GetIntTable calls CheckIntTable first.
    ''' </summary>
    Public Async Function GetEmptyDataTable(DXTABLE As _BLT_Table_BaseClass) As Task(Of DataTable) Implements _BLCI_Connection_Interface.GetEmptyDataTable

        Await DeleteIntTable(DXTABLE)
        Await CreateIntTable(DXTABLE, False)
        Return Await GetIntTable(DXTABLE, _BLT_Table_BaseClass.EnumImportMode.GetFields)
    End Function


    Public Overrides Async Function BringDBOnline() As Task(Of Boolean) Implements _BLCI_Connection_Interface.BringDBOnline


        ' An empty name means there is no database yet, so one is created instead.
        If DatabaseName = "" Then Return Await CreateDB()


        ' If the stored database cannot be brought online, a new empty database with a fresh name
        ' replaces it, and the message is shown to the user with forced interaction.
        If Await MyBase.BringDBOnline() = False Then
            DXstatus.Add(C_Message.Level.xInformation, "Unable to bring exisiting Project Database online. A new one is being created. (If you want to try to load the old Internal Database again, do not save this project)", C_Message.InteractionLevel.TechnicalForceInteraction)

            If Not Await CreateDB() Then Return False
        End If

        Return True
    End Function
    Public Overrides Async Function TakeDBOffline() As Task(Of Boolean) Implements _BLCI_Connection_Interface.TakeDBOffline
        Return Await MyBase.TakeDBOffline
    End Function

    ''' <summary>
    ''' Stores the stamp as the return value of the scalar function DXSTAMP, so it lives inside the
    ''' database; CREATE OR ALTER replaces it on every save, and GetStatusFromDatabase reads it
    ''' back.
    ''' </summary>
    Public Async Function SaveStatusStamptoDatabase() As Task(Of Boolean)

        Dim StampString As String
        Dim SQLString As String

        StampString = GetStampFromStatus()
        ' A Nothing stamp is stored as an empty string literal.
        If StampString Is Nothing Then StampString = ""
        SQLString = "CREATE OR ALTER FUNCTION DXSTAMP () RETURNS VARCHAR(max) AS BEGIN RETURN '" & StampString & "' ; END"

        Return Await RunSQLCommandNonQueryOnDB(Me, SQLString)


    End Function

    Function GetStatusFromDatabase() As Boolean
        Dim Result As Object
        ' Blocks like SQLServerVersion. If the query returns Nothing, the method returns False and
        ' no status is changed.
        Result = Task.Run(Function() RunSQLCommandForObject(Me, "Select dbo.DXSTAMP()", Nothing)).GetAwaiter().GetResult
        If Result Is Nothing Then Return False
        Return GetStatusFromStamp(Result.ToString)
    End Function


    ''' <summary>
    ''' Saves the data collected in SQL Server into the Internal database table
    ''' </summary>
    Public Async Function SaveIntTable(DXTable As _BLT_Table_BaseClass, p_DataTable As DataTable, CT As System.Threading.CancellationToken) As Task(Of Boolean) Implements _BLCI_Connection_Interface.SaveIntTable

        Dim SizeBefore As Long?

        Dim IDTable As DataTable
        Dim CTTimeout As CancellationTokenSource

        SizeBefore = Await MyScript.MyIntDataConn.GetSize()

        ' Nullable comparison: when the size is unknown (Nothing) the test is not True, so no
        ' shrink happens.
        If SizeBefore > DatabaseShrinkTriggerSize Then
            ' Runs on the script's internal connection, with quotes in the database name doubled;
            ' TRUNCATEONLY releases free space at the end of the files without moving pages.
            Await MyScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(Nothing, $"DBCC SHRINKDATABASE ('{Replace(MyScript.MyIntDataConn.Name, "'", "''")}', TRUNCATEONLY)")
        End If

        ' Or evaluates both sides, so DXTable.Fields must not be Nothing even when the data is
        ' missing.
        If DXTable.Fields.Count = 0 Or p_DataTable Is Nothing Then
            ' Only generated tables get an informational message instead of an error; in both
            ' cases the existing internal table is dropped and False is returned.
            If DXTable.Generated Then
                DXTable.DXstatus.Add(C_Message.Level.xInformation, "No data available or table has no fields", C_Message.InteractionLevel.TechnicalSilent)
            Else
                DXTable.DXstatus.Add(C_Message.Level.xError, "No data available or table has no fields", C_Message.InteractionLevel.TechnicalSilent)
            End If

            Await DeleteIntTable(DXTable)
            Return False
        End If

        ' Open SQL Connection
        CTTimeout = DX.GetCT(DX.CancellationTimeOut.SQL)
        Using CTTimeout
            Using SQL_Conn = Await GetSQLConnection(Me, CTTimeout.Token)
                ' Opens its own connection for the bulk copy, while the steps below open
                ' connections of their own.
                Using SqlBulkCopy1 = New SqlBulkCopy(SQL_Conn)
                    ' A timeout of 0 means no limit; it is replaced with the script's SQL timeout
                    ' just before writing.
                    SqlBulkCopy1.BulkCopyTimeout = 0
                    ' Field definitions are refreshed from the incoming data before the internal
                    ' table is rebuilt from them.
                    Await DXTable.GetFields(p_DataTable, CT)
                    SqlBulkCopy1.DestinationTableName = BracketT(DXTable.ObjectName)
                    ' Drops and recreates the destination, so any earlier rows are replaced, not
                    ' appended to.
                    IDTable = Await GetEmptyDataTable(DXTable)

                    If IDTable Is Nothing Then
                        DXTable.DXstatus.Add(C_Message.Level.xError, "Table could not be saved - may not have any included fields", C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If

                    'Loop over all fields
                    'check to see if datatypes match

                    For Each Column As DataColumn In IDTable.Columns

                        ' Each column of the fresh schema takes the .NET type of the incoming
                        ' column with the same name, so Merge does not have to convert values; the
                        ' table has no rows yet, so changing DataType is allowed. Columns without
                        ' a match keep the type read from the database.
                        Dim AdjustedColumn = Column
                        Dim match = p_DataTable.Columns.Cast(Of DataColumn).FirstOrDefault(Function(x) x.ColumnName = AdjustedColumn.ColumnName)
                        If match IsNot Nothing Then
                            If match.DataType.Equals(AdjustedColumn.DataType) = False Then
                                AdjustedColumn.DataType = match.DataType
                            End If
                        End If
                    Next

                    Try
                        'This serves as a workaround for the DateTimeField fields stuck as Unspecified
                        IDTable.Merge(p_DataTable, False, MissingSchemaAction.Add)
                        SqlBulkCopy1.BulkCopyTimeout = ScriptWorker.SQLTImeOutInSeconds  'attempt to recover from frozen interfaces
                        ' No column mappings are set, so SqlBulkCopy matches source and
                        ' destination columns by position.
                        SqlBulkCopy1.WriteToServer(IDTable)

                    Catch ex As Exception
                        Dim E1 As Exception
                        E1 = ex
                        DXTable.DXstatus.Add(C_Message.Level.xError, "Could Not save Internal Table (Check Keys, Maximum Length of fields)", E1.ToString, C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End Try

                    ' Refreshes DataRows and size from the server; if that check fails, the save
                    ' returns False.
                    If Not Await CheckIntTable(DXTable) Then Return False

                End Using
            End Using
        End Using
        Return True


    End Function

    '|===========================================================================
    '| Internal Table  - SQL Commands
    '|===========================================================================

    Public Async Function CreateIntTable(DXTable As _BLT_Table_BaseClass, FieldsIncludedInDataOnly As Boolean) As Task(Of Boolean) Implements _BLCI_Connection_Interface.CreateIntTable
        ' The parameter is set to False on entry, so the Included-based lists below are used only
        ' when no field has Include set.
        FieldsIncludedInDataOnly = False
        Dim FieldsList As String = ""
        Dim KeyStringPart As String = ""
        Dim CMDText As String = ""
        Dim FieldDefParts As BLD_SQLParts


        ' Supplies the SQL Server type text for each field.
        FieldDefParts = New BLD_SQLParts(DXTable, BLD_SQLParts.DBProvider.MSSQLServer)

        ' Fallback: when no field has Include, the fields marked Included are used instead.
        If FieldsIncludedInDataOnly Or DXTable.Fields.All(Function(x) Not x.Include) Then
            FieldsList = String.Join(",", DXTable.Fields.Where(Function(x) x.Included).Select(Function(x) BracketF(x.FieldName) & " " & FieldDefParts.GetFieldTypeString(x)))
        Else
            ' e.g. included fields Id and Name give [Id] <type>,[Name] <type>, where the type text
            ' comes from GetFieldTypeString.
            FieldsList = String.Join(",", DXTable.Fields.Where(Function(x) x.Include).Select(Function(x) BracketF(x.FieldName) & " " & FieldDefParts.GetFieldTypeString(x)))
        End If

        ' With no columns, a generated table reports success without creating anything; any other
        ' table fails.
        If FieldsList = "" Then
            If DXTable.Generated Then Return True
            DXTable.DXstatus.Add(C_Message.Level.xError, "There are no fields defined In table " & DXTable.ObjectName, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        If FieldsIncludedInDataOnly Then
            KeyStringPart = String.Join(",", DXTable.Fields.Where(Function(x) x.Included And x.Key).Select(Function(x) BracketF(x.FieldName) & " "))
        Else
            ' The key columns are the included fields flagged Key, in field order; e.g. key Id
            ' gives PRIMARY KEY ( [Id]  ).
            KeyStringPart = String.Join(",", DXTable.Fields.Where(Function(x) x.Include And x.Key).Select(Function(x) BracketF(x.FieldName) & " "))
        End If


        ' Without key fields the table is created without a primary key.
        If KeyStringPart = "" Then
            CMDText = "CREATE TABLE " & BracketT(DXTable.ObjectName) & " ( " & FieldsList & " " &
            "" & " )"
        Else
            CMDText = "CREATE TABLE " & BracketT(DXTable.ObjectName) & " ( " & FieldsList & " " &
            "PRIMARY KEY ( " & KeyStringPart & " )" & " )"
        End If

        DXTable.DXstatus.Add(C_Message.Level.xInformation, $"Table {DXTable} has been created", C_Message.InteractionLevel.TechnicalSilent)

        If Not Await RunSQLCommandNonQueryOnDB(DXTable, CMDText) Then
            DXTable.DXstatus.Add(C_Message.Level.xError, "Could Not create internal table - Check Project/Database Log For more details", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        ' 0 marks an existing, empty table. DeleteIntTable sets Nothing instead, and
        ' ExecuteTranslation uses that difference to tell whether an append target exists.
        DXTable.DXstatus.DataRows = 0
        Return True

    End Function


    Public Async Function AdjustTargetTableinDB(DXTable As _BLT_Table_BaseClass, ExtraFields As List(Of BLF_Field)) As Task(Of Boolean)
        Dim SQLParts As BLD_SQLParts
        Dim strFieldsandTypes As String
        Dim SQL As String
        Dim Exception1 As Exception

        Try

            SQLParts = New BLD_SQLParts(DXTable, BLD_SQLParts.DBProvider.MSSQLServer)
            ' Builds one ALTER TABLE with an ADD for each new field; e.g. fields X and Y give
            ' ALTER TABLE  dbo.[T] ADD [X] <type> , ADD [Y] <type>.
            strFieldsandTypes = String.Join(" , ", ExtraFields.Select(Function(x) "ADD " & BracketF(x.FieldName) & " " & SQLParts.GetFieldTypeString(x)))
            SQL = $"ALTER TABLE  {BracketT(DXTable.ObjectName)} {strFieldsandTypes} "
            ' A command that fails returns False without a message here; only exceptions are
            ' logged on the table.
            If Not Await RunSQLCommandNonQueryOnDB(Me, SQL) Then Return False
        Catch ex As Exception
            Exception1 = ex
            DXTable.DXstatus.Add(C_Message.Level.xError, $"Unable to append {ExtraFields.Count} fields to targettable {DXTable.Name}", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
        Return True
    End Function
    Public Async Function DeleteIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of Boolean) Implements _BLCI_Connection_Interface.DeleteIntTable
        Dim CMDText As String
        Dim CommandResult As Boolean

        ' IF EXISTS lets the drop succeed when the table is missing; on success DataRows becomes
        ' Nothing to mark that no table exists.
        CMDText = "DROP TABLE If EXISTS " & BracketT(DXTable.ObjectName)
        CommandResult = Await RunSQLCommandNonQueryOnDB(DXTable, CMDText)
        If CommandResult Then
            DXTable.DXstatus.DataRows = Nothing
            Return True
        End If
        Return False
    End Function


    Public Async Function CheckIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of Boolean) Implements _BLCI_Connection_Interface.CheckIntTable
        Dim SQLReader As SqlDataReader
        Dim Exception1 As Exception
        Dim SqlException1 As SqlException
        Dim CTTimeout As CancellationTokenSource

        'Following code determines actual table sizes
        Try
            CTTimeout = DX.GetCT(DX.CancellationTimeOut.SQL)
            Using CTTimeout
                Using SQLCOnn = Await GetSQLConnection(Me, CTTimeout.Token)
                    Using SQLCmd = SQLCOnn.CreateCommand
                        SQLCmd.CommandType = CommandType.Text
                        ' The IF guard makes a missing table return no result set instead of an
                        ' error. sp_spaceused reports rows, data and index_size for the dbo table;
                        ' the name is quoted by BracketF and its quotes are doubled for the
                        ' literal.
                        SQLCmd.CommandText = $"IF (EXISTS (SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo' AND  TABLE_NAME = '{Replace(DXTable.ObjectName, "'", "''")}'))BEGIN   EXEC sp_spaceused 'dbo." & Replace(BracketF(DXTable.ObjectName), "'", "''") & "' END"
                        SQLReader = SQLCmd.ExecuteReader
                        ' No rows means the table does not exist, so the row count is cleared and
                        ' False returned.
                        If Not SQLReader.HasRows Then ' table does not exist
                            DXTable.DXstatus.DataRows = Nothing
                            Return False
                        End If

                        SQLReader.Read()
                        ' The stored size is data space plus index space, each converted from text
                        ' by SizetoBytes.
                        CType(DXTable.DXstatus, C_DXSTATUS_Table)._DataSize = SizetoBytes(SQLReader("data").ToString) + SizetoBytes((SQLReader("index_size").ToString))
                        DXTable.DXstatus.DataRows = CLng(SQLReader("rows"))

                        Return True

                    End Using
                End Using
            End Using
        Catch ex As SqlException
            SqlException1 = ex
            ' SQL Server error 208 is an invalid object name, so it is treated as a missing table
            ' without logging an error.
            If SqlException1.Number = 208 Then
                DXTable.DXstatus.DataRows = Nothing
                CType(DXTable.DXstatus, C_DXSTATUS_Table)._DataSize = Nothing
                Return False
            End If
            DXTable.DXstatus.Add(C_Message.Level.xError, "Internal Table Error", SqlException1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            DXTable.DXstatus.DataRows = Nothing
            CType(DXTable.DXstatus, C_DXSTATUS_Table)._DataSize = Nothing

            Return False

        Catch ex As Exception
            Exception1 = ex
            DXTable.DXstatus.Add(C_Message.Level.xError, "Internal Table Error", Exception1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            DXTable.DXstatus.DataRows = Nothing
            CType(DXTable.DXstatus, C_DXSTATUS_Table)._DataSize = Nothing
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' GET: Return internal Table with the specified name
    ''' </summary>
    ''' <param name="p_mode">For translateall, this function also returns all Extra Fields in the table which are not part of the translation</param>
    Public Async Function GetIntTable(DXTable As _BLT_Table_BaseClass, p_mode As _BLT_Table_BaseClass.EnumImportMode) As Task(Of DataTable) Implements _BLCI_Connection_Interface.GetIntTable

        Dim ResultTable As DataTable
        Dim Exception1 As Exception
        Dim DBColumn As BLF_Field

        ResultTable = Nothing


        Dim CTTimeout As CancellationTokenSource

        ' This call also refreshes the row count and size; a missing table returns Nothing before
        ' any connection is opened here.
        If Not Await CheckIntTable(DXTable) Then Return Nothing

        Try
            CTTimeout = DX.GetCT(DX.CancellationTimeOut.SQL)
            Using CTTimeout
                Using SQLCOnn = Await GetSQLConnection(Me, CTTimeout.Token)
                    Using SQLCmd = SQLCOnn.CreateCommand
                        'Set ARITHABORT ON because of exception in SQL if the option was off: "Arithmetic overflow error converting real to data type int."
                        SQLCmd.CommandText = "Set ARITHABORT On"
                        SQLCmd.ExecuteNonQuery()

                        ' Modes not listed return Nothing. Preview and SourceViewPreview take
                        ' ScriptWorker.PreviewRecords rows, the All modes take every row, and both
                        ' are sorted by ExportSort when it is set.
                        Select Case p_mode
                            Case _BLT_Table_BaseClass.EnumImportMode.GetFields
                                SQLCmd.CommandText = "Select top 0 * from " & BracketT(DXTable.ObjectName)
                            Case _BLT_Table_BaseClass.EnumImportMode.Preview, _BLT_Table_BaseClass.EnumImportMode.SourceViewPreview
                                ' ExportSort is appended as raw SQL after ORDER BY, e.g. Id DESC.
                                SQLCmd.CommandText = "Select top " & ScriptWorker.PreviewRecords & " * from " & BracketT(DXTable.ObjectName) & If(NZ(DXTable.ExportSort, "").Trim <> "", "ORDER BY " & DXTable.ExportSort, "")
                            Case _BLT_Table_BaseClass.EnumImportMode.ImportAll, _BLT_Table_BaseClass.EnumImportMode.ExportAll, _BLT_Table_BaseClass.EnumImportMode.PreviewAll
                                SQLCmd.CommandText = "Select * from " & BracketT(DXTable.ObjectName) & If(NZ(DXTable.ExportSort, "").Trim <> "", "ORDER BY " & DXTable.ExportSort, "")
                            Case Else
                                Return Nothing
                        End Select


                        ResultTable = New DataTable()
                        ' BeginLoadData and EndLoadData suspend notifications, index maintenance
                        ' and constraint checks while the reader loads.
                        ResultTable.BeginLoadData()
                        ResultTable.Load(SQLCmd.ExecuteReader)
                        ResultTable.EndLoadData()

                        ' Adjust the caption of the fields which still exist in the dx table
                        For Each IDColumn As DataColumn In ResultTable.Columns
                            ' Captions come from the included field of the same name. At the first
                            ' column without such a field, the loop logs a structure change and
                            ' stops, so later columns keep their column names as captions.
                            DBColumn = DXTable.Fields.Find(Function(x) x.Include And x.FieldName = IDColumn.ColumnName)
                            If DBColumn IsNot Nothing Then
                                IDColumn.Caption = DBColumn.Caption
                            Else
                                DXTable.DXstatus.Add(C_Message.Level.xInformation, "DX Table Structure has been changed after Table was created", C_Message.InteractionLevel.TechnicalSilent)
                                Exit For
                            End If
                        Next
                    End Using
                End Using
            End Using
            Return ResultTable
        Catch ex As Exception
            Exception1 = ex
            DXTable.DXstatus.Add(C_Message.Level.xError, "Unable to retrieve Internal Table", Exception1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function

    Public Async Function GetIntTable(DXTable As _BLT_Table_BaseClass) As Task(Of String) Implements _BLCI_Connection_Interface.GetIntTable
        ' Returns a database-qualified name for use in SQL; e.g. database X and table dbo.Sales
        ' give [X].dbo.[Sales].
        Return BracketF(DatabaseName) & "." & BracketT(DXTable.ObjectName)
    End Function

    ''' <summary>
    ''' Runs the SQL built for the migration according to the import mode
    ''' </summary>
    Public Async Function ExecuteTranslation(p_migration As BLS_Migration, p_mode As _BLT_Table_BaseClass.EnumImportMode) As Task(Of DataTable) Implements _BLCI_Connection_Interface.ExecuteTranslation
        Dim ResultTable As DataTable
        Dim CTTimeout As CancellationTokenSource
        Dim ExtraFields As List(Of BLF_Field)
        Dim MySQL As String
        Dim SqlException1 As SqlException
        Dim Exception1 As Exception

        ResultTable = Nothing
        ' One timeout source covers both opening the connection and running the command.
        CTTimeout = DX.GetCT(DX.CancellationTimeOut.SQL)
        Using CTTimeout
            If p_mode = _BLT_Table_BaseClass.EnumImportMode.TranslateAll Then
                ' For a full translation into an append-only target that already exists (DataRows
                ' has a value), the table keeps its rows and only gets columns for new fields.
                ' Otherwise it is dropped and recreated empty.
                If p_migration.Append = BLS_Migration.EnumAppendType.Append_Only AndAlso p_migration.TargetTable.DXstatus.DataRows.HasValue Then
                    ExtraFields = Await p_migration.TargetTable.ExtraFieldsInTargetTable()
                    If ExtraFields.Count > 0 Then
                        p_migration.TargetTable.DXstatus.Add(C_Message.Level.xInformation, "New fields found in Target Table, adjusting structure!", C_Message.InteractionLevel.TechnicalSilent)
                        ' A failure to add columns is only informational; the translation still
                        ' runs.
                        If Not Await AdjustTargetTableinDB(p_migration.TargetTable, ExtraFields) Then p_migration.TargetTable.DXstatus.Add(C_Message.Level.xInformation, "Unable to adjust structure!", C_Message.InteractionLevel.TechnicalSilent)
                    End If
                Else
                    Await DeleteIntTable(p_migration.TargetTable)
                    If Not Await CreateIntTable(p_migration.TargetTable, False) Then
                        ResultTable = Nothing
                        p_migration.TargetTable.DXstatus.Add(C_Message.Level.xError, "Could not create Table", C_Message.InteractionLevel.TechnicalSilent)
                        p_migration.Translation.DXstatus.Add(C_Message.Level.xError, "Translation failed as Target Table could not be created", C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    End If
                End If
            End If

            MySQL = BuildSQL(p_migration, p_mode)
            ' A blank statement, including Nothing from a BuildSQL error, returns Nothing; for
            ' TranslateAll the target has already been recreated by this point.
            If NZ(MySQL, "").Trim = "" Then Return Nothing

            Try
                Using SQLConn = Await GetSQLConnection(Me, CTTimeout.Token)
                    Using SQLCmd = SQLConn.CreateCommand
                        SQLCmd.CommandTimeout = ScriptWorker.SQLTImeOutInSeconds
                        Select Case p_mode
                            Case _BLT_Table_BaseClass.EnumImportMode.CheckOnly
                                ' SET NOEXEC ON makes SQL Server compile the batch without running
                                ' it, so syntax and name errors arrive as a SqlException while no
                                ' data changes; the same batch turns NOEXEC off again.
                                SQLCmd.CommandText = "Set NOEXEC On" & ControlChars.NewLine & MySQL & ControlChars.NewLine & "Set NOEXEC OFF" & ControlChars.NewLine
                                Dim RowsChecked As Integer = Await SQLCmd.ExecuteNonQueryAsync(CTTimeout.Token)
                                ResultTable = Nothing
                            Case _BLT_Table_BaseClass.EnumImportMode.FindCombination
                                ' Combination and preview modes read their results into a
                                ' DataTable through an adapter; Fill uses the connection that is
                                ' already open and leaves it open.
                                Using CombinationAdapter = New SqlDataAdapter(MySQL, SQLConn)
                                    ResultTable = New DataTable()
                                    CombinationAdapter.Fill(ResultTable)
                                End Using
                            Case _BLT_Table_BaseClass.EnumImportMode.Preview, _BLT_Table_BaseClass.EnumImportMode.SourceViewPreview, _BLT_Table_BaseClass.EnumImportMode.PreviewAll, _BLT_Table_BaseClass.EnumImportMode.FindDuplicates
                                Using PreviewAdapter = New SqlDataAdapter(MySQL, SQLConn)
                                    ResultTable = New DataTable()
                                    ResultTable.BeginLoadData()
                                    PreviewAdapter.Fill(ResultTable)
                                    ResultTable.EndLoadData()
                                End Using
                            Case Else
                                ' The remaining modes run without a result set, including
                                ' TranslateAll, whose statement is an INSERT INTO the target.
                                SQLCmd.CommandText = MySQL
                                Dim RowsAffected As Integer = Await SQLCmd.ExecuteNonQueryAsync(CTTimeout.Token)
                                ResultTable = Nothing
                        End Select
                    End Using
                End Using
            Catch ex As SqlException
                SqlException1 = ex
                ResultTable = Nothing
                ' CheckOnly errors get their own label; every other mode reports a failed
                ' translation.
                Select Case p_mode
                    Case _BLT_Table_BaseClass.EnumImportMode.CheckOnly
                        p_migration.Translation.DXstatus.Add(C_Message.Level.xError, "SQL Translation error ", SqlException1.ToString, C_Message.InteractionLevel.TechnicalSilent)
                    Case Else
                        p_migration.Translation.DXstatus.Add(C_Message.Level.xError, "Translation failed", SqlException1.ToString, C_Message.InteractionLevel.TechnicalSilent)
                End Select
            Catch ex As Exception
                Exception1 = ex
                ResultTable = Nothing
                p_migration.Translation.DXstatus.Add(C_Message.Level.xError, "Translation failed", Exception1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End Try

            ' After a full translation the target is checked even if the insert failed; this
            ' refreshes its row count, and if the target is missing the result is Nothing.
            If p_mode = _BLT_Table_BaseClass.EnumImportMode.TranslateAll AndAlso Not Await CheckIntTable(p_migration.TargetTable) Then
                p_migration.DXstatus.Add(C_Message.Level.xError, "Internal Data check failed after translation", C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
            End If
        End Using
        Return ResultTable
    End Function

    Public Function BuildSQL(p_Migration As BLS_Migration, p_mode As _BLT_Table_BaseClass.EnumImportMode) As String Implements _BLCI_Connection_Interface.BuildSQL
        '/===================================================================================================================================
        '/ Function: BuildTranslateSQL
        '/ Function: Builds a SQL Select statement for  translating data
        '/ Note:     Deals with all translation scenarios 
        '/ Note2:    This SQL is used for all types of imports. For AdvancedQuery Translations, they need to wrap BuildSQL with an outer and inner 
        '/. SQL statement. The inner SQL uses BuildSQL, the outer SQL uses special extra artificial fields for grouping, filtering and extra expressions
        '/===================================================================================================================================

        Dim SQLBuild1 As BLD_SQLParts
        Dim MySQl As String
        ' SQLBuild1 collects the clause lists that its SQLStatement property renders; the branches
        ' below only fill these lists.
        SQLBuild1 = New BLD_SQLParts(p_Migration.Translation, BLD_SQLParts.DBProvider.MSSQLServer)
        Try
            If p_mode = _BLT_Table_BaseClass.EnumImportMode.TranslateAll Then

                ' For TranslateAll the SELECT becomes an INSERT INTO the target, with the target
                ' columns in FieldTranslations order, the same order the standard select list
                ' uses.
                SQLBuild1.InsertSection = "INSERT INTO " & BracketT(p_Migration.TargetTable.ObjectName)
                SQLBuild1.InsertList.AddRange(p_Migration.Translation.FieldTranslations.Select(Function(x) BracketF(x.TargetField)))
            End If

            'Retrieve unique value combinations MUST be the first thing being processed
            If p_Migration.Translation.UniqueValues Or p_mode = _BLT_Table_BaseClass.EnumImportMode.FindCombination Then
                SQLBuild1.SelectDistinct = True
            End If


            ' Only Preview gets a TOP limit here.
            If p_mode = _BLT_Table_BaseClass.EnumImportMode.Preview Then
                SQLBuild1.SelectTopNumber = ScriptWorker.PreviewRecords
            End If

            ' Select Case True takes the first branch that matches, so FindCombination and
            ' SourceViewPreview take precedence over the join type.
            Select Case True

                'Handle special cases first, then handle standard cases

                Case p_mode = _BLT_Table_BaseClass.EnumImportMode.FindCombination ' only retrieve the Primary key
                    ' Adds one FindCombSQL column group for each field that retrieves value
                    ' combinations; with DISTINCT, each combination is listed once.
                    SQLBuild1.SelectList.AddRange(p_Migration.Translation.FieldTranslations.Where(Function(x) x.RetrieveValueCombinations).Select(Function(y) FindCombSQL(y)))
                    AddSQLFrom(SQLBuild1, p_Migration)
                    AddSQLWhere(SQLBuild1, p_Migration)
                    MySQl = SQLBuild1.SQLStatement

                Case p_mode = _BLT_Table_BaseClass.EnumImportMode.SourceViewPreview ' only retrieve the Primary key
                    For Each tbl In p_Migration.SourceTables
                        ' Every Include field of every source table is selected and aliased as
                        ' table_field, e.g. table Orders with field Id gives [Orders].[Id] AS
                        ' [Orders_Id]; because of the Or True, only Include decides.
                        SQLBuild1.SelectList.AddRange(tbl.Fields.Where(Function(x) (x.Included Or True) And x.Include).Select(Function(x) BracketF(tbl.ObjectName) & "." & BracketF(x.FieldName) & " AS " & BracketF(tbl.ObjectName & "_" & x.FieldName))) '  Added a condition that any Include must be true
                    Next

                    AddSQLFrom(SQLBuild1, p_Migration)
                    AddSQLWhere(SQLBuild1, p_Migration)
                    MySQl = SQLBuild1.SQLStatement


                Case p_Migration.Translation.JoinType = BLF_JOIN.EnumJoinLogic.Compare  ' For Comparison the outer join related data for the outside needs to be placed in the inner part of the query, and more information is included
                    'Results in the following structure

                    'Case when MISSCHECKER_Table_1_Source.[Key 2] is null then coalesce(Cast(SQLInner.[Key 2] as nvarchar), '<missing>') 
                    'when SQLInner.[Key 2] is null then coalesce(Cast(MISSCHECKER_Table_1_Source.[Key 2] as nvarchar), '<missing>')
                    'else null end As Issue_Key2_Expr
                    'Case when SQLInner.Issues is not null And MISSCHECKER_Table_1_Source.[Issues] is not null then '<field values are different>' else null end as Issues_Expr, 

                    Dim SQLBuildX As BLD_SQLParts
                    Dim IncludeMarkedRecordsOnly As Boolean
                    Dim IncludeUnmarkedRecordsOnly As Boolean

                    Dim AddKeyHasValue As Boolean = False
                    ' The inner query runs over the joined sources. TranslateJoin maps Compare to
                    ' FULL OUTER JOIN, so rows found on only one side appear with NULLs on the
                    ' other.
                    SQLBuildX = New BLD_SQLParts(p_Migration, BLD_SQLParts.DBProvider.MSSQLServer)
                    Dim AllDiffKeys As List(Of String) = New List(Of String)
                    Dim OnlyDiffKeysandTarget As List(Of String) = New List(Of String)
                    Dim TValues As List(Of String) = New List(Of String)
                    SQLBuildX.SelectTopNumber = SQLBuild1.SelectTopNumber

                    For Each y In p_Migration.Translation.FieldTranslations
                        ' IncludeMarkedRecordsOnly describes only the current field, while
                        ' IncludeUnmarkedRecordsOnly stays True once any field has a blank
                        ' expression.
                        If NZ(y.SourceField_Expr, "") = "" Then
                            IncludeUnmarkedRecordsOnly = True
                            IncludeMarkedRecordsOnly = True
                        Else
                            IncludeMarkedRecordsOnly = False
                        End If

                        ' The first source table is read with the target field name as the column
                        ' name, so that table needs columns named after the target fields.
                        Dim SourceField As String = BracketT(p_Migration.SourceTables.Item(0).ObjectName) & "." & BracketF(y.TargetField)
                        Dim TargetField As String = BracketF(y.TargetField & "_Exp")

                        Select Case True
                            ' For a key, the output is the first table's value, or the
                            ' expression's value when that side is NULL. Only the first key also
                            ' feeds DXCompare_Exp, which is inserted at the front: 'Extra Record'
                            ' when the first table's value is NULL, 'Missing Record' when the
                            ' expression is NULL.
                            Case y.Key
                                SQLBuildX.SelectList.Add(String.Format("Case when {0} is null then {1} else {0} end AS {2} ", SourceField, y.SourceField_Expr, TargetField))
                                If Not AddKeyHasValue Then ' add only once
                                    AddKeyHasValue = True
                                    SQLBuildX.SelectList.Insert(0, String.Format("Case when {0} is null then 'Extra Record' when {1} is null then 'Missing Record' else null end AS {2} ", SourceField, y.SourceField_Expr, "DXCompare_Exp"))
                                End If

                                AllDiffKeys.Add(TargetField)
                            ' A target field named DXCompare is left out of every column list.
                            Case y.TargetField = "DXCompare"
                                Continue For
                            Case Else ' value field
                                If IncludeMarkedRecordsOnly Then
                                    SQLBuildX.SelectList.Add(String.Format("'?' AS {0}", TargetField)) ' If the source field is blank it shall be always marked as different
                                Else
                                    ' e.g. values 5 and 7 give "5" <> "7"; equal values or two
                                    ' NULLs give NULL; a NULL side shows as <missing>.
                                    SQLBuildX.SelectList.Add(String.Format("Case when {0} is NULL and {1} is NULL then null when {0}={1} then null else CONCAT(char(34), coalesce(convert(nvarchar,{0}),'<missing>') ,char(34),' <> ', char(34), coalesce(convert(nvarchar,{1}),'<missing>'), char(34)) end AS {2}  ", SourceField, y.SourceField_Expr, TargetField))  ' same value is returning null value
                                    TValues.Add(TargetField)
                                End If
                                OnlyDiffKeysandTarget.Add(TargetField)

                        End Select
                    Next

                    AddSQLFrom(SQLBuildX, p_Migration)
                    ' CompareResult is the record label if there is one. Otherwise it is '=' when
                    ' every difference column is NULL, followed by '?' if some field had no
                    ' expression, and 'Different' if any column differs; e.g. all values equal and
                    ' no blank expression gives '='.
                    SQLBuild1.SelectList.Add(String.Format("Coalesce([{0}_Exp], Case Coalesce({1},'=') When '=' then '=' + {2} else 'Different' end)  AS CompareResult", "DXCompare", String.Join(",", TValues), IIf(IncludeUnmarkedRecordsOnly, "'?'", "''")))
                    SQLBuild1.SelectList.AddRange(AllDiffKeys)
                    SQLBuild1.SelectList.AddRange(OnlyDiffKeysandTarget)

                    ' The inner statement becomes the FROM of the outer one under the alias
                    ' SQLInner; only the translation-level filter is applied, on the outer query.
                    SQLBuild1.FromFinal = "(" & SQLBuildX.SQLStatement & ")" & " SQLInner "

                    If Not p_Migration.Translation.Filter Is Nothing AndAlso p_Migration.Translation.Filter.Trim <> "" Then SQLBuild1.WhereList.Add(p_Migration.Translation.Filter)

                    MySQl = SQLBuild1.SQLStatement

                Case p_Migration.Translation.JoinType = BLF_JOIN.EnumJoinLogic.Union

                    ' The same select list is used for every table in the union.
                    SQLBuild1.SelectList.AddRange(p_Migration.Translation.FieldTranslations.Select(Function(x) ProcessTranslation(x, p_Migration) & " AS " & BracketF(x.TargetField & "_Expr"))) ' Add all Translations which need to be selected

                    ' Filters here are always written as [field] followed by the filter text;
                    ' {AutoField} is not substituted as in AddSQLWhere. Union view field names already
                    ' carry their brackets ([field]).
                    SQLBuild1.WhereList.AddRange(p_Migration.Translation.SourceViewFields.Where(Function(x) NZ(x.Filter, "") <> "").Select(Function(y) "(" & y.FieldName & y.Filter & ")")) 'Add filters

                    If Not p_Migration.Translation.Filter Is Nothing AndAlso p_Migration.Translation.Filter.Trim <> "" Then SQLBuild1.WhereList.Add(p_Migration.Translation.Filter)

                    SQLBuild1.FromJoinParts.Add(BracketT(p_Migration.SourceTables.First.ObjectName))

                    Dim AllQueries As List(Of String) = New List(Of String)

                    ' Each further table gets its own builder, but SelectList and WhereList are
                    ' assigned by reference, so all parts share the same columns and filters; e.g.
                    ' three source tables give three SELECTs joined by two UNION ALL.
                    For Each Table In p_Migration.SourceTables.Skip(1)
                        Dim SQLBuildUnion As BLD_SQLParts
                        SQLBuildUnion = New BLD_SQLParts(p_Migration, BLD_SQLParts.DBProvider.MSSQLServer)
                        SQLBuildUnion.SelectList = SQLBuild1.SelectList 'Use the same selections as for the first table
                        SQLBuildUnion.SelectDistinct = SQLBuild1.SelectDistinct
                        SQLBuildUnion.SelectTopNumber = SQLBuild1.SelectTopNumber

                        SQLBuildUnion.FromJoinParts.Add(BracketT(Table.ObjectName))
                        SQLBuildUnion.WhereList = SQLBuild1.WhereList

                        AllQueries.Add(SQLBuildUnion.SQLStatement)

                    Next
                    MySQl = SQLBuild1.SQLStatement & ControlChars.NewLine & " UNION ALL" & ControlChars.NewLine & String.Join(ControlChars.NewLine & " UNION ALL" & ControlChars.NewLine, AllQueries)


                Case Else
                    ' Standard case: each translation becomes an expression aliased
                    ' <TargetField>_Expr, e.g. target Amount gives ... AS [Amount_Expr].
                    SQLBuild1.SelectList.AddRange(p_Migration.Translation.FieldTranslations.Select(Function(x) ProcessTranslation(x, p_Migration) & " AS " & BracketF(x.TargetField & "_Expr")))

                    If p_Migration.Translation.AdvancedQuery Then
                        ' Advanced queries group by the unwrapped expressions of Group By fields
                        ' and turn each PostFilter into a HAVING condition on the wrapped
                        ' expression, e.g. (SUM(x) > 10).
                        SQLBuild1.GroupbyList.AddRange(p_Migration.Translation.FieldTranslations.Where(Function(x) x.AdvancedOption = "Group By").Select(Function(y) ProcessTranslation(y, p_Migration)))
                        SQLBuild1.HavingList.AddRange(p_Migration.Translation.FieldTranslations.Where(Function(x) x.PostFilter <> "").Select(Function(y) "(" & ProcessTranslation(y, p_Migration) & " " & y.PostFilter & ")"))

                    End If

                    AddSQLFrom(SQLBuild1, p_Migration)
                    AddSQLWhere(SQLBuild1, p_Migration)


                    MySQl = SQLBuild1.SQLStatement

                    If p_mode = _BLT_Table_BaseClass.EnumImportMode.FindDuplicates Then

                        ' Duplicates are defined by the target table's key fields, so without key
                        ' fields no query is built.
                        If p_Migration.TargetTable.Fields.Any(Function(x) x.Key) = False Then
                            DXstatus.Add(C_Message.Level.xError, "Unable to find duplicates without Target Table Key Fields! Please mark the keyfields appropriately first.", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Return Nothing
                        End If

                        Dim MyJoins As IEnumerable(Of String) = p_Migration.TargetTable.Fields.Where(Function(x) x.Key).Select(Function(a) BracketF(a.FieldName & "_Expr"))
                        Dim KeyFields As IEnumerable(Of String) = p_Migration.TargetTable.Fields.Where(Function(x) x.Key).Select(Function(a) BracketF(a.FieldName & "_Expr"))

                        ' The statement is wrapped twice: maintable is the full result, grouped
                        ' holds the key combinations that occur more than once, and the inner join
                        ' on all keys returns every row whose key combination is duplicated. E.g.
                        ' keys K1 and K2 give group by [K1_Expr], [K2_Expr] having
                        ' count([K1_Expr])>1.
                        MySQl = $"select * from ({SQLBuild1.SQLStatement}) maintable  {vbCrLf} {vbCrLf} " &
                                            $"INNER JOIN {vbCrLf} {vbCrLf}" &
                                            $"(select *  from {vbCrLf} {vbCrLf}" &
                                            $"(select {String.Join(",", MyJoins.Select(Function(g) ("raw." & g)))} " &
                                            $" From ({SQLBuild1.SQLStatement}) raw ) rawkeys {vbCrLf} {vbCrLf} group by " &
                                            $"{String.Join(", ", MyJoins.Select(Function(y) y))} having count({MyJoins.First})>1) grouped {vbCrLf} {vbCrLf}" &
                                             $"   On {String.Join(" AND ", MyJoins.Select(Function(a) ("maintable." & a & "=" & "grouped." & a)))}"

                    End If


            End Select

        Catch ex As Exception
            ' Errors in full translations force interaction with the user; other modes log
            ' silently. In both cases the result is Nothing.
            If p_mode = _BLT_Table_BaseClass.EnumImportMode.TranslateAll Then
                DXstatus.Add(C_Message.Level.xError, "Translation Error", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Else
                DXstatus.Add(C_Message.Level.xError, "Translation Error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            End If

            Return Nothing
        End Try

        Return MySQl

    End Function


    ''' <summary>
    ''' Translations with a SortSequence become ORDER BY items. Sequences are compared as text with
    ''' String.CompareTo, so 10A sorts before 2A. The second character sets the direction, B meaning
    ''' DESC, so each sequence needs at least two characters.
    ''' </summary>
    Protected Sub AddSQLSort(SQL As BLD_SQLParts, MyMigration As BLS_Migration)
        Dim SortableFields As List(Of BL_FieldTranslation)
        Dim SortableFieldList As List(Of BL_FieldTranslation)


        SortableFields = MyMigration.Translation.FieldTranslations.Where(Function(x) x.SortSequence <> "").ToList

        ' Sort the SortableFields list based on the y.SortSequence
        SortableFieldList = SortableFields
        ' SortableFieldList is the same list object, so sorting it reorders SortableFields, which
        ' is used below.
        SortableFieldList.Sort(Function(x, y) x.SortSequence.CompareTo(y.SortSequence))
        SQL.OrderbyList.AddRange(SortableFields.Select(Function(y) ProcessTranslation(y, MyMigration) & IIf(y.SortSequence(1) = "B", " DESC", "").ToString))

    End Sub


    Protected Sub AddSQLFrom(SQL As BLD_SQLParts, MyMigration As BLS_Migration)


        Dim AllJoinFields As List(Of String)

        ' The join keyword used between the tables; it is Nothing for SingleTable.
        SQL.FromJoinTYPE = TranslateJoin(MyMigration.Translation.JoinType)


        Select Case True
            Case MyMigration.SourceTables.Count < 2 ' a single table has no join condition
                SQL.FromJoinParts.AddRange(MyMigration.SourceTables.Select(Function(x) BracketT(x.ObjectName)))
            Case MyMigration.Translation.JoinType = BLF_JOIN.EnumJoinLogic.Cross
                ' For Cross Joins, there is no join condition to specify and the translation code would crash
                SQL.FromJoinParts.AddRange(MyMigration.SourceTables.Select(Function(x) BracketT(x.ObjectName)))
            Case Else
                ' For other joins,  the join condition needs to be specified
                For Each tbl In MyMigration.SourceTables
                    AllJoinFields = New List(Of String)
                    ' Each table's join conditions come from its source-view fields that have a
                    ' JoinName; the first table also gets an On part when it has such fields.
                    For Each JF In MyMigration.Translation.SourceViewFields.Where(Function(x) x.MyTable = tbl.ObjectName And Trim(NZ(x.JoinName, "")) > "")
                        Select Case True
                            ' A {AutoJoin} or {AutoField} token is replaced by the field name.
                            ' Otherwise, for included fields, the JoinName follows the field name,
                            ' e.g. field [CustId] with JoinName = [Orders].[CustId] gives
                            ' ([CustId] = [Orders].[CustId]).
                            Case JF.JoinName.Contains("{AutoJoin}", StringComparison.InvariantCultureIgnoreCase)
                                AllJoinFields.Add(String.Format(" ({0}) ", JF.JoinName.Replace("{AutoJoin}", JF.FieldName)))
                            Case JF.JoinName.Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase)
                                AllJoinFields.Add(String.Format(" ({0}) ", JF.JoinName.Replace("{AutoField}", JF.FieldName, True, Globalization.CultureInfo.InvariantCulture)))
                            Case JF.Include
                                AllJoinFields.Add(String.Format(" ({0} {1}) ", JF.FieldName, JF.JoinName))
                        End Select
                    Next
                    ' BuildPart receives the keyword On, the separator And and the collected
                    ' conditions.
                    SQL.FromJoinParts.Add(BracketT(tbl.ObjectName) & " " & BLD_SQLParts.BuildPart("On", "And", AllJoinFields))
                Next
        End Select

    End Sub

    Protected Sub AddSQLWhere(SQL As BLD_SQLParts, MyMigration As BLS_Migration)

        ' In filters with {AutoField}, the field name replaces the token wherever it appears,
        ' ignoring case. Other filters are appended to the field name, e.g. field [Amount] with
        ' filter > 100 gives ([Amount]> 100).
        SQL.WhereList.AddRange(MyMigration.Translation.SourceViewFields.Where(Function(x) NZ(x.Filter, "").Trim <> "").Select(Function(y) If(y.Filter.Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase), "(" & y.Filter.Replace("{AutoField}", y.FieldName, True, Globalization.CultureInfo.InvariantCulture) & ")", "(" & y.FieldName & y.Filter & ")"))) 'Add filters

        If Not MyMigration.Translation.Filter Is Nothing AndAlso MyMigration.Translation.Filter.Trim <> "" Then SQL.WhereList.Add(MyMigration.Translation.Filter)
    End Sub

    ''' <summary>
    ''' Compare uses FULL OUTER JOIN, so BuildSQL's comparison sees rows missing on either side.
    ''' SingleTable and unknown types give Nothing; unknown types also log an error.
    ''' </summary>
    Protected Overrides Function TranslateJoin(p_jointype As BLF_JOIN.EnumJoinLogic) As String
        Select Case p_jointype
            Case BLF_JOIN.EnumJoinLogic.LeftJoin
                Return "LEFT JOIN"
            Case BLF_JOIN.EnumJoinLogic.FullOuterJoin
                Return "FULL OUTER JOIN"
            Case BLF_JOIN.EnumJoinLogic.InnerJoin
                Return "INNER JOIN"
            Case BLF_JOIN.EnumJoinLogic.Compare
                Return "FULL OUTER JOIN"
            Case BLF_JOIN.EnumJoinLogic.Cross
                Return "CROSS JOIN"
            Case BLF_JOIN.EnumJoinLogic.SingleTable
                Return Nothing
            Case Else
                DXstatus.Add(C_Message.Level.xError, "Incorrect Join Type", p_jointype.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Checks syntax only. The expression is placed in a dummy SELECT against dbo.systables and
    ''' parsed offline by SqlParser, so column and table names are never resolved. The result is the
    ''' parser errors joined by line feeds, with the dummy names replaced, or an empty string when
    ''' there are none or when checking fails.
    ''' </summary>
    Public Function CheckExpression(DXObject As _BL_GENERICITem_BaseClass, ByRef p_Expression As String, ExpressionType As _BLCI_Connection_Interface.EnumExpressionType) As String Implements _BLCI_Connection_Interface.CheckExpression
        Dim SQLProjectDB As BLD_SQLParts
        Dim SQLResultString As String
        Dim ParseResult As SqlParser.Parser.ParseResult


        Try
            SQLProjectDB = New BLD_SQLParts(DXObject, BLD_SQLParts.DBProvider.MSSQLServer)
            ' A blank expression is normalized to an empty string through the ByRef parameter and
            ' counts as valid.
            If p_Expression Is Nothing OrElse p_Expression.Trim(" ".ToCharArray()) = "" Then
                p_Expression = ""
                Return ""
            End If
            Select Case ExpressionType
                Case _BLCI_Connection_Interface.EnumExpressionType.Translation
                    SQLProjectDB.SelectList.Add(p_Expression & ControlChars.Lf & "As E_x_p_r_1")
                    SQLProjectDB.FromJoinParts.Add("dbo.systables")
                    SQLProjectDB.WhereList.Add("[Dummyfield] = '0'")
                Case _BLCI_Connection_Interface.EnumExpressionType.Filter
                    SQLProjectDB.SelectList.Add("[DummyExpr]" & ControlChars.Lf & "As E_x_p_r_1")
                    SQLProjectDB.FromJoinParts.Add("dbo.systables")
                    ' A filter that starts with a quote or is numeric becomes a comparison, e.g.
                    ' 'A' turns into = 'A' and 42 into = 42; the caller sees this change through
                    ' ByRef.
                    If p_Expression.ToUpper.StartsWith("'"c) Or IsNumeric(p_Expression) Then
                        p_Expression = "= " & p_Expression
                    End If
                    Select Case True
                        ' Tokens are replaced in an upper-cased copy that is used only for
                        ' parsing; otherwise the filter follows [DummyField], as AddSQLWhere does
                        ' with real fields.
                        Case p_Expression.ToUpper.Contains("{AutoJoin}".ToUpper)
                            SQLProjectDB.WhereList.Add(p_Expression.ToUpper.Replace("{AutoJoin}".ToUpper, "[DummyField]"))
                        Case p_Expression.ToUpper.Contains("{AutoField}".ToUpper)
                            SQLProjectDB.WhereList.Add(p_Expression.ToUpper.Replace("{AutoField}".ToUpper, "[DummyField]"))
                        Case Else
                            SQLProjectDB.WhereList.Add("[DummyField] " & p_Expression)
                    End Select

                Case _BLCI_Connection_Interface.EnumExpressionType.Condition
                    ' Conditions are wrapped with ConditionSQL, the same way GetControlCondition
                    ' runs them.
                    SQLProjectDB.SelectList.Add(String.Format(ConditionSQL, p_Expression) & ControlChars.Lf & "As E_x_p_r_1")
                    SQLProjectDB.FromJoinParts.Add("dbo.systables")
                    SQLProjectDB.WhereList.Add("[Dummyfield] = '0'")
            End Select

            ParseResult = SqlParser.Parser.Parser.Parse(SQLProjectDB.SQLStatement)
            ' The dummy alias and field name are removed from the messages, so the messages refer
            ' to the user's own text.
            SQLResultString = String.Join(ControlChars.Lf, ParseResult.Errors.Select(Function(x) x.Message.Replace("As E_x_p_r_1", "").Replace("[DummyField]", "filtered field")))
            Return SQLResultString
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to check expression", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return ""
        End Try


    End Function


    ''' <summary>
    ''' converts generic translation (DXTranslate-function) into a SQL expression usable for SQL server
    ''' </summary>
    Public Function ProcessTranslation(DXTranslation As BL_FieldTranslation, DXMigration As BLS_Migration) As String

        Dim SQLExpression As String


        SQLExpression = DXTranslation.SourceField_Expr

        ' A blank source expression becomes the empty string literal ''.
        If NZ(SQLExpression, "") = "" Then Return "''"

        ' DXTRANSLATE() is replaced by the value-translation SQL; when no VTK value is set, the
        ' whole expression becomes ''.
        If SQLExpression.Contains("DXTRANSLATE()") Then
            If NZ(DXTranslation.VTK1 & DXTranslation.VTK2 & DXTranslation.VTK3 & DXTranslation.VTK4, "") = "" Then 'Avoid infinite loop
                SQLExpression = "''"
                Return SQLExpression
            End If

            Dim TSQLText As String
            TSQLText = DXMigration.Translation.GetValueTranslationSQL(DXTranslation)
            SQLExpression = Replace(SQLExpression, "DXTRANSLATE()", TSQLText)

        End If


        ' In advanced queries every field that is not Group By is wrapped: Expression adds only
        ' parentheses, and any other option is used as a function name, e.g. SUM gives SUM(expr).
        If DXMigration.Translation.AdvancedQuery AndAlso DXTranslation.AdvancedOption <> "Group By" Then
            If NZ(DXTranslation.AdvancedOption, "").Trim = "Expression" Then
                SQLExpression = "(" & SQLExpression & ")"
            Else
                SQLExpression = DXTranslation.AdvancedOption & "(" & SQLExpression & ")"
            End If
        End If

        Return SQLExpression
    End Function


    Public Async Function GetControlCondition(DXO As _BL_GENERICITem_BaseClass, Condition As String) As Task(Of Boolean?) Implements _BLCI_Connection_Interface.GetControlCondition
        Dim SQLText As String
        Dim result As Object

        ' The condition is evaluated on the server as select IIF(condition,'true','false'); CBool
        ' converts the returned text 'true' or 'false', and Nothing stays Nothing.
        SQLText = "select " & String.Format(ConditionSQL, Condition)
        result = Await RunSQLCommandForObject(DXO, SQLText, Nothing)
        If result Is Nothing Then Return Nothing
        Return CBool(result)
    End Function

    ''' <summary>
    ''' Produces the select columns for one field's value combination: the target name as a literal,
    ''' VTK1 to VTK4 as raw SQL (missing ones as ''), and an empty TValue. E.g. target Country with
    ''' VTK1 [Code] gives 'Country' AS TargetField, [Code] AS VTK1, '' AS VTK2, '' AS VTK3, '' AS
    ''' VTK4, '' AS [TValue].
    ''' </summary>
    Function FindCombSQL(DXTranslation As BL_FieldTranslation) As String

        Dim TSQLText As String

        ' Without any VTK value the field contributes only ''.
        If NZ(DXTranslation.VTK1 & DXTranslation.VTK2 & DXTranslation.VTK3 & DXTranslation.VTK4, "") = "" Then 'Avoid infinite loop
            TSQLText = "''"
        Else
            TSQLText = "'" & DXTranslation.TargetField & "' AS TargetField, "
            TSQLText = TSQLText & NZ(DXTranslation.VTK1, "''") & " AS VTK1, "
            TSQLText = TSQLText & NZ(DXTranslation.VTK2, "''") & " AS VTK2, "
            TSQLText = TSQLText & NZ(DXTranslation.VTK3, "''") & " AS VTK3, "
            TSQLText = TSQLText & NZ(DXTranslation.VTK4, "''") & " AS VTK4, " & "''"
            TSQLText = TSQLText & " AS [TValue]"
        End If

        Return TSQLText
    End Function

    Function FindCombSQLWhere(DXTranslation As BL_FieldTranslation) As String

        Dim SQLWhereClause As List(Of String) = New List(Of String)
        Return Nothing
    End Function




    ''' <summary>
    ''' QuoteIdentifier wraps the name in square brackets and doubles any closing bracket, e.g.
    ''' Order]x becomes [Order]]x].
    ''' </summary>
    Public Shared Function BracketF(FieldName As String) As String
        'Quote (=) all fieldnames as allows also for the use of reserved SQL words or numeric fields

        Return SQLCB.QuoteIdentifier(FieldName)
    End Function

    ''' <summary>
    ''' Removes one leading dbo. or [dbo]. and then always adds dbo., e.g. dbo.Sales and Sales both
    ''' give dbo.[Sales].
    ''' </summary>
    Public Shared Function BracketT(TableName As String) As String
        'only quote table name according to manual SQL, with dbo specification

        If TableName.StartsWith("dbo.") Then
            TableName = TableName.Substring(4)
        ElseIf TableName.StartsWith("[dbo].") Then
            TableName = TableName.Substring(6)
        End If
        Return "dbo." & SQLCB.QuoteIdentifier(TableName)
    End Function


    ''' <summary>
    ''' This function synchronizes all DXTables between database and script and also creates
    ''' auxilllary reports on staleness of the project.
    ''' </summary>
    Public Async Function SynchronizeToScriptVersion(InteractionLevel As C_Message.InteractionLevel) As Task(Of Boolean)
        Dim NumberofExistingDXTables As Integer = 0
        Dim NumberofExistingDXTablewithData As Integer = 0
        Dim ExistingSizeofDXTables As Nullable(Of Long) = 0
        Dim SizeofAllTables As Nullable(Of Long)
        For Each TableBaseClass As _BLT_Table_BaseClass In MyScript.DXObjects.Where(Function(x) TypeOf x.Value Is _BLT_Table_BaseClass).Select(Function(y) y.Value)
            NumberofExistingDXTables += 1
            ' A True check means the internal table exists and its DataSize has just been
            ' refreshed.
            If Await MyScript.MyIntDataConn.CheckIntTable(TableBaseClass) Then
                NumberofExistingDXTablewithData += 1
                ExistingSizeofDXTables += TableBaseClass.DXstatus.DataSize
            End If

            ' The status is reset after the check for every table, whether or not its table
            ' exists.
            Await TableBaseClass.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
        Next

        SizeofAllTables = Await GetSize()

        MyScript.DXstatus.Add(C_Message.Level.xInformation,
                              $"Database has been Synchronized to Script:  {vbCrLf} {NumberofExistingDXTablewithData} out of {NumberofExistingDXTables} New Script DXTables have data.{vbCrLf}  This represents {AISize(ExistingSizeofDXTables)} out of {AISize(SizeofAllTables)} of data in the attached database", InteractionLevel
                              )

        Return True
    End Function
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over this call through to the base class.
    ''' </summary>
    <DebuggerStepThrough>
    Public Overrides Async Function GetSingleValueFromDB(DBO As _BL_GenericItem_Interface, SQL As String) As Task(Of String) Implements _BLCI_Connection_Interface.GetSingleValueFromDB
        Return Await MyBase.GetSingleValueFromDB(DBO, SQL)
    End Function

End Class
