' Defines a send/receive step that stores web-automation settings: a web connection, a direction,
' a script and a background flag. Its type identity (object type, group, type name, version, icon)
' is fixed inside the class and exposed read-only. Base-class code reaches the connection through
' GenericConnection, which forwards to WebConn, so parent bookkeeping runs the same way from
' either route. Execute runs no automation and always completes with False.
Imports System.Threading
Imports System.ComponentModel

Partial Public Class BLS_NewSend_Automation
    Inherits _BLS_NewSend_BaseClass
    ''' <summary>
    ''' Explicit values; Send is the default for SendOrReceive. Its XML name differs from the SFTP step's enum of
    ''' the same name, as XmlSerializer needs one name per type among the steps it includes.
    ''' </summary>
    <Xml.Serialization.XmlType("AutomationEnumSendReceive")>
    Public Enum EnumSendReceive
        Send = 0
        Receive = 1
    End Enum
    ''' <summary>
    ''' ConstTypeName seeds _typename, and ConstObjectType is returned directly by objecttype.
    ''' </summary>
    Public Const ConstTypeName As String = "SendAutomation"
    Public Const ConstObjectType As String = "DXSSendAutomation"

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' No setter exists, so TypeGroup always reports this initial value.
    ''' </summary>
    Private _TypeGroup As String = "Send"
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeGroup As String
        Get
            Return _TypeGroup
        End Get
    End Property
    Private _typename As String = ConstTypeName
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _typename
        End Get
    End Property
    ''' <summary>
    ''' Version has no setter, so it keeps this initial value for the life of the instance.
    ''' </summary>
    Private _version As String = ""
    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _version
        End Get
    End Property
    ''' <summary>
    ''' The icon is read from resources when each instance is constructed, not on each property
    ''' read.
    ''' </summary>
    Private _image As Drawing.Image = My.Resources.SDResources.Excel
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides ReadOnly Property IconName As Drawing.Image
        Get
            Return _image
        End Get
    End Property
    ''' <summary>
    ''' Connection Name for Data Source
    ''' </summary>
    <DisplayName("Web Connection ")>
    <Category("Connection")>
    <Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    <Text.Json.Serialization.JsonIgnore>
    <Description("Choose an SFTP Connection")>
    Public Property WebConn As BLC_WEBAutomation
        Set(value As BLC_WEBAutomation)
            ' The helper gets both the incoming and the outgoing connection before the field is
            ' overwritten, because afterwards the old reference is gone.
            UpdateMyChildsParents(value, _WebConn)
            _WebConn = value
        End Set
        Get
            Return _WebConn
        End Get
    End Property
    Private _WebConn As BLC_WEBAutomation
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            ' Returns the same object as WebConn, so base-class code sees the web connection as a
            ' generic one.
            Return WebConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' Routes through the WebConn setter so parent updates still run. A value that is not a
            ' BLC_WEBAutomation fails the implicit narrowing with an InvalidCastException.
            WebConn = value
        End Set
    End Property
    <DisplayName("Send to or Receive from Web")>
    <Category("Data")>
    <Description("Send data to the Web or receive data from the Web. Depending on this settings, the table")>
    Public Property SendOrReceive As EnumSendReceive = EnumSendReceive.Send
    <DisplayName("WebScript")>
    <Category("WebAutomation")>
    <Editor(GetType(DXLanguageWebScripting), GetType(Drawing.Design.UITypeEditor))>
    <Description("If sending by WebAutomation, insert the script here")>
    Public Property WebScript As String

    <DisplayName("Browser Runs in Background")>
    <Category("WebAutomation")>
    <Description("Run Web Browser in the Background")>
    Public Property BackGround As Boolean

    Public Sub New()
        ' Gives each new step a default display name.
        ObjectName = "New SendAutomation"
    End Sub

    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As CancellationToken) As Threading.Tasks.Task(Of Boolean)
        ' Awaits an already-completed task holding False, so every run reports False without doing
        ' any work.
        Dim Result As Boolean = Await Task.FromResult(False)

        Return Result
    End Function

End Class
