' Represents a table on a SQL Server instance reached through a BLC_SQLLocalDB connection object,
' which it holds and also exposes through the base-class GenericConnection property. Check
' validates the base settings and then the table name. AddNewWizard and GetNewConnection create a
' fresh connection and register it with the script. Import builds a SELECT with BLD_SQLParts and
' fills a DataTable from it. Export copies the script's internal table into a new table with
' SELECT INTO.
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel

Public Class BLT_SQLLocalDB
    Inherits _BLT_Table_BaseClass


#Region "Public Properties"

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Constant, so the object type can be read without an instance; objecttype returns it.
    ''' </summary>
    Public Const ConstObjectType As String = "DXTSQLLocalDB"
    Public Const ConstTypeName As String = "SQLLocalDB"

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2016/001"

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.Local_Data

#End Region


#Region "Infrastructure Properties"

    ''' <summary>
    ''' Stored unescaped; Import and Export bracket it themselves, and Check rejects Nothing or
    ''' empty.
    ''' </summary>
    <DisplayName("Name of Local SQL Table")>
    <Category("SQL Server Table (Local)")>
    <TypeConverter(GetType(V_PropertyGridCombo_SQLLOCALDB_Databases))>
    <Description("SQL Server Table Name within the SQL Server on this computer")>
    Public Property SQLTableName As String

    <DisplayName("Connection to SQL Server")>
    <Category("SQL Server Table (Local)")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Connection to the SQL Server.")>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property LocalDBConn As BLC_SQLLocalDB
        Set(value As BLC_SQLLocalDB)
            ' Both the incoming and the replaced connection go to UpdateMyChildsParents before the
            ' field is overwritten, so the previous value is still available to it.
            UpdateMyChildsParents(value, _LocalDBConn)
            _LocalDBConn = value
        End Set
        Get
            Return _LocalDBConn
        End Get
    End Property
    Private _LocalDBConn As BLC_SQLLocalDB

    ''' <summary>
    ''' Both field catalogs are derived from the connection rather than kept on the table.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection
    <System.Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection

    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return LocalDBConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' CType throws InvalidCastException for a connection of any other type; Nothing passes
            ' through. Going through LocalDBConn keeps the parent update in its setter.
            LocalDBConn = CType(value, BLC_SQLLocalDB)
        End Set
    End Property

    <DisplayName("Generated Final Path")>
    <Category("SQL Server Table (Local)")>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Return "Not yet implemented"
        End Get
    End Property

#End Region

    ' ============================================================================================================ Public Functions

#Region "Public Functions"

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Base checks run first, and a failure there ends the check before the table name is
        ' looked at.
        If Not Await MyBase.Check(p_DeepCheck) Then Return False
        ' NZ maps Nothing to "", so a missing and an empty name both log the same error and return
        ' False.
        If NZ(Me.SQLTableName, "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "SQL Tablename is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

#Disable Warning CA2012 ' Use ValueTasks correctly
        Return True
#Enable Warning CA2012 ' Use ValueTasks correctly
    End Function

    Public Overrides Async Function AddNewWizard(CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Shows no dialog: it always replaces any existing connection with a new one and reports
        ' success.
        GetNewConnection()
        Return Await Task.FromResult(True)
    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ' Assigned through the property, not the field, so the parent update in the setter runs
        ' before registration.
        LocalDBConn = New BLC_SQLLocalDB()
        MyScript.AddToRegistry(LocalDBConn, BL_Project.EnumScenario.NewObject)
        Return LocalDBConn
    End Function

    Public Sub New()
        ' With TypeName "SQLLocalDB" the default name is "New SQLLocalDB".
        Me.ObjectName = "New " & TypeName
    End Sub

    ''' <summary>
    ''' Import data from source into the DataTable
    ''' The resulting DB object needs to be disposed by the client once the data is no longer needed
    ''' </summary>
    ''' <param name="p_Mode">Defines the type of import, DataSet or Structure only, as Select or as content into a temporary view or a local table</param>
    ''' <param name="CT">Cancellation token to let the process be cancelled in case of UI</param>
    <DXNotYetImplemented>
    Public Overrides Async Function Import(p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        Dim MyPartsBuilder = New BLD_SQLParts(MyScript, BLD_SQLParts.DBProvider.MSSQLServer)

        Dim ResultTable As New DataTable

        Try
            ' Use the SQL Finder to build the select / create and import statement

            MyPartsBuilder.GetPartsFromSourceTable(Me, p_Mode)

            ' Set after GetPartsFromSourceTable, so it replaces whatever FROM part the builder
            ' derived. Every "]" is doubled: the name a]b becomes [a]]b].
            MyPartsBuilder.FromFinal = "[" & Replace(Me.SQLTableName, "]", "]]") & "]"

            ' The token source bounds opening the connection with the SQL timeout; the command
            ' itself uses the script worker's timeout in seconds.
            Using MyCancelTokenSource = DX.GetCT(DX.CancellationTimeOut.SQL)
                Using mycmd As New SqlCommand
                    Using SQLConn As SqlConnection = Await BLC_SQLLocalDB.GetSQLConnection(LocalDBConn, MyCancelTokenSource.Token)
                        mycmd.Connection = SQLConn
                        mycmd.CommandTimeout = DX.ScriptWorker.SQLTImeOutInSeconds
                        mycmd.CommandText = MyPartsBuilder.SQLStatement()

                        Dim tableAdapter = New SqlDataAdapter(mycmd)
                        ' Fill adds columns and rows to ResultTable from the result of the SELECT.
                        tableAdapter.Fill(ResultTable)
                        tableAdapter.Dispose()
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller still gets ResultTable, which is
            ' empty or only partly filled.
            DXstatus.Add(C_Message.Level.xError, "Could not import SQL Local Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        ' The table is already complete here; FromResult only wraps it for the Task return type.
        Return Await Task.FromResult(ResultTable)

    End Function

    <DXNotYetImplemented>
    Public Overrides Async Function Export(p_mode As EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Uses the same connection and timeout setup as Import, but has no Try, so any failure
        ' propagates to the caller.
        Using MyCancelTokenSource = DX.GetCT(DX.CancellationTimeOut.SQL)
            Using mycmd As New SqlCommand
                Using SQLConn As SqlConnection = Await BLC_SQLLocalDB.GetSQLConnection(LocalDBConn, MyCancelTokenSource.Token)
                    mycmd.Connection = SQLConn
                    mycmd.CommandTimeout = DX.ScriptWorker.SQLTImeOutInSeconds
                    ' SELECT INTO creates the target table, and SQL Server raises an error if
                    ' a table of that name already exists in that database. The database and
                    ' table names are bracketed with every "]" doubled so that a name containing
                    ' "]" still reads as one identifier.
                    mycmd.CommandText = " SELECT * INTO [" & Replace(LocalDBConn.DatabaseName, "]", "]]") & "]..[" & Replace(SQLTableName, "]", "]]") & "] FROM " & Await MyScript.MyIntDataConn.GetIntTable(Me)
                    mycmd.ExecuteNonQuery()
                End Using
            End Using
        End Using
        ' Reached only when ExecuteNonQuery did not throw.
        Return Await Task.FromResult(True)
    End Function

#End Region

End Class
