' Represents a team that holds a list of role keys. It exposes its stored Status text as an enum
' and re-resolves its role keys once deserialization finishes.
Imports System
Imports System.ComponentModel
Imports System.Security.Policy
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization


Public Class SDTeam
    Inherits _SSObject
    Public Const ConstObjectType = "Team"


    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <DisplayName("Status")>
    <JsonIgnore>
    <XmlIgnore>
    Public Property StatusEnum() As EnumGenericStatus
        Get
            Dim result As EnumGenericStatus
            ' Any Status text that TryParse cannot map to a member name or number, including
            ' Nothing, reads as Active. The stored text is left unchanged.
            If Not [Enum].TryParse(Status, result) Then result = EnumGenericStatus.Active
            Return result
        End Get
        Set(value As EnumGenericStatus)
            Status = value.ToString
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Roles")>
    <Editor(GetType(DropdownRoles), GetType(System.Drawing.Design.UITypeEditor))>
    <JsonInclude>
    Public Property Roles As List(Of SSObjectKey) = New List(Of SSObjectKey)

    Public Overrides Function ToString() As String
        Return String.Format("{0}", Name)
    End Function

    Public Overrides Sub FollowUpDeserialization()
        ' Replaces the list with new keys returned by SSObjectKey.GetObjectKey, one for each
        ' deserialized key and in the same order.
        Roles = Roles.Select(Function(x) SSObjectKey.GetObjectKey(x, Nothing, Nothing)).ToList()
    End Sub
End Class
