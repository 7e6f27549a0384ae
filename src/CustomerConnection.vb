' Holds one stored connection: which system tier it targets, its connection type kept as a string,
' and its parameter list. ParameterTypeEnum and StatusEnum are the typed, property-grid-facing
' views of the ConnectionTypeName and Status strings. Their getters parse the stored string, and
' their setters write back the enum name, so the two forms stay in step. A shared table pairs each
' connection type name with the default user parameters reported by a new instance of the matching
' handler class.
Imports System.ComponentModel

Public Class CustomerConnection
    Inherits _SSObject


#Region "Properties"
    <Browsable(False), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' None takes the value 0, so it is what an unset SystemType holds; the named tiers sit at 10,
    ''' 20 and 30.
    ''' </summary>
    Public Enum EnumSmartHubSystem
        None
        Development = 10
        Test = 20
        Production = 30
    End Enum
    Public Const ConstObjectType As String = "Connection"

    ''' <summary>
    ''' Test, Prod, Dev
    ''' </summary>
    <Category("Connection")>
    <Browsable(True)>
    <Text.Json.Serialization.JsonInclude>
    Public Property SystemType As EnumSmartHubSystem

    ''' <summary>
    ''' This string is the persisted form of the connection type; ParameterTypeEnum is computed from
    ''' it and is not serialized itself.
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonInclude>
    Public Property ConnectionTypeName As String

    ''' <summary>
    ''' Starts as an empty list, so a new connection never has Nothing here until something assigns
    ''' it.
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonInclude>
    Public Property Parameters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair)

    ''' <summary>
    ''' Built once for the class, with nine entries, each creating a handler instance only to read
    ''' its UserParameterList. The KeyType text is the enum name, the same text ParameterTypeEnum
    ''' stores in ConnectionTypeName, so a lookup by ConnectionTypeName finds the matching entry.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, Browsable(False), Text.Json.Serialization.JsonIgnore> Public Shared Property UserParameterList As List(Of (KeyType As String, ParameterList As List(Of ParameterKeyPair))) = New List(Of (KeyType As String, ParameterList As List(Of ParameterKeyPair))) From {
        (_BLC_Connection_BaseClass.EnumConnectiontype.SFTP.ToString, New BLC_SFTP().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.SharePoint.ToString, New BLC_GRAPH().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.SAP.ToString, New BLC_SAP().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.OData.ToString, New BLC_SuccessFactors_ODATA().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.ODataV4.ToString, New BLC_SuccessFactors_ODATAV4().UserParameterList),
                       (_BLC_Connection_BaseClass.EnumConnectiontype.SMTP.ToString, New BLC_Email().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.API.ToString, New BLC_API().UserParameterList),
        (_BLC_Connection_BaseClass.EnumConnectiontype.DynamoDB.ToString, New BLC_DynamoDB().UserParameterList),
            (_BLC_Connection_BaseClass.EnumConnectiontype.WEB_Automation.ToString, New BLC_WEBAutomation().UserParameterList)
    }

    <Category("Connection")>
    <DisplayName("Connection Type")>
    <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Public Property ParameterTypeEnum As _BLC_Connection_BaseClass.EnumConnectiontype
        Get
            Dim result As _BLC_Connection_BaseClass.EnumConnectiontype
            ' A Nothing or unmatched name makes TryParse fail and the type reads as Undefined; for
            ' example "SFTP" gives SFTP.
            If [Enum].TryParse(Of _BLC_Connection_BaseClass.EnumConnectiontype)(Me.ConnectionTypeName, result) = False Then
                result = _BLC_Connection_BaseClass.EnumConnectiontype.Undefined
            End If
            Return result
        End Get
        Set(value As _BLC_Connection_BaseClass.EnumConnectiontype)
            ' Storing the enum name keeps the getter's parse round-trip exact.
            Me.ConnectionTypeName = value.ToString
        End Set
    End Property
    <Category("General")>
    <DisplayName("Status")>
    <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Public Property StatusEnum As _SSObject.EnumGenericStatus
        Get
            Dim result As _SSObject.EnumGenericStatus
            ' Any Status text that does not parse, including empty or Nothing, reads as Active
            ' rather than the enum's zero value.
            If [Enum].TryParse(Of _SSObject.EnumGenericStatus)(Me.Status, result) = False Then
                result = _SSObject.EnumGenericStatus.Active
            End If
            Return result
        End Get
        Set(value As _SSObject.EnumGenericStatus)
            Me.Status = value.ToString
        End Set
    End Property
#End Region

#Region "Functions"

    Public Overrides Function ToString() As String
        ' Shows name and tier, for example a connection named Main on Production prints "Main
        ' (Production)".
        Return String.Format("{0} ({1})", Name, SystemType)
    End Function
    ''' <summary>
    ''' Called by the deserializer after loading object
    ''' </summary>
    Public Overrides Sub FollowUpDeserialization()

    End Sub
#End Region

End Class
