' Supplies property-grid dropdown choices for ODBC settings, choosing the list by the name of the
' property being edited. For the table-name property it asks the edited object's connection for
' its available tables. For the connection-string property it offers a fixed set of sample
' connection strings for common drivers. The combo stays editable, so typed text is accepted
' alongside the listed choices, and conversion to and from String is declared supported.
Imports System.ComponentModel
Public Class V_PropertyGridCombo_ODBC_Connections
    Inherits StringConverter


    'Shows the dropdown button when set as True
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    'Controls whether the user may only pick items from the dropDownList
    'that is showed in the PropertyBox.
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean

        ' Return False to allow a editable Combobox (User can add or rename items)
        Return False
    End Function


    ''' <summary>
    ''' Template connection strings offered as starting points for the user to edit. They are held
    ''' per converter instance and are never modified by this class.
    ''' </summary>
    Dim ODBC_ConnectionStrings As New List(Of String) From
        {"Driver={SQL Server};Server=DataBaseServer;DataBase=DataBaseName;Uid=UserName;Pwd=Secret;",
  "Driver={SQL Server};Server=DataBaseServer;DataBase=DataBaseName;Trusted_Connection=Yes;",
  "Driver={SQL Server};Server=(localdb)\DX_LOCAL;Trusted_connection=yes;DATABASE=SAMPLELOCALDB;",
  "DRIVER={ODBC Driver 17 for SQL Server};server=(localdb)\DX_LOCAL;trusted_connection=true;database=__DXIe6ac0472-358c-4a54-9153-d849fc9daaa5;",
  "Driver={Microsoft Excel Driver (*.xls)};DriverId=790;Dbq=C:\path\Spreadsheet.xls;DefaultDir=C:\Defaultpath;",
  "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=C:\path\;Extensions=asc,csv,tab,txt;",
  "Data Source=.\SQLExpress;User Instance=true;User Id=Username;Password=Secret;AttachDbFilename=C:\Path\DatabaseName.mdf;",
  "Data Source=.\SQLExpress;User Instance=true;Integrated Security=true;AttachDbFilename=C:\Path\DatabaseName.mdf;",
  "Driver={Microsoft Access Driver (*.mdb)};Dbq=C:\Path\Databasename.mdb;Uid=Admin;Pwd=Secret;",
  "Driver={Microsoft ODBC for Oracle};Server=OracleServer.world;Uid=UserName;Pwd=Secret;",
  "Driver={Oracle ODBC Driver};Dbq=MyDatabaseDefinedInTSNamesOra;Uid=Admin;Pwd=Secret;",
  "Driver={IBM DB2 ODBC DRIVER};Database=DatabaseName;HostName=ServerName;Protocol=TCPIP;Port=PortNumber;Uid=Admin;Pwd=Secret;",
  "Driver={MySQL};Server=localhost;Option=16834;Database=DatabaseName;",
  "Driver={MySQL};Server=db.domain.com;Option=131072;Port=3306;Stmt=;Database=DatabaseName;Uid=Admin;Pwd=Secret;"}

    ''' <summary>
    ''' Builds a new list on every call, so table names reflect the connection's state each time the
    ''' dropdown opens.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Dim CollectionValues As New List(Of String)
        ' Requires a non-null context with a property descriptor. Any property name other than the
        ' two cases below gets an empty dropdown.
        Dim PropertyName As String = context.PropertyDescriptor.Name
        Select Case PropertyName
            Case "ODBCTableName"
                ' The edited instance is assumed to be a BLT_ODBC; the implicit conversion throws
                ' for any other type.
                Dim ODBCObject As BLT_ODBC = context.Instance

                ' The current table name is resolved by DXCP at the DXStatementsOnly depth, and
                ' that result is handed to GetAvailableTables, whose returned names fill the
                ' dropdown.
                CollectionValues.AddRange(ODBCObject.ODBCConn.GetAvailableTables(ODBCObject.DXCP(ODBCObject.ODBCTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)))
            Case "SEC___ConnectionString"
                ' The templates are copied into the new list, so the returned collection does not
                ' share the field's list.
                CollectionValues.AddRange(ODBC_ConnectionStrings)
        End Select
        Return New StandardValuesCollection(CollectionValues)
    End Function

    ''' <summary>
    ''' Every path ends in the base StringConverter conversion, which turns the typed string into
    ''' the edited value.
    ''' </summary>
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
        If context Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
        Dim PropertyName As String = context.PropertyDescriptor.Name
        Select Case PropertyName
            Case "ODBCTableName"
            Case "ConnectionString"
        End Select
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    ''' <summary>
    ''' Without a context this returns Nothing rather than a string. With a context, the base
    ''' converter produces the output.
    ''' </summary>
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
        If context Is Nothing Then Return Nothing
        Dim PropertyName As String = context.PropertyDescriptor.Name
        Select Case PropertyName
            Case "ODBCTableName"
            Case "ConnectionString"
        End Select
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ''' <summary>
    ''' String sources are accepted explicitly; the base converter decides for every other type.
    ''' </summary>
    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    ''' <summary>
    ''' String targets are accepted explicitly; the base converter decides for every other
    ''' destination type.
    ''' </summary>
    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class
