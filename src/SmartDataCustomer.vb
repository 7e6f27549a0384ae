' Represents an organisation that carries input parameter pairs through ISDWithParameters. It
' exposes its Status text as an enum whose getter turns missing or unknown text into Active.
Imports System.ComponentModel
Imports System.Resources
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class SmartDataCustomer
    Inherits _SSObject
    Implements ISDWithParameters
    Public Const ConstObjectType = "Org"


    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property
    <Browsable(False)>
    <JsonInclude>
    Public Property InputParamaters As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) Implements ISDWithParameters.InputParamaters
    <DisplayName("Status")>
    <JsonIgnore>
    <XmlIgnore>
    Public Property StatusEnum() As EnumGenericStatus
        Get
            Dim result As EnumGenericStatus
            ' Reading this property has a side effect: a Nothing or unparseable Status is
            ' rewritten to "Active". ToString reads it too, so formatting can change Status.
            If Not [Enum].TryParse(Status, result) Or Status Is Nothing Then
                result = EnumGenericStatus.Active
                Status = EnumGenericStatus.Active.ToString()
            End If
            Return result
        End Get
        Set(value As EnumGenericStatus)
            Status = value.ToString
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' Only InActive customers show their status, as in "Name (InActive)". Every other status
        ' prints the bare Name.
        If StatusEnum = EnumGenericStatus.InActive Then
            Return $"{Name} ({Status})"
        Else
            Return $"{Name}"
        End If

    End Function

    Public Overrides Sub FollowUpDeserialization()

    End Sub

End Class
