' Describes a table whose rows come from SQL run against the owning script's internal data
' connection rather than from an external source. DataSourceType decides how the table is fed: a
' target comes from translation, a non-target with blank SQL is filled by user input, and any
' other comes from the connection. Import resolves SQLInstructions through DXCP and runs the
' result on MyScript.MyIntDataConn, so MyScript must be set first. Check uses that same connection
' and shrinks its database once its size passes the BLCI_SQLLocalDB threshold.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Threading

Public Class BLTI_SQLLocalDB
    Inherits _BLT_Table_BaseClass


#Region "Serializable"

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Returned by objecttype, which is excluded from XML and JSON, so this constant is not written
    ''' into saved output through that property.
    ''' </summary>
    Public Const ConstObjectType As String = "DXTLocal"
    Public Const ConstTypeName As String = "Local Data"

    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName

    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2016/001"

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.Local_Data


    <DisplayName("SQL Instructions")>
    <Category("Local Data")>
    <Editor(GetType(DXLanguageSQLExpression), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("SQL Instructions for local Source Tables. This allows SQL script generated data to be used as source, for example, a list of week days, or have 10 different rows in a source table ")>
    Public Property SQLInstructions As String

    <DisplayName("Generated Final Path")>
    <Category("Local Data")>
    <JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' The table has no file or path, so nothing is shown to the user here.
            Return Nothing
        End Get
    End Property


    <Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection

    <Xml.Serialization.XmlIgnore>
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection

    <Xml.Serialization.XmlIgnore>
    <Browsable(True)>
    <JsonIgnore>
    Public Overrides ReadOnly Property DataSourceType As _BLT_Table_BaseClass.EnumDataSourceType
        Get
            ' Select Case True takes the first case that holds, so IsTarget wins even when
            ' SQLInstructions is filled; only non-targets are split by whether the SQL is blank or
            ' whitespace.
            Select Case True
                Case IsTarget
                    Return EnumDataSourceType.FromTranslation
                Case Not IsTarget And String.IsNullOrWhiteSpace(SQLInstructions)
                    Return EnumDataSourceType.FromUserInput
                Case Else
                    Return EnumDataSourceType.FromConnection

            End Select
        End Get
    End Property


#End Region

#Region "Connection"

    <Xml.Serialization.XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            ' Derived on each read from the script's internal connection; the setter ignores any
            ' assignment, so the value always follows MyScript.
            If MyScript Is Nothing Then Return Nothing
            Return MyScript.MyIntDataConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
        End Set
    End Property

    <DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)


        If Not MyScript Is Nothing Then
            If Not MyScript.MyIntDataConn Is Nothing Then
                Dim l_count = Await MyScript.MyIntDataConn.GetSize()
                ' If the comparison gives Nothing, the If below treats it as False and no shrink
                ' runs.
                Dim l_toobig As Boolean? = l_count > BLCI_SQLLocalDB.DatabaseShrinkTriggerSize

                If l_toobig Then

                    ' Single quotes in the database name are doubled so the name stays inside the
                    ' SQL literal, e.g. a'b becomes a''b.
                    Await MyScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(Nothing, $"DBCC SHRINKDATABASE ('{Replace(MyScript.MyIntDataConn.Name, "'", "''")}', TRUNCATEONLY)")
                End If

                Return True
            End If
        End If

        Return False
    End Function


    <DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(CT As CancellationToken) As Task(Of Boolean)
        ' No wizard steps are needed for a local table, so adding one always reports success.
        Return Await Task.FromResult(True)
    End Function


    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass

        ' The table reuses the script's connection rather than creating its own.
        Return Nothing

    End Function

#End Region

#Region "New Object"

    Public Sub New()
        ' Gives the default name, e.g. "New Local Data" from ConstTypeName.
        ObjectName = $"New {Me.TypeName}"
    End Sub


#End Region


    <DebuggerStepThrough>
    Public Overrides Async Function Import(p_Mode As _BLT_Table_BaseClass.EnumImportMode, CT As CancellationToken) As Task(Of DataTable)

        ' The same condition that makes DataSourceType report FromUserInput; such rows are entered
        ' by hand and have no SQL to run.
        If (Not IsTarget And String.IsNullOrWhiteSpace(SQLInstructions)) Then Throw New Exception("Manual table cannot be imported this way")

        ' Variables and properties inside the SQL text are resolved before it reaches the
        ' database, so the executed statement can differ from the stored one.
        Dim l_Instruction As String = DXCP(SQLInstructions, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing)
        Dim l_Res = Await MyScript.MyIntDataConn.RunSQLCommandForDataTable(Me, l_Instruction, False)

        Return l_Res
    End Function

    <DebuggerStepThrough>
    <DXNotYetImplemented> Public Overrides Async Function Export(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As CancellationToken) As Task(Of Boolean)

        Return Await Task.FromResult(True)
    End Function

End Class
