' Describes a step that points at a SharePoint drive through Microsoft Graph and keeps the
' connection, drive and directory settings shown in the property grid. GraphConnection is the
' single store for the connection, and GenericConnection reads and writes it too. GetFields locks
' the step, stamps the change time and builds fields from a directory listing, while Import,
' Export and Check return fixed results. The shared helpers GetDrives and SendFileAsync work on a
' BLC_GRAPH directly. GetDrives yields "Name::Id" entries, and SendFileAsync accepts such an entry
' or a bare id to upload or download one file.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports DXMessaging
Imports DXMessaging.MessageHandling
Imports Microsoft.Graph
Imports ModernSDTop.BLC
Imports BririNia.BL_PropertyGrid

Partial Public Class BLT_GRAPH
    Inherits _BLT_Table_BaseClass

    ''' <summary>
    ''' TypeName returns this, and the constructor uses it to build the default ObjectName, giving
    ''' "New GRAPH".
    ''' </summary>
    Public Const ConstTypeName As String = "GRAPH"
    Public Const ConstObjectType As String = "DXTGraph"

    Public Shared EmptyList As New List(Of String)

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    <Browsable(False)>
    <JsonIgnore> Public Overrides ReadOnly Property TypeName As String = ConstTypename

    <Browsable(False)>
    <JsonIgnore> Public Overrides ReadOnly Property Version As String = "2017_01_19"

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore()>
    Public Overrides ReadOnly Property IconName As System.Drawing.Image = My.Resources.SDResources.SharePoint

    ''' <summary>
    ''' Backing store read and written only through GraphConnection and GenericConnection.
    ''' </summary>
    Private Property _GraphConnection As BLC_GRAPH

    <DisplayName("DX Connection")>
    <Category("GRAPH Import")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("DX Connection To Text Files. Choose Dropdown To choose Or edit DX Connections.")>
    <JsonIgnore> Public Property GraphConnection As BLC_GRAPH
        Set(value As BLC_GRAPH)
            ' The previous connection is passed along with the new one, so this call must run
            ' before the field is overwritten.
            UpdateMyChildsParents(value, _GraphConnection)
            _GraphConnection = value
        End Set
        Get
            Return _GraphConnection
        End Get
    End Property

    ''' <summary>
    ''' Values from GetDrives have the form "Name::Id", and SendFileAsync strips them down to the id
    ''' part.
    ''' </summary>
    <DisplayName("DriveId")>
    <Category("GRAPH Import")>
    <TypeConverter(GetType(V_PropertyGridCombo_Graph_DropDowns))>
    <Description("Name of the Drive on Sharepoint")>
    Public Property DriveId As String

    <DisplayName("Path to Directory")>
    <Category("GRAPH Import")>
    <Description("Name of the Directory whose contents need to be listed.")>
    Public Property PathToDirectory As String

    <DisplayName("LocationType")>
    <Category("GRAPH Import")>
    <Description("Chose the location you would like to analyze")>
    Public Property LocationType As BLT_SFTP.EnumLocationType

    <XmlIgnore()>
    <Browsable(False)>
    Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            Return EnumFieldCatalogDerivationType.FromConnection
        End Get
    End Property
    <XmlIgnore()>
    <Browsable(False)>
    Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType
        Get
            Return EnumFieldCatalogDerivationType.Manual
        End Get
    End Property


    <DisplayName("Generated Final Path")>
    <Category("GRAPH Import")>
    <JsonIgnore>
    <XmlIgnore()>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' Reads GraphConnection without a null check, so it throws NullReferenceException
            ' while no connection is assigned.
            Return GraphConnection.UserDisplayGeneratedFinalPath &
                 $"[{PathToDirectory}"
        End Get
    End Property


    <JsonIgnore>
    <XmlIgnore()>
    <Browsable(False)>
    Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return GraphConnection
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' Assigning through GraphConnection's setter means the parent update also runs, and
            ' the value is converted to BLC_GRAPH on the way in.
            GraphConnection = value
        End Set
    End Property

    Sub New()
        MyBase.New()

        DriveId = "TextFile.txt"
        PathToDirectory = "TextFile.txt"
        ' The default location type is borrowed from the SFTP step's enumeration.
        LocationType = BLT_SFTP.EnumLocationType.RemoteSFTPDirectory
        ObjectName = "New " & TypeName
    End Sub


    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ' Replaces any existing connection through the setter, so the old and new objects both go
        ' through the parent update.
        GraphConnection = New BLC_GRAPH
        Return GraphConnection
    End Function

    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)

        ObjectName = "New SFTP Directory File Catalog"
        ' Both branches return False, so the wizard never reports that an object was created.
        If IsTarget Then
            Return Await Task.FromResult(False)
        End If

        Return Await Task.FromResult(False)

    End Function

#Disable Warning BC42105 ' Function does not return a value on all code paths
#Disable Warning BC42106 ' Function does not return a value on all code paths
    ''' <summary>
    ''' Succeeds unconditionally, without inspecting the connection or the drive settings.
    ''' </summary>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    <DXNotYetImplemented>
    Public Overrides Async Function Export(p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)
        Return False
    End Function
#Enable Warning BC42105 ' Function does not return a value on all code paths
#Enable Warning BC42106 ' Function does not return a value on all code paths

    Public Overrides Async Function GetFields(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' The Releaser is filled in by LockObject and is disposed in Finally only after the lock
        ' has been taken.
        Dim Locks As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        Dim dxLock As Boolean
        dxLock = LockManagement.LockObject(Me, Locks,
                         If(TaskContext.GetCurrentTaskId(), Guid.Empty))
        ' A step that is already locked fails at once with an abort-level status instead of
        ' waiting.
        If Not dxLock Then
            DXstatus.Add(C_Message.Level.xAbort, "Unable to analyze DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Try

            '  Select File. Get file catalog from connection
            ConfigLastChanged = Now.ToUniversalTime
            ' The change time set just above is in UTC, and the directory listing is handed to the
            ' GetFields overload that takes a field list.
            Return Await GetFields(SFTPCommunication.GetFieldsForDirectory(), CT)

        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to get fields", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Runs on success, on error and after the Return, so the lock is released on every
            ' path once it has been acquired.
            Locks.Dispose()
        End Try

    End Function


    Public Overrides Async Function Import(p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        ' Produces no table for any mode.
        Return Nothing
    End Function

    Public Shared Async Function SendFileAsync(DXO As _BL_GENERICITem_BaseClass, DXC As BLC_GRAPH,
                                          Direction As BLS_NewSend_SFTPFile.EnumSendReceive,
                                          CompressionMethod As DXCompression.EnumCompressionType,
                                          CompressionJelszo As String,
                                               driveID As String, SourceFilePath As String, TargetFilePath As String) As Task(Of Boolean)

        ' The client is disposed when the Using block ends, which includes the path where an
        ' exception was caught and logged.
        Using graphClient = DXC.CreateGraphClient
            Try
                ' For "Documents::b!x7", splitting on a single colon gives "Documents", "" and
                ' "b!x7", so index 2 yields the id. An input without "::" is used unchanged.
                Dim Drive = If(driveID.Contains("::"),
                driveID.Split(":", StringSplitOptions.None)(2), driveID)
                If Direction = BLS_NewSend_SFTPFile.EnumSendReceive.Send Then

                    ' The local source path is resolved by BLC_Folder.FinalFilePath, while the
                    ' target is a path relative to the drive root.
                    Dim SendName = BLC_Folder.FinalFilePath(SourceFilePath)
                    Dim targetpath As String = $"{TargetFilePath}"
                    Using stream As FileStream = File.OpenRead(SendName)
                        ' Uploads the whole file content to the item at that path.
                        Await graphClient.Drives(Drive).Root.ItemWithPath(targetpath).Content.PutAsync(stream)
                    End Using

                Else
                    Dim remoteFilePath As String = SourceFilePath
                    Dim localFilePath As String = TargetFilePath

                    '--- Get file content as a stream
                    Dim fileStream As System.IO.Stream = Await graphClient.Drives(Drive).Root.ItemWithPath(remoteFilePath).Content.GetAsync()
                    '--- Save the content to a local file
                    Using localFile As New System.IO.FileStream(localFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                        ' The local file was opened with FileMode.Create, so an existing file of
                        ' that name is truncated and overwritten.
                        Await fileStream.CopyToAsync(localFile)
                    End Using

                End If
                ' Reached only after the upload or download has completed without an exception.
                Return True
            Catch ex As Microsoft.Graph.ServiceException
                ' Each catch arm logs the same message on the caller's object DXO rather than on
                ' the connection, keeping the exception details.
                DXO.DXstatus.Add(C_Message.Level.xError, "Unable to Send or Receive Sharepoint file", ex, C_Message.InteractionLevel.TechnicalSilent)
            Catch AApiEx As Microsoft.Kiota.Abstractions.ApiException
                DXO.DXstatus.Add(C_Message.Level.xError, "Unable to Send or Receive Sharepoint file", AApiEx, C_Message.InteractionLevel.TechnicalSilent)
            Catch ex As Exception
                DXO.DXstatus.Add(C_Message.Level.xError, "Unable to Send or Receive Sharepoint file", ex, C_Message.InteractionLevel.TechnicalSilent)
            End Try
            ' Every caught failure ends here, so the caller sees only False and must read DXO's
            ' status for the reason.
            Return False
        End Using
    End Function

#Disable Warning BC42105 ' Function does not return a value on all code paths
#Disable Warning BC42106 ' Function does not return a value on all code paths
    Public Shared Async Function GetDrives(GraphConn As BLC_GRAPH, CT As Threading.CancellationToken) As Task(Of List(Of String))
        Try
            ' Each call builds its own client from the connection and disposes it when done.
            Using graphClient = GraphConn.CreateGraphClient

                '--- Get a site
                Dim site = Await graphClient.Sites(GraphConn.SharepointServerURL).GetAsync(cancellationToken:=CT)
                '--- Getting more info for the site
                Dim listCollection = Await graphClient.Sites(site.Id).Drives.GetAsync(cancellationToken:=CT)
                ' Joining name and id with "::" lets the dropdown show the name while
                ' SendFileAsync can still recover the id.
                Return listCollection.Value.Select(Function(d) d.Name & "::" & d.Id).ToList
            End Using
        Catch ex As Exception
            GraphConn.DXstatus.Add(C_Message.Level.xError, "Unable to connect to SharePoint", ex,
                                 C_Message.InteractionLevel.TechnicalSilent)
            ' Failure returns Nothing rather than an empty list, so callers must test for Nothing
            ' before enumerating.
            Return Nothing
        End Try

    End Function
#Enable Warning BC42105 ' Function does not return a value on all code paths
#Enable Warning BC42106 ' Function does not return a value on all code paths
End Class
