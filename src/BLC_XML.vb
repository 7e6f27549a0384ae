' Describes a connection to a local folder of files rather than to a server. The constructor fixes
' the type name, version, icon, connection type and kind, and an empty user parameter list, while
' the folder itself comes from DirectoryPath. Each member that touches the disk passes
' DirectoryPath through DXCP with DXStatementsOnly, so the folder is resolved again on every call.
' Check only tests that a path was entered, GetTables lists the folder's files, and DeleteDB moves
' the whole folder to the recycle bin.
Imports System.ComponentModel

Public Class BLC_XML
    Inherits _BLC_Connection_BaseClass


#Region "Declarations"

    ''' <summary>
    ''' Returns the shared constant, so every instance reports the same object type, and it is
    ''' hidden from the property grid, XML and JSON.
    ''' </summary>
    <Browsable(False)> <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCXML"
    Public Const ConstTypeName As String = "XML"
    ''' <summary>
    ''' These backing fields are filled once in New, and TypeName, Version and IconName expose them
    ''' read-only.
    ''' </summary>
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <Browsable(False)> <Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False)> <Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False)> <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property IconName As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property

    <Text.Json.Serialization.JsonIgnore()> <Browsable(False)> <Xml.Serialization.XmlIgnore> Public Overrides Property ConnectionType() As _BLC_Connection_BaseClass.EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(ByVal value As _BLC_Connection_BaseClass.EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    <Text.Json.Serialization.JsonIgnore()> <Browsable(False)> <Xml.Serialization.XmlIgnore> Public Overrides Property ConnectionKind() As _BLC_Connection_BaseClass.EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(ByVal value As _BLC_Connection_BaseClass.EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property


    <Text.Json.Serialization.JsonIgnore()> <Browsable(False)> <Xml.Serialization.XmlIgnore> Public Overrides Property UserParameterList() As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(ByVal value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    <Category("Text"), Description("Path to the folder the Text Files are located. Do not include the filename itself, only the folder. (It is optional to include the closing hash)")>
    <DisplayName("Directory Path")>
    Public Property DirectoryPath As String

    <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' Resolves the path the same way, and to the same depth, as GetTables and DeleteDB, so
            ' the displayed path matches the folder those calls would use.
            Return DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property

#End Region

#Region "Initialization"

    Public Sub New()
        _Typename = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.XML
        ConnectionType = EnumConnectiontype.XML
        ConnectionKind = EnumConnectionKind.LocalDirectory
        ' Starts with an empty list rather than Nothing, so the getter returns a usable list until
        ' a caller assigns another.
        UserParameterList = New List(Of ParameterKeyPair)
        ObjectName = "Folder for Text File"
    End Sub


#End Region

#Region "Connection and Connect"


    <DebuggerStepThrough> Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As System.Threading.Tasks.Task(Of Boolean)

        'Check if the folder path is set
        If DXC.NZ(DirectoryPath, "") = "" Then
            DXstatus.Add(C_Message.Level.xError, "Missing File Path", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function

    'Anzeige der files im Ordner
    Public Function GetTables(Optional FullName As Boolean = False) As List(Of String)
        Try
            ' With FullName the full paths from GetFiles are returned; otherwise GetName keeps
            ' only the last part of each, so Data\a.xml becomes a.xml.
            If FullName = True Then
                Return My.Computer.FileSystem.GetFiles(DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)).ToList
            Else
                Return My.Computer.FileSystem.GetFiles(DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)).Select(Function(x) My.Computer.FileSystem.GetName(x)).ToList
            End If

        Catch ex As Exception
            ' Any exception, not only a missing folder, lands here, shows a message box and yields
            ' an empty list, so callers never see the exception.
            Dim list As New List(Of String)
            MessageBox.Show("File folder " & DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) & " was not found")
            Return list
        End Try
    End Function

    <DXNotYetImplemented>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        ' Returns True without touching the disk; only Check looks at the path.
        Return True
    End Function


#End Region

#Region "DB Functions"

    Public Sub DeleteDB() 'Löschen der db
        Try
            ' AllDialogs shows the shell's confirmation and progress dialogs, and a cancel by the
            ' user raises an exception that the Catch below handles.
            My.Computer.FileSystem.DeleteDirectory(DXCP(DirectoryPath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), FileIO.UIOption.AllDialogs, FileIO.RecycleOption.SendToRecycleBin)
        Catch ex As Exception
            ' A failure is only recorded in DXstatus and not rethrown, so the caller cannot tell
            ' from the call itself whether the folder was removed.
            DXstatus.Add(C_Message.Level.xError, "Could not delete Folder", C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub

#End Region
End Class
