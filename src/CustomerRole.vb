' Holds a role as a list of authorizations, reports the object type "Role", displays as its Name,
' and does nothing after deserialization.
Imports System.ComponentModel

Public Class CustomerRole
    Inherits _SSObject

    Public Const ConstObjectType As String = "Role"

    ''' <summary>
    ''' Starts as an empty list, so a new role is never Nothing here.
    ''' </summary>
    <Browsable(False)>
    <Text.Json.Serialization.JsonInclude>
    Public Property Authorizations As List(Of SDAuthorization) = New List(Of SDAuthorization)

    <Browsable(False), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Overrides Sub FollowUpDeserialization()

    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("{0}", Name)
    End Function

End Class
