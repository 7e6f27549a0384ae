' Defines the abstract base for connections: grid-visible settings, a list of named user
' parameters holding the connection's values, and a way to refill those parameters from a
' connection object stored in the cloud. Subclasses supply the type, kind, parameter list, display
' path and Connect. GetCurrentCloudObjectForThisConnection turns RunTimeParameterValue (optionally
' taken first from the local process's input parameters) into an object key, fetches the cloud
' connection and writes each matching parameter through SetConnectionProperties.
' GetConnectionPropertiesfromCloud later reads one parameter back, decrypting encrypted or
' password entries. Errors and warnings from every step go to the status object created in the
' constructor.
Imports System.ComponentModel

''' <summary>
''' Base Class for all Connections. Leave all Properties to be rendered in a Standardized Connection Property Object box.
'''  Connection Properties handled as Parameters
''' </summary>
<System.Text.Json.Serialization.JsonPolymorphic(UnknownDerivedTypeHandling:=System.Text.Json.Serialization.JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
Public MustInherit Class _BLC_Connection_BaseClass
    Inherits _BL_GENERICITem_BaseClass
    Implements _BLC_Connection_Interface

    ''' <summary>
    ''' Only CloudObject changes behaviour here: for any other kind,
    ''' GetCurrentCloudObjectForThisConnection returns True at once without touching parameters.
    ''' </summary>
    Public Enum EnumConnectionKind
        LocalDirectory = 0
        LocalDatabase = 1
        CloudObject = 2
    End Enum

    ''' <summary>
    ''' Besides identifying the subclass, the type picks a fallback input parameter name for OData,
    ''' SAP, API, SMTP and SFTP when a connection has no caption.
    ''' </summary>
    Public Enum EnumConnectiontype
        Undefined = 0
        Excel = 1
        Text = 2
        XML = 3
        Folder = 4
        DynamoDB = 5
        OData = 6
        ODataV4 = 7
        SQL_Server = 8
        ODBC = 9
        SAP = 10
        API = 11
        AWS = 12
        SMTP = 13
        SFTP = 14
        S3 = 15
        SQLLocalDB = 16
        WEB_Automation = 17
        Azure = 18
        SharePoint = 19

    End Enum


    Public Const ConstTypeGroup As String = "DX Connection"

    Public MustOverride Property ConnectionType As EnumConnectiontype
    Public MustOverride Property ConnectionKind As EnumConnectionKind

    ''' <summary>
    ''' Defaults to True, so a connection is read-only until explicitly set otherwise.
    ''' </summary>
    Private _ReadOnlyConnection As Boolean = True
    <DisplayName("Read Only")>
    <Browsable(True)>
    <CategoryAttribute("General")>
    <Description("Read-only connections cannot make changes in the system they connect to. (Most Source Connections should be Read Only)")>
    Public Overridable Property ReadOnlyConnection As Boolean Implements _BLC_Connection_Interface.ReadOnlyConnection
        Get
            Return _ReadOnlyConnection
        End Get
        Set(value As Boolean)
            _ReadOnlyConnection = value
        End Set
    End Property

    <DisplayName("Required")>
    <Browsable(True)>
    <CategoryAttribute("General")>
    <Description("If this connection is a required parameter during User Parameter entry")>
    Public Overridable Property Required As Boolean = False Implements _BLC_Connection_Interface.Required

    <DisplayName("Visible for Web User")>
    <Browsable(True)>
    <CategoryAttribute("General")>
    <Description("Is this Parameter visible to the Web User?")>
    Public Overridable Property Visible As Boolean = False Implements _BLC_Connection_Interface.Visible

    Public MustOverride Function Connect(ByVal ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean Implements _BLC_Connection_Interface.Connect


    <DisplayName("Caption for User Parameter Entry")>
    <CategoryAttribute("General")>
    <Description("The Caption of the Connection on the User Entry Screen")>
    <Browsable(True)>
    Public Property Caption As String

    'the following variables show as parameter to the operational track
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Property RunTimeParameterValue As String Implements _BLC_Connection_Interface.RunTimeParameterValue

    ''' <summary>
    ''' Key parsed from RunTimeParameterValue, kept so it is rebuilt only when that string changes;
    ''' it is not serialized, so it is parsed again after loading.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Private Property CloudObjectKey As SSObjectKey


    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property TypeGroup As String
        Get
            Return _TypeGroup
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides Property DXstatus As C_DXSTATUS_BaseClass
    Private _TypeGroup As String = ConstTypeGroup

    ''' <summary>
    ''' The connection-specific status object must exist before any method below calls DXstatus.Add.
    ''' </summary>
    Protected Sub New()
        DXstatus = New C_DXSTATUS_Connection
    End Sub


    ''' <summary>
    ''' The base class reports every connection as an input; subclasses may override this.
    ''' </summary>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overridable ReadOnly Property IsInput As Boolean
        Get
            Return True
        End Get
    End Property


    <System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property ObjectPath As String
        Get
            Return $"{ObjectName}"
        End Get
    End Property

    ''' <summary>
    ''' Grouping keeps the order in which each name first appears, so the list keeps its original
    ''' order while holding one entry per name.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        ' XmlSerializer appends the saved parameters to those the constructor made: the saved entry of each name stays.
        If SerializationType = BL_Project.SerializationType.XML Then UserParameterList = UserParameterList.GroupBy(Function(x) x.Name).Select(Function(x) x.Last).ToList
    End Sub

    Public Const Const_InternalDBName As String = "__DXI"

    ''' <summary>
    ''' Every join type falls into Case Else, logs an abort and returns Nothing; a subclass that
    ''' supports joins must override this.
    ''' </summary>
    Protected Overridable Function TranslateJoin(p_jointype As BLF_JOIN.EnumJoinLogic) As String

        Select Case p_jointype
            Case Else
                DXstatus.Add(C_Message.Level.xAbort, "This Internal Database Connection does not support Joins", p_jointype.ToString, C_Message.InteractionLevel.TechnicalSilent)

        End Select

        Return Nothing

    End Function


    ''' <summary>
    ''' Looks the parameter up by name, taking the first match; an unknown name logs an error and
    ''' yields Nothing.
    ''' </summary>
    Public Function GetConnectionPropertiesfromCloud(ByVal PropertyParameterName As String) As String
        Dim tPP As ParameterKeyPair = UserParameterList.FirstOrDefault(Function(x) x.Name = PropertyParameterName)

        If tPP Is Nothing Then
            DXstatus.Add(C_Message.Level.xError, $"For Connection '{Me.ObjectName}' the parameter definition '{PropertyParameterName}' does not exist", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If

        ' A name starting with "ENCRYPTED" in any case, such as "EncryptedKey", or a DXPassword
        ' parameter type selects decryption; because Or does not short-circuit, ParameterMetadata
        ' is read even when the name already matches.
        If PropertyParameterName.ToUpper(System.Globalization.CultureInfo.InvariantCulture).StartsWith("ENCRYPTED",
            StringComparison.InvariantCultureIgnoreCase) Or
                tPP.ParameterMetadata.ParameterType = BL_USERConstants.EnumInputType.DXPassword.ToString Then

            ' A stored Nothing stays Nothing instead of being passed to decryption.
            If tPP.Value Is Nothing Then Return Nothing

            Return BL_DXSecurityAES.DecryptPassword(tPP.Value, "DX", Nothing)
        Else
            Return NZ(tPP.Value, tPP.ParameterMetadata.DefaultValue)
        End If

    End Function


    ''' <summary>
    ''' A missing parameter gives a warning that forces interaction, unlike the silent error when
    ''' reading.
    ''' </summary>
    Public Sub SetConnectionProperties(ByVal PropertyParameterName As String, ByVal NewValue As String)
        Dim tPP As ParameterKeyPair =
            UserParameterList.FirstOrDefault(Function(x) x.Name = PropertyParameterName)

        If tPP Is Nothing Then
            DXstatus.Add(C_Message.Level.xWarning, $"For Connection {Me.ObjectName}, the user Parameter {PropertyParameterName} does not exist ", C_Message.InteractionLevel.TechnicalForceInteraction)
        Else
            ' Empty input clears the value to Nothing, and since VB treats Nothing as equal to ""
            ' a Nothing argument does the same; storing a real empty string takes the literal
            ' two-quote text, so "" becomes Nothing but a value of two quote characters becomes
            ' "".
            Select Case NewValue
                Case Is = """"""
                    tPP.Value = ""
                Case Is = ""
                    tPP.Value = Nothing
                Case Else
                    tPP.Value = NewValue
            End Select
        End If

    End Sub

    ''' <summary>
    ''' The lookups in this class take the first entry with a given name, so the list needs unique
    ''' names to behave predictably.
    ''' </summary>
    Public MustOverride Property UserParameterList As List(Of ParameterKeyPair)

    ''' <summary>
    ''' Handles Connection String for data connections
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public MustOverride ReadOnly Property UserDisplayGeneratedFinalPath As String Implements _BLC_Connection_Interface.UserDisplayGeneratedFinalPath

    ''' <summary>
    ''' Refuses deletion while any parent still references the connection, naming the first one;
    ''' otherwise removes it from the registry and drops its parent links.
    ''' </summary>
    Public Overrides Async Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)

        If Me.DXParents.Count > 0 Then
            MessageBox.Show(Me.ObjectName & " is still used in " & Me.DXParents.Item(0).TypeGroup & Me.DXParents.Item(0).ObjectName)
            Return False
        End If

        MyScript.DeleteFromRegistry(Me)
        Me.DXParents.Clear()

        Return True

    End Function


    ''' <summary>
    ''' Returns True once all parameters have been loaded from the cloud object, False on any
    ''' failure; ResetConnectionFromProcess first reloads the runtime value from the process's input
    ''' parameters.
    ''' </summary>
    Public Async Function GetCurrentCloudObjectForThisConnection(ResetConnectionFromProcess As Boolean) As Task(Of Boolean)
        Dim tLP As SDCustomerProcess

        If Me.ConnectionKind <> EnumConnectionKind.CloudObject Then
            Return True
        End If

        ' The process input is looked up under "@" plus the object name, so a connection named
        ' Sales reads "@Sales".
        If ResetConnectionFromProcess Then
            tLP = Await CType(MyLocalProcess.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud), Threading.Tasks.Task(Of SDCustomerProcess))

            Dim tmp As ParameterKeyPair =
                If(tLP Is Nothing OrElse tLP.InputParamaters Is Nothing, Nothing,
                    tLP.InputParamaters.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Name = "@" & ObjectName))

            ' Fallback to the caption, or for captionless connections a fixed name by type; a
            ' match still loads but warns that the parameter should be renamed.
            If tmp Is Nothing Then
                Dim tParameterName As String = Caption

                If tParameterName Is Nothing Then
                    Select Case ConnectionType
                        Case = EnumConnectiontype.OData : tParameterName = "SFConnection"
                        Case = EnumConnectiontype.SAP : tParameterName = "SAPConnection"
                        Case = EnumConnectiontype.API : tParameterName = "APIConnection"
                        Case = EnumConnectiontype.SMTP : tParameterName = "SMTPConnection"
                        Case = EnumConnectiontype.SFTP : tParameterName = "SFTPConnection"
                    End Select


                End If

                tmp =
                      If(tLP Is Nothing OrElse tLP.InputParamaters Is Nothing, Nothing,
                          tLP.InputParamaters.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Name = tParameterName))


                If tmp IsNot Nothing Then
                    DXstatus.Add(C_Message.Level.xWarning,
                                    $"Please Change the Parameter Name for Connection {Me.ObjectName} in the Cloud! Input Parameters for Connections start with ""@"" from version 2026.011.*",
                                    C_Message.InteractionLevel.TechnicalForceInteraction)

                End If

            End If
            ' With no usable input the method stops here and RunTimeParameterValue keeps its
            ' previous value.
            If tmp Is Nothing OrElse tmp.Value Is Nothing Then Return False

            RunTimeParameterValue = tmp.Value
        End If

        ' Without a runtime value every parameter is cleared so settings from an earlier cloud
        ' object cannot linger.
        If RunTimeParameterValue Is Nothing Then
            For Each tPPR In UserParameterList
                tPPR.Value = Nothing
            Next
            Return False
        End If

        ' The key is reparsed only when the runtime string differs from the cached key's text; an
        ' unparsable string logs an error and returns False.
        If CloudObjectKey Is Nothing OrElse RunTimeParameterValue <> CloudObjectKey.ToKeyString Then
            CloudObjectKey = SSObjectKey.GetObjectKey(Me.RunTimeParameterValue)

            If CloudObjectKey Is Nothing Then
                DXstatus.Add(C_Message.Level.xError, $"Cloud Connection Object is invalid for {Me.ObjectName}: {Me.RunTimeParameterValue}", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

        End If


        ' This retrieval mode replaces any local copy with the cloud version, so the parameters
        ' always come from the current cloud object.
        Dim tC As CustomerConnection = Await CloudObjectKey.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)


        If tC Is Nothing Then
            DXstatus.Add(C_Message.Level.xError, $"Connection object could not be retrieved from the Cloud", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If

        ' Each parameter is cleared just before matching, and names match ignoring case;
        ' parameters absent from the cloud object end up Nothing.
        For Each tPP In UserParameterList
            tPP.Value = Nothing
            Dim tMatchPara = tC.Parameters.FirstOrDefault(Function(x As ParameterKeyPair) String.Equals(x.Name, tPP.Name, StringComparison.OrdinalIgnoreCase))

            If tMatchPara IsNot Nothing Then

                ' An empty required value aborts mid-loop: parameters already processed hold new
                ' values, while later ones keep their old values.
                If String.IsNullOrEmpty(tMatchPara?.Value) And tPP.ParameterMetadata.Required Then
                    DXstatus.Add(C_Message.Level.xError, $"Could not retrieve required connection parameter {tPP.Name} for connection {Me.ObjectName}", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If


                ' Routing through SetConnectionProperties means an empty cloud value is stored as
                ' Nothing and two quote characters as an empty string.
                Me.SetConnectionProperties(tPP.Name, tMatchPara?.Value)

            End If

        Next

        Return True

    End Function

End Class
