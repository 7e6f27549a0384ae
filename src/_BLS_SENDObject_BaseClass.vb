' Abstract base for a step's send or receive actions, with polymorphic XML and JSON serialization
' over the listed subclasses. Each subclass supplies its connection, SendTypes value, direction
' and ExecuteChild work, and Execute just awaits ExecuteChild. JSON stores only a key for the
' connection: on load the key is parked in _genericConnectionJsonKey and turned back into
' GenericConnection by SerializationFollowUp, which must run after deserialization. XML instead
' reconciles GenericConnection through MyScript.AddToRegistry.
Imports System.Threading
Imports System.Xml.Serialization

<XmlInclude(GetType(_BLS_SENDObject_BaseClass))>
<XmlInclude(GetType(BLS_Send_Email))>
<XmlInclude(GetType(BLS_Send_S3))>
<XmlInclude(GetType(BLS_Send_WebAutomationSelenium))>
<XmlInclude(GetType(BLS_Send_ODBC_SQL))>
<XmlInclude(GetType(BLS_Send_SFTPFile))>
<Text.Json.Serialization.JsonPolymorphic(UnknownDerivedTypeHandling:=Text.Json.Serialization.JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
<Text.Json.Serialization.JsonDerivedType(GetType(_BLS_SENDObject_BaseClass))>
<Text.Json.Serialization.JsonDerivedType(GetType(BLS_Send_Email))>
<Text.Json.Serialization.JsonDerivedType(GetType(BLS_Send_S3))>
<Text.Json.Serialization.JsonDerivedType(GetType(BLS_Send_WebAutomationSelenium))>
<Text.Json.Serialization.JsonDerivedType(GetType(BLS_Send_ODBC_SQL))>
<Text.Json.Serialization.JsonDerivedType(GetType(BLS_Send_SFTPFile))>
Public MustInherit Class _BLS_SENDObject_BaseClass
    Inherits _BL_GENERICITem_BaseClass


    ''' <summary>
    ''' Each Sendtype must be referenced here, so it can be instanciated throughtrough config window
    ''' </summary>
    Public Enum SendTypes
        Undefined
        WebAutomationSelenium
        WebAutomationSimple
        SendFileUsingSFTP
        SendEmail
        SendToS3
        ReceiveFromS3
        SendODBCSQL
        APIGateWay
        TriggerMessage
    End Enum

    ''' <summary>
    ''' Does This action opens an Inbound/outbound
    ''' </summary>
    Public Enum TransmitDirection
        Send
        Receive
    End Enum

    Protected Sub New()
    End Sub

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeGroup As String = ""

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ""

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String = ""

    <System.ComponentModel.Browsable(False)>
    <XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image = Nothing


    ''' <summary>
    ''' Holds the key read from JSON only until SerializationFollowUp consumes it. Outside that
    ''' window it is Nothing.
    ''' </summary>
    Protected Property _genericConnectionJsonKey As String

    <XmlIgnore>
    <Text.Json.Serialization.JsonInclude>
    <System.ComponentModel.Browsable(False)>
    Public Property ConnectionJsonKey As String
        Get
            ' The getter ignores the stored field and always derives the key from the current
            ' GenericConnection, so a JSON save writes the key of whatever connection is attached
            ' at that moment.
            Return BL_Project.DXObjectKey(GenericConnection)
        End Get

        Set(value As String)
            _genericConnectionJsonKey = value
        End Set
    End Property



    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        If SerializationType = BL_Project.SerializationType.XML Then
            ' The MatchObject scenario is passed whatever scenario the caller gave.
            GenericConnection = MyScript.AddToRegistry(GenericConnection, BL_Project.EnumScenario.MatchObject)
        Else

            ' If the JSON held no key, GenericConnection is left as it is.
            If _genericConnectionJsonKey IsNot Nothing Then
                GenericConnection = FindMyDXobjectIfexists(_genericConnectionJsonKey)
                UpdateMyChildsParents(GenericConnection, Nothing)
                ' Clearing the key makes a repeated follow-up call a no-op for the connection.
                _genericConnectionJsonKey = Nothing
            End If

        End If
    End Sub



    <XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Property MySendStep As BLS_SendStep


    <Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property Type As SendTypes

    <System.ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public MustOverride Property GenericConnection As _BLC_Connection_BaseClass

    Public MustOverride ReadOnly Property SendorReceive As TransmitDirection


    ''' <summary>
    ''' Chid Class must Override Execute
    ''' </summary>
    Public MustOverride Function ExecuteChild(CT As CancellationToken) As Task(Of Boolean)

    Public MustOverride Sub DeleteSendObject()


    ''' <summary>
    ''' Delegates entirely to the connection, so GenericConnection must be set before this is
    ''' called.
    ''' </summary>
    Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        Return GenericConnection.GetDXObjectProperty(DXS, Resolution)
    End Function


    ''' <summary>
    ''' The cancellation token is passed straight through, and the Boolean result is whatever the
    ''' subclass's ExecuteChild returns.
    ''' </summary>
    Public Async Function Execute(pMYParent As BLS_SendStep, CT As CancellationToken) As Task(Of Boolean)
        Return Await ExecuteChild(CT)
    End Function

    ''' <summary>
    ''' The base check always reports success, whatever the value of p_DeepCheck.
    ''' </summary>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    ''' <summary>
    ''' The base delete always reports success. Subclass-specific removal goes through
    ''' DeleteSendObject.
    ''' </summary>
    Public Overrides Async Function _DELETE(CT As CancellationToken) As Task(Of Boolean)
        Return True
    End Function


End Class
