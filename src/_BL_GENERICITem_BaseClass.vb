' Abstract base for the items of a project: it gives them polymorphic XML and JSON serialization,
' property-grid metadata, naming, change auditing and links to the items that reference them.
' Subclasses supply their type identity, icon, deletion, checking and post-serialization work, and
' the base builds the shared workflows on top of those. Setting ConfigLastChanged pushes the time
' to the owning project and resets this item's status object. Rename sets that time on each
' parent. Delete takes a per-item lock before calling the subclass's _DELETE. Cloning serializes
' and deserializes the item, then registers the copy in a destination project.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Drawing.Design
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' XmlInclude lets the XML serializer accept these derived classes. Each JsonDerivedType writes its
''' class name as the type discriminator. A derived type that is not registered is handled as its
''' nearest registered ancestor.
''' </summary>
<XmlInclude(GetType(_BLT_Table_BaseClass))>
<XmlInclude(GetType(_BLC_Connection_BaseClass))>
<XmlInclude(GetType(_BLS_StepType_BaseClass))>
<JsonPolymorphic(UnknownDerivedTypeHandling:=JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
<JsonDerivedType(GetType(BLS_ManualStep), NameOf(BLS_ManualStep))>
<JsonDerivedType(GetType(BLS_Import), NameOf(BLS_Import))>
<JsonDerivedType(GetType(BLS_Migration), NameOf(BLS_Migration))>
<JsonDerivedType(GetType(BLS_NewSend_SFTPFile), NameOf(BLS_NewSend_SFTPFile))>
<JsonDerivedType(GetType(BLS_NewSend_GraphFile), NameOf(BLS_NewSend_GraphFile))>
<JsonDerivedType(GetType(BLS_NewSend_ConvertFile), NameOf(BLS_NewSend_ConvertFile))>
<JsonDerivedType(GetType(BL_Project), NameOf(BL_Project))>
<JsonDerivedType(GetType(BLS_NewSend_Automation), NameOf(BLS_NewSend_Automation))>
<JsonDerivedType(GetType(BLS_AI), NameOf(BLS_AI))>
<JsonDerivedType(GetType(BLS_SendStep), NameOf(BLS_SendStep))>
<JsonDerivedType(GetType(BL_Group), NameOf(BL_Group))>
Public MustInherit Class _BL_GENERICITem_BaseClass
    Implements _BL_GenericItem_Interface

    ''' <summary>
    ''' TypeGroup is the first part of both ObjectPath and ObjectKey, so it should stay stable for a
    ''' given subclass.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore>
    Public MustOverride ReadOnly Property TypeGroup As String Implements _BL_GenericItem_Interface.TypeGroup

    <Browsable(False)>
    <JsonIgnore>
    Public MustOverride ReadOnly Property TypeName As String Implements _BL_GenericItem_Interface.TypeName

    <Browsable(False)>
    <JsonIgnore>
    Public MustOverride ReadOnly Property Version As String Implements _BL_GenericItem_Interface.Version

    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public MustOverride ReadOnly Property IconName As Image Implements _BL_GenericItem_Interface.IconName

    ''' <summary>
    ''' IconName holds an Image, not a name, and it is returned as is.
    ''' </summary>
    Public Function GetIconImage() As Image Implements _BL_GenericItem_Interface.GetIconImage
        Return IconName
    End Function

    ''' <summary>
    ''' _DELETE is called only from Delete, while the item's lock is held. Returning False leaves
    ''' DXParents untouched.
    ''' </summary>
    <DebuggerStepThrough>
    Public MustOverride Function _DELETE(CT As CancellationToken) As Task(Of Boolean)

    Public MustOverride Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean) Implements _BL_GenericItem_Interface.Check

    Public MustOverride Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType) Implements _BL_GenericItem_Interface.SerializationFollowUp

    ''' <summary>
    ''' ObjectName is excluded from JSON, so in JSON the name travels through Name, whose setter
    ''' writes it back into ObjectName.
    ''' </summary>
    <JsonIgnore>
    <Browsable(False)>
    Public Overridable Property ObjectName() As String Implements _BL_GenericItem_Interface.ObjectName

    <Browsable(False)>
    Public Overridable ReadOnly Property objecttype As String

    <Browsable(False)>
    Public Overridable Property Name As String
        Get
            ' Before returning the name, the getter checks that the status object belongs to this
            ' item. A mismatch is logged as a silent technical error, and the name is still
            ' returned.
            If DXstatus IsNot Nothing Then
                If DXstatus.MyOwner IsNot Nothing AndAlso Not DXstatus.MyOwner.Equals(Me) Then
                    'this should never be the case.
                    DXstatus.Add(C_Message.Level.xError, $"Status object parent mismatch: Current Object {VerboseObjectName} vs Status Object {DXstatus.MyOwner.VerboseObjectName}",
                                                                                    C_Message.InteractionLevel.TechnicalSilent)
                End If
            End If
            Return ObjectName
        End Get

        Set(ByVal value As String)
            ObjectName = value
        End Set
    End Property

    <DisplayName("Documentation")>
    <Category("General")>
    <Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Click the DropDown to edit multiple lines.")>
    Public Property Documentation As String Implements _BL_GenericItem_Interface.Documentation

    <Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Overridable ReadOnly Property VerboseObjectName As String Implements _BL_GenericItem_Interface.VerboseObjectName
        Get
            Return ObjectName
        End Get
    End Property

    <XmlIgnore>
    <JsonIgnore>
    <[ReadOnly](True)>
    <Browsable(True)>
    <Category("General")>
    Public Overridable ReadOnly Property ObjectPath As String Implements _BL_GenericItem_Interface.ObjectPath
        Get
            ' For a group "G" and a name "A", this gives "G/A", while ObjectKey gives "G:A".
            Return $"{TypeGroup}/{ObjectName}"
        End Get
    End Property

    Private Const ConfigChangedText As String = "Configuration Changed"
    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, so an item that was never changed reports that
    ''' value.
    ''' </summary>
    Private _ConfigLastChanged As DateTime = Nothing

    <XmlIgnore>
    <JsonIgnore>
    <[ReadOnly](True)>
    <Category("Audit")>
    <Description("Last time this item was changed within the Script Version")>
    Public Property ConfigLastChanged() As DateTime Implements _BL_GenericItem_Interface.ConfigLastChanged
        Get
            Return _ConfigLastChanged
        End Get
        Set(ByVal value As DateTime)
            _ConfigLastChanged = value

            ' Without an owning project, only the field is stored: nothing is logged and no status
            ' is reset.
            If MyScript Is Nothing Then Exit Property

            ' The change is logged silently and copied to the project. The status counters and the
            ' most important message are then cleared and Analyze is run, so earlier execution
            ' results no longer count for this item.
            DXstatus.Add(C_Message.Level.xInformation, ConfigChangedText, C_Message.InteractionLevel.TechnicalSilent)

            MyScript.LastConfigChangeAt = value

            DXstatus.CurrentMessageCount = 0
            DXstatus.LastExecuted = Nothing
            DXstatus.MyMostImportantMessage = Nothing
            DXstatus.Analyze()
        End Set
    End Property

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public Property MyScript() As BL_Project Implements _BL_GenericItem_Interface.MyScript

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public ReadOnly Property ObjectKey() As String
        Get
            Return $"{TypeGroup}:{ObjectName}"
        End Get
    End Property

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public ReadOnly Property MyLocalProcess() As C_DXSTATUS_Project Implements _BL_GenericItem_Interface.MyLocalProcess
        Get
            ' Throws if MyScript is Nothing, or if the project's status object is not a
            ' C_DXSTATUS_Project.
            Return DirectCast(MyScript.DXstatus, C_DXSTATUS_Project)
        End Get
    End Property

    <JsonIgnore>
    <Browsable(False)>
    Public Overridable Property DXstatus() As C_DXSTATUS_BaseClass = New C_DXSTATUS_BaseClass Implements _BL_GenericItem_Interface.DXstatus

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public Property DXParents As List(Of _BL_GENERICITem_BaseClass) = New List(Of _BL_GENERICITem_BaseClass) Implements _BL_GenericItem_Interface.DXParents

    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public Property CurrentDataTable As System.Data.DataTable

    Public Overrides Function ToString() As String Implements _BL_GenericItem_Interface.ToString
        Return ObjectName
    End Function

    ''' <summary>
    ''' Empty hook that subclasses may override.
    ''' </summary>
    Public Overridable Sub PrepareForMaintenance()

    End Sub

    Public Overridable Function DXItemClone(p_DestinationProject As BL_Project, DXObjType As Type) As _BL_GENERICITem_BaseClass
        ' The copy is made by serializing this item to a string and deserializing it as DXObjType,
        ' so only serialized state carries over. The destination check runs after that round trip.
        Dim l_NewItem = DirectCast(DXXML.DeSerializeDXObject_from_String(DXXML.SerializeDXObject_to_String(Me, Nothing, False), DXObjType, Nothing), _BL_GENERICITem_BaseClass)

        If p_DestinationProject Is Nothing Then
            Throw New Exception("Internal Error (Cannot copy object without destination Project)")
        Else
            ' The result is the object that AddToRegistry returns, not necessarily the
            ' deserialized one.
            l_NewItem = p_DestinationProject.AddToRegistry(l_NewItem, BL_Project.EnumScenario.NewObject)
        End If

        Return l_NewItem

    End Function

    Public Function DXCP(FT As String, Optional ResolutionDepth As DXStatement.ResolutionDepth = DXStatement.ResolutionDepth.DXStatementsOnly, Optional MyLanguage As DXLanguageBase = Nothing) As String
        ' When no language is given, DXStatement.DefaultLanguage is used.
        If MyLanguage Is Nothing Then MyLanguage = DXStatement.DefaultLanguage
        Return DXScriptParser.ResolveScript(Me, FT, ResolutionDepth, MyLanguage)
    End Function

    ''' <summary>
    ''' The base resolves no property: it marks the statement as Failed and returns Nothing.
    ''' Subclasses that expose properties override this.
    ''' </summary>
    Public Overridable Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        DXS.ResolutionStatus = DXStatement.EnumResolutionStatus.Failed
        Return Nothing
    End Function

    Public Function FindMyDXobjectIfexists(JsonKey As String) As _BL_GENERICITem_BaseClass
        If MyScript Is Nothing Then Return Nothing
        ' BLTI_SQLLocalDB items never look up linked objects.
        If TypeOf Me Is BLTI_SQLLocalDB Then Return Nothing

        ' A Nothing key means there is no link and returns Nothing quietly. An unknown key logs an
        ' error that forces interaction on the script worker's status and also returns Nothing.
        If JsonKey IsNot Nothing Then
            Dim l_LinkedDXObject As _BL_GENERICITem_BaseClass = Nothing
            If MyScript.DXObjects.TryGetValue(JsonKey, l_LinkedDXObject) Then
                Return l_LinkedDXObject
            Else
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"DX Object '{JsonKey}' is missing from the script directory, but it is still referenced by '{ObjectName}'. Make sure that this object is not needed!", C_Message.InteractionLevel.TechnicalForceInteraction)
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Call this when a reference moves from OldChild to NewChild. Every entry equal to this item
    ''' is removed from the old child's parents, and this item is added to the new child's parents
    ''' once. Either argument may be Nothing.
    ''' </summary>
    Public Sub UpdateMyChildsParents(NewChild As _BL_GENERICITem_BaseClass, OldChild As _BL_GENERICITem_BaseClass)
        If OldChild IsNot Nothing Then
            OldChild.DXParents.RemoveAll(Function(x) x.Equals(Me))
        End If
        If NewChild IsNot Nothing Then
            If Not NewChild.DXParents.Contains(Me) Then
                If Not NewChild.DXParents.Contains(Me) Then
                    NewChild.DXParents.Add(Me)
                End If
            End If
        End If
    End Sub

    <DebuggerStepThrough>
    Public Async Function Delete(CT As CancellationToken) As Task(Of Boolean) Implements _BL_GenericItem_Interface.Delete
        Dim sem As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        ' The lock is keyed by this item and the current task's id, or Guid.Empty when there is
        ' none. If it cannot be taken, the method returns False and deletes nothing.
        If Not LockManagement._locks.TryAcquire(Me, sem, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty)) Then Return False
        Try
            If Not Await _DELETE(CT) Then
                Return False
            End If

            ' Parents are cleared only after the subclass deletion succeeds. Any exception becomes
            ' False, and Finally always releases the lock.
            DXParents.Clear()
            Return True
        Catch ex As Exception
            Return False
        Finally
            sem.Dispose()
        End Try

    End Function

    Public Async Function Rename(RequestedName As String) As Task(Of Boolean) Implements _BL_GenericItem_Interface.Rename
        Dim l_OldName = ObjectName
        ' Surrounding spaces are trimmed. A name equal to the current one returns True without
        ' touching the registry.
        Dim l_NewName = Trim(RequestedName)

        If ObjectName = l_NewName Then Return True
        If Not MiscUIUtilities.Check_DXObjectName(l_NewName) Then Return False

        ' The registry is renamed before FollowUpRename runs, and a False from FollowUpRename
        ' returns False without reversing that change.
        If Not MyScript.RenameInRegistry(Me, l_NewName) Then Return False

        If Not Await FollowUpRename(l_OldName, True) Then Return False

        ' Each parent gets the current UTC time. Through the ConfigLastChanged setter, this also
        ' updates the project's change time and resets the parent's status.
        For Each ParentObject In DXParents
            ParentObject.ConfigLastChanged = Now.ToUniversalTime
        Next

        Return True

    End Function
    ''' <summary>
    ''' The base does nothing and reports success. Overrides receive the previous name and the
    ''' update flag.
    ''' </summary>
    Public Overridable Async Function FollowUpRename(OldName As String, update As Boolean) As Task(Of Boolean)

        Return True
    End Function

End Class
