' Defines a table-style step that lists a directory's contents, either on the local drive or on a
' remote SFTP server reached through a BLC_SFTP connection. LocationType selects the path: Import
' reads locally through BLC_Folder.FinalFilePath or remotely through SFTPCommunication after
' resolving PathToDirectory with DXCP, and GetFinalPathForUser builds the matching display path.
' The field catalog comes from SFTPCommunication.GetFieldsForDirectory, read while the object is
' locked. Connections are assigned through the SFTPConnection property so the parent update runs.
' Compiled only for .NET Core targets.
#If NETCOREAPP Then


Imports System.ComponentModel
Imports System.Drawing.Design

Partial Public Class BLT_SFTP

    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "SFTP"
    Public Const ConstObjectType As String = "DXTSFTP"
    Private _Typename As String
    Private _Version As String
    Private _image As System.Drawing.Image

    ''' <summary>
    ''' Selects the branch taken by Import and by GetFinalPathForUser.
    ''' </summary>
    Public Enum EnumLocationType
        LocalDrive
        RemoteSFTPDirectory
    End Enum


    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Overrides ReadOnly Property objecttype() As String            ' Our Enumeration Constant List
        Get
            Return ConstObjectType
        End Get
    End Property


    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version() As String

        Get
            Return _Version
        End Get
    End Property


    <ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property IconName As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property


    ' type specific properties

    Private WithEvents _SFTPConnection As BLC_SFTP

    ' type specific properties
    ''' <summary>
    ''' SFTP Connection
    ''' </summary>
    <DisplayName("DX Connection")>
    <Category("SFTP Directory")>
    <Description("DX Connection To Text Files. Choose Dropdown To choose Or edit DX Connections.")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(UITypeEditor))>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property SFTPConnection() As BLC_SFTP
        Set(ByVal value As BLC_SFTP)
            ' Called before the field is replaced, so it receives both the new connection and the
            ' one being dropped.
            UpdateMyChildsParents(value, _SFTPConnection)
            _SFTPConnection = value
        End Set
        Get
            Return _SFTPConnection
        End Get
    End Property

    ' type specific properties

    <DisplayName("Path to Directory")>
    <Category("SFTP Directory")>
    <Description("Name of the Directory whose contents need to be listed.")>
    <Editor(GetType(V_UIFolderDialog), GetType(UITypeEditor))>
    Public Property PathToDirectory As String

    <DisplayName("LocationType")>
    <Category("SFTP Directory")>
    <Description("Chose the location you would like to analyze")>
    Public Property LocationType As BLT_SFTP.EnumLocationType


    <Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides ReadOnly Property SourceFieldListDerivation() As EnumFieldCatalogDerivationType
        Get

            ' Source fields are derived from the connection; target fields are maintained
            ' manually.
            Return EnumFieldCatalogDerivationType.FromConnection

        End Get
    End Property


    <Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides ReadOnly Property TargetFieldListDerivation() As EnumFieldCatalogDerivationType
        Get

            Return EnumFieldCatalogDerivationType.Manual

        End Get
    End Property

    ''' <summary>
    ''' The final location (path, link ,table name ...) of the object
    ''' </summary>
    <DisplayName("Generated Final Path")>
    <Category("SFTP Directory")>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Overrides ReadOnly Property GetFinalPathForUser As String
        Get

            ' A missing connection falls back to the local path form even when LocationType is
            ' remote, so this getter never dereferences Nothing.
            If SFTPConnection Is Nothing OrElse LocationType = EnumLocationType.LocalDrive Then

                Return BLC_Folder.FinalFilePath(PathToDirectory)

            Else

                ' For example, a connection display path "srv" and PathToDirectory "in" give
                ' "srv[in]"; the directory is shown unresolved here.
                Return SFTPConnection.UserDisplayGeneratedFinalPath & String.Format("[{0}]", PathToDirectory)

            End If

        End Get
    End Property

#Region "constructor/destructor"

    Sub New()

        _Typename = ConstTypeName
        _Version = "2017_01_19"
        _image = My.Resources.SDResources.SFTP_Directory


        ' Defaults pair the path "TextFile.txt" with the remote location type.
        PathToDirectory = "TextFile.txt"

        LocationType = EnumLocationType.RemoteSFTPDirectory

        ' TypeName reads _Typename, which is assigned first, giving "New SFTP".
        ObjectName = "New " & TypeName
    End Sub

#End Region

#Region "Implementation of needed Property Overrides"
    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass

        ' Goes through the property so UpdateMyChildsParents runs, replacing any connection
        ' already held.
        SFTPConnection = New BLC_SFTP

        Return SFTPConnection

    End Function
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    <ComponentModel.Browsable(False)>
    Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Set(ByVal value As _BLC_Connection_BaseClass)
            ' CType throws InvalidCastException for a connection that is not a BLC_SFTP; Nothing
            ' passes through unchanged.
            SFTPConnection = (CType(value, BLC_SFTP))
        End Set
        Get
            Return SFTPConnection
        End Get
    End Property

#End Region

#Region "Validation and Properties"

    ''' <summary>
    ''' Handles additional WizardInitialization. 
    ''' </summary>
    Overrides Async Function AddNewWizard(CT As System.Threading.CancellationToken) As Task(Of Boolean)

        ObjectName = "New SFTP Directory File Catalog"

        ' Both branches return False, so the wizard result does not depend on IsTarget; only
        ' ObjectName is changed.
        If IsTarget Then


            Return Await Task.FromResult(False)

        Else


            Return Await Task.FromResult(False)
        End If


    End Function

    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)

        ' Always reports success; p_DeepCheck has no effect.
        Return Await Task.FromResult(True)
    End Function

#End Region

#Region "IO Methods"
    <DebuggerStepThrough()>
    <DXNotYetImplemented()>
    Public Overrides Async Function [Export](ByVal p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Returns False without exporting anything, whatever p_mode is.
        Return False

    End Function
    <DebuggerStepThrough()>
    Public Overrides Async Function GetFields(CT As System.Threading.CancellationToken) As Task(Of Boolean)

        Dim LockHandle As IDisposable = Nothing
        ' The lock is keyed on the current task id, or Guid.Empty when there is none.
        Dim LockSuccess As Boolean = LockManagement.LockObject(Me, LockHandle, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))

        ' Returns before the Try block, so the Finally never disposes a handle that was not
        ' acquired.
        If Not LockSuccess Then
            DXstatus.Add(C_Message.Level.xAbort, "Unable to analyze DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        Try
            ' Stamps the configuration change time in UTC before the field list is rebuilt.
            ConfigLastChanged = Now.ToUniversalTime
            ' Passes the fixed directory field list to the overload that takes a list and the
            ' cancellation token.
            Return Await GetFields(SFTPCommunication.GetFieldsForDirectory(), CT)
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to get fields", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Releases the lock after success, error or cancellation alike.
            LockHandle.Dispose()
        End Try

    End Function


    <DebuggerStepThrough()>
    Public Overrides Async Function Import(ByVal p_Mode As _BLT_Table_BaseClass.EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of System.Data.DataTable)

        Select Case LocationType

            Case EnumLocationType.LocalDrive
                Return SFTPCommunication.ReadLocalDirectory(Me, BLC_Folder.FinalFilePath(PathToDirectory))

            Case EnumLocationType.RemoteSFTPDirectory
                ' PathToDirectory is resolved through DXCP only here, unlike the display path; the
                ' connection is passed as it stands.
                Return Await SFTPCommunication.ReadDirectory(Me, SFTPConnection, DXCP(PathToDirectory, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), CT)

            Case Else
                ' Any other LocationType value yields Nothing rather than an empty table.
                Return Nothing
        End Select

    End Function

#End Region

End Class
#End If
