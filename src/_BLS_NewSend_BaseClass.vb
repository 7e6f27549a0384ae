' Base for send steps that each work through one connection, with every listed derived type
' registered for polymorphic JSON and XML serialization. The connection itself is never
' serialized. JSON writes only its key, and SerializationFollowUp must run after loading to
' resolve that key back to a live object and relink parents. For XML, the same follow-up instead
' matches the connection against the script's registry.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
<JsonDerivedType(GetType(BLS_NewSend_ConvertFile))>
<JsonDerivedType(GetType(BLS_NewSend_GraphFile))>
<JsonDerivedType(GetType(BLS_NewSend_SFTPFile))>
<JsonDerivedType(GetType(BLS_NewSend_Automation))>
<XmlInclude(GetType(BLS_NewSend_ConvertFile))>
<XmlInclude(GetType(BLS_NewSend_GraphFile))>
<XmlInclude(GetType(BLS_NewSend_SFTPFile))>
<XmlInclude(GetType(BLS_NewSend_Automation))>
Public MustInherit Class _BLS_NewSend_BaseClass
    Inherits _BLS_StepType_BaseClass
    ''' <summary>
    ''' Kept out of both formats and the grid; only ConnectionJsonKey persists the link.
    ''' </summary>
    <XmlIgnore(), Browsable(False), JsonIgnore()>
    Public MustOverride Property GenericConnection As _BLC_Connection_BaseClass
    Protected Property _genericConnectionJsonKey As String
    <Browsable(False), JsonInclude(), XmlIgnore>
    Public Property ConnectionJsonKey As String
        Get
            ' The getter always derives the key from the current connection, while the setter only
            ' parks the loaded key, so reading right after setting does not echo the stored value.
            Return BL_Project.DXObjectKey(GenericConnection)
        End Get
        Set(value As String)
            _genericConnectionJsonKey = value
        End Set
    End Property
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        If SerializationType = BL_Project.SerializationType.XML Then
            GenericConnection = MyScript.AddToRegistry(GenericConnection, BL_Project.EnumScenario.MatchObject)
        Else
            ' The parked key is cleared after resolving, so a repeated follow-up keeps the
            ' resolved connection instead of looking it up again.
            If _genericConnectionJsonKey IsNot Nothing Then
                GenericConnection = FindMyDXobjectIfexists(_genericConnectionJsonKey)
                UpdateMyChildsParents(GenericConnection, Nothing)
                _genericConnectionJsonKey = Nothing
            End If
        End If
    End Sub 'SerializationFollowUp()
    Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        Return GenericConnection.GetDXObjectProperty(DXS, Resolution)
    End Function
    Public Async Overrides Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    Public Async Overrides Function _DELETE(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' Unlinks this step from every parent group's child list, removes it from the registry,
        ' then empties its own parent list.
        For Each my_group In DXParents
            CType(my_group, _BL_Group_BaseClass).Children.Remove(Me)
        Next
        MyScript.DeleteFromRegistry(Me)

        DXParents.Clear()

        Return True

    End Function

End Class
