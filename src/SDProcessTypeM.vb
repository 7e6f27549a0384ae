' Converts parameter definitions between BL_USERConstants, connection objects and ParameterKeyPair
' entries that carry serializable SDParameterMetadata, and defines the process type master object.
' The two GetParamaterKeyPair functions build pairs and GetDXConstantFromParameterKeyPair reverses
' them, so the field mapping must stay symmetric. The metadata reports the dirty status of its
' parent key. SDProcessTypeM reports the type code "PTM", exposes its default version key as its
' referenced objects, and re-resolves that key after deserialization.
Imports System.ComponentModel

Public Class SDParameterMetadata
    Inherits SDGenericObjectBase

    <Text.Json.Serialization.JsonInclude>
    Public Property Caption As String
    <Text.Json.Serialization.JsonInclude>
    Public Property DefaultValue As String
    <Text.Json.Serialization.JsonInclude>
    Public Property ParameterType As String = BL_USERConstants.EnumInputType.Text.ToString
    <Text.Json.Serialization.JsonInclude>
    Public Property Visibility As Boolean = True
    <Text.Json.Serialization.JsonInclude>
    Public Property Required As Boolean = True
    <Text.Json.Serialization.JsonInclude>
    Public Property AdditionalMetadata As String

    Public Shared Function GetParamaterKeyPairFromDXConstant(UC As BL_USERConstants) As ParameterKeyPair

        ' The constant's Value goes into the metadata DefaultValue, not into the pair's Value, so
        ' a runtime value is not carried over here.
        Dim PK As New ParameterKeyPair() With {.Name = UC.Key, .ParameterMetadata = New SDParameterMetadata() With {.ParameterType = UC.InputType.ToString, .AdditionalMetadata = UC.ExtraProperties, .Required = UC.Required, .Visibility = UC.Visibility, .Caption = UC.Caption, .DefaultValue = UC.Value}}
        Return PK
    End Function
    Public Shared Function GetParamaterKeyPairFromDXConnection(Conn As _BLC_Connection_BaseClass) As ParameterKeyPair

        ' AdditionalMetadata gets a leading comma before the connection type name. Connection
        ' parameters are always required and have no default.
        Dim PK As New ParameterKeyPair() With {.Name = Conn.ObjectName, .ParameterMetadata = New SDParameterMetadata() With {.ParameterType = BL_USERConstants.EnumInputType.SSConnectionUID.ToString, .AdditionalMetadata = "," & Conn.ConnectionType.ToString, .Required = True, .Caption = Conn.ObjectName, .DefaultValue = Nothing}}
        Return PK
    End Function

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
        Get
            ' Without a parent key this reports NoChange.
            Return If(ParentSSObjectKey IsNot Nothing, ParentSSObjectKey.Dirty, SSObjectKey.SSObjectDirtyStatus.NoChange)
        End Get
    End Property
    Public Shared Function GetDXConstantFromParameterKeyPair(PK As ParameterKeyPair) As BL_USERConstants
        If PK Is Nothing Then
            Return Nothing
        ElseIf PK.ParameterMetadata Is Nothing Then
            ' Without metadata, only the key and the runtime value are set; every other field
            ' keeps its constructor default.
            Return New BL_USERConstants() With {.Key = PK.Name, ._RunTimeValue = PK.Value}

        End If
        Dim myInputType As BL_USERConstants.EnumInputType
        ' The parse ignores case, so "text" matches Text. Any unrecognised or empty type falls
        ' back to Text on the next line.
        Dim rslt = System.Enum.TryParse(Of BL_USERConstants.EnumInputType)(PK.ParameterMetadata.ParameterType, True, myInputType)
        If rslt = False Then myInputType = BL_USERConstants.EnumInputType.Text


        ' Mirrors GetParamaterKeyPairFromDXConstant: DefaultValue returns to Value, and the pair's
        ' Value becomes _RunTimeValue.
        Dim UC As New BL_USERConstants() With {.Key = PK.Name, .InputType = myInputType, .ExtraProperties = PK.ParameterMetadata.AdditionalMetadata, .Required = PK.ParameterMetadata.Required, .Visibility = PK.ParameterMetadata.Visibility, .Caption = PK.ParameterMetadata.Caption, .Value = PK.ParameterMetadata.DefaultValue, ._RunTimeValue = PK.Value}
        Return UC

    End Function

    Public Overrides Function ToString() As String
        ' For example, a required, visible Text parameter with caption "Age" gives "Required Text
        ' (Visible) - -Age ".
        Return $"{IIf(Required, "Required", "Optional")} {ParameterType} ({IIf(Visibility, "Visible", "Hidden")}) - -{Caption} "
    End Function
End Class
''' <summary>
''' Technically, a Process Type Master or ProcessTypeM is a collection of ProcessTypes.  Each Process Type in the collection has Parameters
''' For your example of procedure lets say sdAddEmp, the Parameters could be Company ID, Employee Name, Years of Service.  
''' When one process Object is created for a VM for that process etner the parameter values for that process Type creates a "Process Type Version"
''' </summary>
''' <remarks></remarks>
Public Class SDProcessTypeM
    Inherits _SSObject
    Implements IExecutableSSObject

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Shadows Const ConstObjectType = "PTM"

    Public Sub New()
        ' Starts as an empty list so that callers can add output parameters without a null check.
        OutputParameters = New List(Of ParameterKeyPair)
    End Sub

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return SDProcessTypeM.ConstObjectType
        End Get
    End Property

    <Text.Json.Serialization.JsonInclude>
    <Browsable(False)>
    Public Overrides Property ReferencedObjects As SSObjectKey
        Get
            Return DefaultProcessTypeVersionSSObjectKey
        End Get
        Set(value As SSObjectKey)
            ' Assigns only while no default version key is set, so any later assignment through
            ' this property is ignored.
            If DefaultProcessTypeVersionSSObjectKey Is Nothing Then DefaultProcessTypeVersionSSObjectKey = value
        End Set
    End Property

    <Text.Json.Serialization.JsonInclude>
    <Category("Process Type M")>
    <DisplayName("Default Version")>
    Public Property DefaultProcessTypeVersionSSObjectKey As SSObjectKey

    <Category("Process Type M")>
    Public Property ExpiredDate As Date?

    Public Property OutputParameters As List(Of ParameterKeyPair) Implements IExecutableSSObject.OutputParameters

    <Category("General")>
    <Browsable(True)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Property StatusEnum As _SSObject.EnumGenericStatus
        Get
            Dim myStatus As _SSObject.EnumGenericStatus
            ' If Status does not parse, TryParse leaves myStatus at the enum's zero value, and
            ' that value is returned.
            Dim rslt = System.Enum.TryParse(Status, myStatus)
            Return myStatus
        End Get
        Set(value As _SSObject.EnumGenericStatus)
            Status = value.ToString
        End Set
    End Property


    Public Overrides Function ToString() As String

        Return $"{Name} (M)"
    End Function

    Public Overrides Sub FollowUpDeserialization()
        ' Passes the deserialized key through SSObjectKey.GetObjectKey and stores the result in
        ' its place.
        DefaultProcessTypeVersionSSObjectKey = SSObjectKey.GetObjectKey(DefaultProcessTypeVersionSSObjectKey, Nothing, Nothing)

    End Sub

End Class
