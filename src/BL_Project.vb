' Defines the project object that is the root and registry of a script: every child item (steps,
' tables, connections and so on) sits in the DXObjects dictionary under a "TypeGroup:ObjectName"
' key, and lookups, renames, additions and deletions all go through that key. Items enter one at a
' time through AddToRegistry, or in bulk through the DXObjectsList setter when JSON is loaded,
' which also settles duplicate keys. Both routes point each item's MyScript and status owner back
' at the project. Views such as MyConnections and ConnectionParameters are rebuilt from the
' dictionary on every read. Audit timestamps drive Dirty and ShouldSaveTemporaryBackup,
' BackUpFileName names the local backup that CloseAsync deletes, and MyPTVSSKey links the project
' to a cloud script version.
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Diagnostics.Eventing
Imports System.IO
Imports System.Net.Mail
Imports System.Text.Json.Serialization
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Xml.Serialization
Imports BririNia.BL_Project

''' <summary>
''' Project Class
''' </summary>
<XmlRoot("BL_Project")>
Public Class BL_Project
    Inherits _BL_Group_BaseClass
    ''' <summary>
    ''' Also feeds the constructor's default name, so a new project starts as "NewDX Project".
    ''' </summary>
    Public Const ConstTypeName = "DX Project"
    Public Const ConstObjectType As String = Nothing
    <JsonIgnore>
    <Browsable(False)>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            ' The project reports no object type, which matches ConstObjectType being Nothing.
            Return Nothing
        End Get
    End Property

    <JsonIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName

    ''' <summary>
    ''' Each instance loads its icon image from the resources once, when it is constructed; IconName
    ''' returns this same image on every read.
    ''' </summary>
    Private _image As Image = My.Resources.SDResources.Script

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <JsonIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property Version As String = "2016/001"

    <JsonInclude>
    <DisplayName("Script Created Version")>
    <Browsable(True)>
    <Category("Audit")>
    <Description("The version of DX Script Worker when this script was created")>
    Public Property ScriptCreatedVersion As String

    <JsonInclude>
    <DisplayName("Script Last Saved Version")>
    <Browsable(True)>
    <Category("Audit")>
    <Description("The version of DX Script Worker when this script was last saved")>
    Public Property ScriptLastSavedVersion As String

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property MyConnections As List(Of _BLC_Connection_BaseClass)
        Get
            ' Goes through GetObjects, so the connections come back sorted by ObjectName, and
            ' subclasses of the connection base type are included.
            Return GetObjects(GetType(_BLC_Connection_BaseClass)).Cast(Of _BLC_Connection_BaseClass)().ToList
        End Get
    End Property
    Enum SerializationType
        Json
        XML
    End Enum


    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property ConnectionParameters As List(Of BL_USERConstants)
        Get
            ' Only input connections are kept. OrderBy is stable, so connections that share a
            ' ConnectionType keep GetObjects' name order. For example, a connection named "Src"
            ' becomes a parameter with Key "@Src", Caption "Src" and ExtraProperties
            ' "<kind>,<type>", carrying its current runtime value and a reference back to the
            ' connection.
            Return MyConnections.Where(Function(x) x.IsInput).OrderBy(Function(x) x.ConnectionType).Select(Function(x)
                                                                                                               Dim aBL_USERConstants As New BL_USERConstants With {
                                                                                                               .Key = "@" & x.ObjectName,
                                                                                                               .Caption = x.ObjectName,
                                                                                                               .InputType = BL_USERConstants.EnumInputType.SSConnectionUID,
                                                                                                               .Required = x.Required,
                                                                                                               .Visibility = x.Visible,
                                                                                                               .ExtraProperties = $"{x.ConnectionKind},{x.ConnectionType}",
                                                                                                               ._RunTimeValue = x.RunTimeParameterValue,
                                                                                                               .ConnectionObject = x
                                                                                                               }
                                                                                                               Return aBL_USERConstants
                                                                                                           End Function).ToList
        End Get
    End Property

    <DisplayName("Script Parameters")>
    <Browsable(False)>
    Public Property UserConstants As List(Of BL_USERConstants)
    ''' <summary>
    ''' Enciphered DX text-based password. If not blank between scripts the script worker will ask for a password.
    ''' </summary>
    <DisplayName("DX Project Pasword")>
    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Property SEC___DXJelszo As String

    ''' <summary>
    ''' Every project starts with a project-specific status object rather than the base status type.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    Public Overrides Property DXstatus As C_DXSTATUS_BaseClass = New C_DXSTATUS_Project

    <Browsable(False)>
    <JsonIgnore>
    Public Property MyIntDataConn As BLCI_SQLLocalDB

    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property BackUpFileName As String
        Get
            Dim aName As String
            ' With no cloud key, the project name is made file-safe: splitting on invalid
            ' file-name characters and joining with "_" swaps each one for an underscore.
            ' "My:Script" becomes "My_Script.dxb~".
            If MyPTVSSKey Is Nothing Then
                aName = String.Join("_", ObjectName.Split(System.IO.Path.GetInvalidFileNameChars()))
                aName = aName & ".dxb~"
            Else
                ' With a cloud key, the key string gives the name, with "#" replaced by "_", so
                ' two projects tied to the same cloud version share one backup path.
                aName = MyPTVSSKey.ToKeyString().Replace("#", "_") & ".dxb~"
            End If
            Return System.IO.Path.Combine(CScriptWorker.ScriptWorkerCurrentDirectory, aName)
        End Get
    End Property

    <DisplayName("Script Type")>
    <Browsable(False)>
    <Category("Local Process")>
    <Description("Number of messages to store for each DX Object Status")>
    Public Property ScriptType As EnumScriptTypes = EnumScriptTypes.Local

    <JsonIgnore>
    <XmlIgnore>
    <Browsable(True)>
    <Category("General")>
    <JsonInclude>
    <DisplayName("Tags")>
    Public Property MyTags As List(Of ParameterKeyPair)
        Get
            ' The cloud object is looked up synchronously, in LocalOrCloud mode, for the null
            ' check and again for the read. With no key, or no object found, there are no tags.
            If MyPTVSSKey Is Nothing OrElse MyPTVSSKey.MySSObjectNonAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud) Is Nothing Then Return Nothing
            Return MyPTVSSKey.ToSSObjectNonAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud).Tags
        End Get
        Set(value As List(Of ParameterKeyPair))
            ' The setter has the same guard, so with no key or no cloud object the new tags are
            ' silently dropped.
            If MyPTVSSKey Is Nothing OrElse MyPTVSSKey.MySSObjectNonAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud) Is Nothing Then
                Return
            End If
            MyPTVSSKey.ToSSObjectNonAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud).Tags = value
        End Set
    End Property

    Public Enum EnumProjectDB As Integer
        Keep
        Discard
        Ask
    End Enum

    Public Enum EnumScriptTypes As Integer
        Local
        Cloud
    End Enum

    <DisplayName("Number of Messages to remember")>
    <Browsable(False)>
    <Category("Local Process")>
    <Description("Number of messages to store for each DX Object Status")>
    <XmlIgnore>
    <JsonIgnore>
    Public Property MaxMessageCount As Integer = 200

    <XmlIgnore>
    <JsonIgnore>
    Private Property _LastSavedPath As String

    <DisplayName("Last Saved Path")>
    <JsonIgnore>
    <[ReadOnly](True)>
    <Category("Audit")>
    <Description("Path the Project was last saved to")>
    Public Property LastSavedPath As String
        Get
            Return _LastSavedPath
        End Get
        Set(value As String)
            ' Assigning the same path again is a no-op.
            If _LastSavedPath = value Then Return
            _LastSavedPath = value
        End Set
    End Property

    <JsonInclude>
    <[ReadOnly](True)>
    <Category("Audit")>
    <DisplayName("Main Script Directory")>
    Public Property MainDirectory As String

    <DisplayName("Local File Last Saved By")>
    <[ReadOnly](True)>
    <JsonIgnore>
    <Category("Audit")>
    <Description("The name of the User who last saved this Script Version to a file")>
    Public Property LastSavedBy As String = Nothing

    <DisplayName("Local File Last Saved Date")>
    <[ReadOnly](True)>
    <JsonIgnore>
    <Category("Audit")>
    <Description("Last date and time this Script Version was saved to a file")>
    Public Property LastSavedAt As DateTime? = Nothing

    <DisplayName("Last Configuration Change")>
    <[ReadOnly](True)>
    <JsonIgnore>
    <Category("Audit")>
    <Description("Last Date and Time this Script Version was changed after it was retrieved from the Cloud")>
    Public Property LastConfigChangeAt As DateTime = DateTime.MinValue

    <DisplayName("Last Backed Up")>
    <[ReadOnly](True)>
    <JsonIgnore>
    <Category("Audit")>
    <Description("Last date and time this Script Version was automatically backed up")>
    Public Property LastBackedUpAt As DateTime? = Nothing

    <DisplayName("Standard Scriplets")>
    <Browsable(False)>
    <JsonIgnore>
    Public Property NORSANORScriplets As List(Of DXScriplet) = New List(Of DXScriplet)

    <DisplayName("Local Scriplets")>
    <Browsable(False)>
    <JsonInclude>
    Public Property Scriplets As List(Of DXScriplet) = New List(Of DXScriplet)

    <XmlIgnore>
    <JsonIgnore>
    <[ReadOnly](True)>
    <Category("Audit")>
    <DisplayName("Date and Time this Script Version was last loaded from a local file")>
    Public Property LastLoadedAt As DateTime? = Nothing

    <Browsable(True)>
    <Category("General")>
    <XmlIgnore>
    <JsonIgnore>
    <[ReadOnly](True)>
    Public Overrides ReadOnly Property ObjectPath As String
        Get
            Return $"{ObjectName}"
        End Get
    End Property


    <JsonIgnore>
    <XmlIgnore>
    <Browsable(False)>
    Public Property DXObjects As Dictionary(Of String, _BL_GENERICITem_BaseClass) = New Dictionary(Of String, _BL_GENERICITem_BaseClass) 'Contains all children objects (steps, tables, ...)

    <XmlIgnore>
    <JsonInclude>
    <Browsable(False)>
    Public Property DXObjectsList As List(Of _BL_GENERICITem_BaseClass)
        Get
            ' The getter is the persisted form of DXObjects, because DXObjects itself is
            ' JSON-ignored. Items whose objecttype is "DXCSQL" are left out of it.
            Return DXObjects.Select(Function(x) x.Value).Where(Function(x) x.objecttype <> "DXCSQL").ToList
        End Get
        Set(value As List(Of _BL_GENERICITem_BaseClass))
            Try
                ' The setter replaces the whole registry, so assigning a list discards anything
                ' registered before.
                DXObjects.Clear()
                For Each DXBT In value
                    Dim strKey = DXObjectKey(DXBT.TypeGroup, DXBT.ObjectName)
                    If DXObjects.ContainsKey(strKey) Then
                        ' A duplicate key is judged by comparing the JSON of both objects.
                        ' Identical duplicates are dropped without a message; only the first copy
                        ' is kept.
                        Dim strSerialized1 = DXJSON.MSerialize(DXBT)
                        Dim strSerialized2 = DXJSON.MSerialize(DXObjects(strKey))
                        If strSerialized1 = strSerialized2 Then
                            'it's fine
                        Else
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"DX Script had the object key twice and they are not the sames: {strKey} ", String.Join(vbCrLf, DXJSON.CompareRecursive("Object1", strSerialized1, "Object2", strSerialized2).Select(Function(x) x.Key & ": " & x.Value)), C_Message.InteractionLevel.TechnicalForceInteraction)
                            ' A differing duplicate is kept under a new name,
                            ' "!Recovered_<name>_2", then "_3" and so on, until a free key is
                            ' found or the counter passes 90. It is also attached to the script's
                            ' children and parents.
                            Dim strObjectName = DXBT.ObjectName
                            Dim i = 2
                            Do
                                DXBT.ObjectName = "!Recovered_" & strObjectName & "_" & i
                                strKey = DXBT.ObjectKey
                                If DXObjects.ContainsKey(strKey) Then
                                    i += 1
                                Else
                                    Exit Do
                                End If
                                If i > 90 Then Exit Do
                            Loop
                            DXObjects.Add(strKey, DXBT)
                            MyScript.Children.Add(DXBT)
                            DXBT.DXParents.Add(MyScript)
                        End If
                    Else
                        DXObjects.Add(strKey, DXBT)
                    End If
                Next
            Catch ex As Exception
                ' An exception stops the loop, so items after the failing one are not registered.
                ' The error is reported instead of thrown.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"DX Script Loading Error: {ex} ", C_Message.InteractionLevel.TechnicalForceInteraction)
            End Try
            ' This runs even after an error. Every registered item gets its status owner and
            ' MyScript pointed at this project.
            For Each aTuple In DXObjects
                aTuple.Value.DXstatus.MyOwner = aTuple.Value
                aTuple.Value.MyScript = Me
            Next
        End Set
    End Property

    Private _PTVKEY As SSObjectKey

    <Browsable(True)>
    <[ReadOnly](True)>
    <DisplayName("Cloud Script Version ObjectKey")>
    <Category("Cloud")>
    Public Property MyPTVSSKey As SSObjectKey
        Get
            Return _PTVKEY
        End Get
        Set(value As SSObjectKey)
            ' Every assigned key is passed through SSObjectKey.GetObjectKey, so the stored key may
            ' not be the same instance that was assigned.
            _PTVKEY = SSObjectKey.GetObjectKey(value, Nothing, Nothing)
        End Set
    End Property

    Public Function Dirty() As Boolean
        Dim dtmLastTimeAvailablelocally As DateTime
        ' The reference time is the later of LastLoadedAt and LastSavedAt, with a missing one
        ' ignored; with both missing it is DateTime.MinValue. Example: loaded at 10:00, saved at
        ' 11:00, last change at 10:30 gives a reference of 11:00, so the result is False.
        If LastLoadedAt Is Nothing And LastSavedAt Is Nothing Then
            dtmLastTimeAvailablelocally = DateTime.MinValue
        ElseIf LastSavedAt Is Nothing Then
            dtmLastTimeAvailablelocally = LastLoadedAt
        Else
            If LastLoadedAt Is Nothing OrElse LastLoadedAt < LastSavedAt Then
                dtmLastTimeAvailablelocally = LastSavedAt
            Else
                dtmLastTimeAvailablelocally = LastLoadedAt
            End If
        End If
        ' The comparison is strict, so a change stamped at exactly the reference time does not
        ' count as dirty. With no load or save yet, any change after DateTime.MinValue makes the
        ' project dirty.
        If LastConfigChangeAt > dtmLastTimeAvailablelocally Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub New()
        ObjectName = "New" & TypeName
        ' The project is its own script, which lets code that goes through MyScript, such as
        ' CloseAsync, work on the project as well as on its children.
        MyScript = Me
    End Sub

    Public Function ShouldSaveTemporaryBackup() As Boolean
        ' Background runs never ask for a temporary backup.
        If DX.InitialGlobalExecutionParameters.Background Then Return False
        'We do not do a temporary save in background execution
        Dim dtmLastSavedAt As Date = DXC.NZ(LastSavedAt, DateTime.MinValue)
        Dim dtmLastBackedUpAt As Date = DXC.NZ(LastBackedUpAt, DateTime.MinValue)
        ' LastStatusActivity is a shared member of the status base class, so status activity
        ' anywhere is compared with this project's later of last save and last backup. Activity
        ' after both means a backup is due.
        If DXC.MaxDate(dtmLastBackedUpAt, dtmLastSavedAt) < C_DXSTATUS_BaseClass.LastStatusActivity Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Creates a new DX Item (Step Part/Property or Script) 
    ''' </summary>
    Public Shared Function NewDXItem(DXType As Type) As _BL_GenericItem_Interface
        ' The three base types are refused and give Nothing. Any other type is built by
        ' Activator.CreateInstance, which needs an accessible parameterless constructor and throws
        ' otherwise.
        If DXType Is GetType(_BL_GENERICITem_BaseClass) Or
            DXType Is GetType(_BLC_Connection_BaseClass) Or
            DXType Is GetType(_BLT_Table_BaseClass) Then
            Return Nothing
        End If
        Return Activator.CreateInstance(DXType)
    End Function

    Public Function RenameInRegistry(DXobject As _BL_GENERICITem_BaseClass, NewName As String) As Boolean
        ' The project is not stored in DXObjects, so renaming it only changes its name.
        If TypeOf DXobject Is BL_Project Then
            DXobject.ObjectName = NewName
            Return True
        End If
        Dim NewDXObjectKey = DXObjectKey(DXobject.TypeGroup, NewName)

        ' The new key is checked first. A clash shows a message box and leaves the object and the
        ' registry unchanged.
        If DXObjects.ContainsKey(NewDXObjectKey) Then
            MessageBox.Show("The Object Name '" & NewName & "' already exists in this project")
            Return False
        End If
        ' The object is added under the new key before the old key is removed. The old key is
        ' built from ObjectName while it still holds the old name, so the name must change last.
        ' Example: "Table:A" renamed to "B" adds "Table:B", removes "Table:A", then sets the name.
        DXObjects.Add(NewDXObjectKey, DXobject)

        DXObjects.Remove(DXObjectKey(DXobject.TypeGroup, DXobject.ObjectName))
        DXobject.ObjectName = NewName
        Return True
    End Function

    Public Enum EnumScenario
        MatchObject
        NewObject
    End Enum
    ''' <summary>
    ''' Adds object to the script registry i.e DXObjects dictionary, object hierarchy (DXParents/children)
    ''' </summary>
    Public Function AddToRegistry(DXObject As _BL_GENERICITem_BaseClass, Scenario As EnumScenario) As _BL_GENERICITem_BaseClass
        If DXObject Is Nothing Then Return Nothing
        ' Ownership is set before the scenario is handled, so even an object that is then thrown
        ' away for a match ends up pointing at this project.
        DXObject.DXstatus.MyOwner = DXObject
        DXObject.MyScript = Me
        ' Select Case True runs the first Case that holds. The project is handled first, and step
        ' types always take the NewObject branch and get a unique name, even when MatchObject is
        ' passed.
        Select Case True
            Case TypeOf DXObject Is BL_Project
            'The Project is always in the registry. We do not add it again
            Case Scenario = EnumScenario.NewObject OrElse TypeOf DXObject Is _BLS_StepType_BaseClass
                GenerateDXObjectName(DXObject)
                DXObjects.Add(DXObjectKey(DXObject.TypeGroup, DXObject.ObjectName), DXObject)
            Case Scenario = EnumScenario.MatchObject
                ' On a match the existing registered object is returned in place of the argument,
                ' and SerializationFollowUp is skipped for it.
                If ObjectExists(DXObject) Then
                    Dim EXistingObject = DXObjects(DXObjectKey(DXObject.TypeGroup, DXObject.ObjectName))
                    DXObject = Nothing
                    Return EXistingObject
                Else
                    DXObjects.Add(DXObjectKey(DXObject.TypeGroup, DXObject.ObjectName), DXObject)
                End If
        End Select
        ' Follow-up is always run with the XML serialization type, whatever format the object came
        ' from.
        DXObject.SerializationFollowUp(Scenario, SerializationType.XML)
        Return DXObject
    End Function

    Public Overrides Sub SerializationFollowUp(Scenario As EnumScenario, SerializationType As SerializationType)
        Select Case SerializationType
            Case SerializationType.XML
                ' For XML, the internal data connection is reattached to this project and its
                ' status before the base follow-up runs.
                If MyIntDataConn IsNot Nothing Then
                    MyIntDataConn.MyScript = Me
                    MyIntDataConn.DXstatus.MyOwner = MyIntDataConn
                End If
                MyBase.SerializationFollowUp(Scenario, SerializationType)
                Return
            Case SerializationType.Json
                MyBase.SerializationFollowUp(Scenario, SerializationType)
        End Select
    End Sub

    Public Sub GenerateDXObjectName(DXObject As _BL_GENERICITem_BaseClass)
        ' Numbering starts at 2 and always builds on the original name. If "Step" is taken, it
        ' tries "Step 2", then "Step 3", until the key is free. A free name is left as it is.
        Dim i = 2
        Dim BaseObjectName = DXObject.ObjectName
        Do While DXObjects.ContainsKey(DXObjectKey(DXObject.TypeGroup, DXObject.ObjectName))
            DXObject.ObjectName = BaseObjectName & " " & i
            i += 1
        Loop
    End Sub

    Public Function ObjectExists(DXobject As _BL_GENERICITem_BaseClass) As Boolean
        ' Matching is by key only, so an object with the same type group and name counts as
        ' existing even if its other settings differ.
        Return DXObjects.ContainsKey(DXObjectKey(DXobject.TypeGroup, DXobject.ObjectName))
    End Function
    ''' <summary>
    ''' Deletes the Object from the script Registry (DX Objects)
    ''' </summary>
    Public Sub DeleteFromRegistry(DXObject_to_delete As _BL_GenericItem_Interface)
        ' The key comes from the object's ObjectKey property, and the DirectCast throws if the
        ' object is not a _BL_GENERICITem_BaseClass. A missing key is only logged as an
        ' information message.
        If Not DXObjects.Remove(DirectCast(DXObject_to_delete, _BL_GENERICITem_BaseClass).ObjectKey) Then 'DXObjects.Remove returns true if objet was actually removed
            DXstatus.Add(C_Message.Level.xInformation, "Failed to delete object " & DXObject_to_delete.ObjectName, "", C_Message.InteractionLevel.TechnicalForceInteraction)
        End If
    End Sub

    ''' <summary>
    ''' Returns all objects of the given type or Subtypes 
    ''' </summary>
    Public Function GetObjects(p_Type As System.Type
                                        ) As List(Of _BL_GenericItem_Interface)

        Dim UItems As New List(Of _BL_GenericItem_Interface)
        Try
            ' An empty list is returned when there is no registry. The query casts each value to
            ' the base class, and IsAssignableFrom lets subtypes match.
            If DXObjects Is Nothing Then Return New List(Of _BL_GenericItem_Interface)
            UItems.AddRange(From UIT As _BL_GENERICITem_BaseClass In DXObjects.Values Where p_Type.IsAssignableFrom(UIT.GetType))
            ' Results are sorted by ObjectName. Any exception during the query gives Nothing, not
            ' an empty list.
            Return (From x In UItems Order By x.ObjectName Select x).ToList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns all objects of the given type or Subtypes 
    ''' </summary>
    Public Function GetObjects(p_Type As System.Type,
                               IsTarget As Boolean
                                        ) As List(Of _BL_GenericItem_Interface)

        Dim UItems As New List(Of _BL_GenericItem_Interface)
        ' Only table types are accepted; any other type throws. Errors while filtering are
        ' passed on to the caller, and the result is unsorted.
        If Not GetType(_BLT_Table_BaseClass).IsAssignableFrom(p_Type) Then Throw New Exception("Internal Error")
        Try
            ' The cast to the table base type only runs for items that already match p_Type,
            ' because AndAlso stops early. p_Type was checked to be a table type, so those items
            ' are tables.
            UItems.AddRange(From UIT As _BL_GENERICITem_BaseClass In DXObjects.Values Where p_Type.IsAssignableFrom(UIT.GetType) AndAlso DirectCast(UIT, _BLT_Table_BaseClass).IsTarget = IsTarget)
        Catch ex As Exception
            Throw
        End Try
        Return UItems
    End Function
    Public Shared Function DXObjectKey(DXTypeGroup As String, DXObjectName As String) As String
        ' Keys join type group and name with a colon. For example, group "Table" and name
        ' "Customers" give "Table:Customers".
        Return DXTypeGroup & ":" & DXObjectName
    End Function
    Public Shared Function DXObjectKey(DXO As _BL_GENERICITem_BaseClass) As String
        ' A null object gives a null key instead of throwing.
        If DXO Is Nothing Then
            Return Nothing
        Else
            Return DXO.TypeGroup & ":" & DXO.ObjectName
        End If
    End Function
    <JsonIgnore>
    Public Overrides ReadOnly Property VerboseObjectName As String
        Get
            ' Projects without a cloud key get "<Local Script Only>" appended to their display
            ' name.
            Return ObjectName + If(MyPTVSSKey Is Nothing, "<Local Script Only>", "")
        End Get
    End Property

    Public Async Function MyProcess() As Task(Of SDCustomerProcess)
        ' No local process, or no process key, gives Nothing. Otherwise the customer process is
        ' fetched asynchronously in LocalOrCloud mode.
        If MyLocalProcess Is Nothing Then Return Nothing
        If MyLocalProcess.MyProcessKey Is Nothing Then Return Nothing
        Return Await MyLocalProcess.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
    End Function


    Public Async Function CloseAsync() As Task(Of Boolean)
        ' The script status is closed and its files cleaned up before the backup file is removed.
        ' The method then always reports success.
        Await DXstatus.MyDXScriptStatus.CloseAsync
        Await DXstatus.MyDXScriptStatus.FileCleanUp(True)
        If System.IO.File.Exists(MyScript.BackUpFileName) Then
            System.IO.File.Delete(MyScript.BackUpFileName)
        End If
        Return True
    End Function

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        If p_DeepCheck Then
            ' A deep check only runs a shallow check on the internal data connection. Its result
            ' is not used, and the project always reports True.
            Await MyIntDataConn.Check(False)
        End If
        Return True
    End Function

    Public Overrides Async Function FollowUpRename(OldName As String, update As Boolean) As Task(Of Boolean)
        ' A project rename needs no follow-up, so this always succeeds.
        Return True
    End Function

    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Status is reset with Initialize before every run, so messages from an earlier run do not
        ' carry over. The run's start, stamped before this call, is kept for its duration.
        Dim Started = DXstatus.LastExecuted
        Await DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
        DXstatus.LastExecuted = Started
        Return Await MyBase.Execute(SubStepMode, CT)
    End Function

    Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Projects cannot be deleted: a message box is shown and False is returned without
        ' changing anything.
        MessageBox.Show("You may not delete a project")
        Return False
    End Function

End Class
