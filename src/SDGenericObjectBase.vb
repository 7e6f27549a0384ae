''' <summary>
''' Abstract base for objects serialized polymorphically. JSON writes a type discriminator for each
''' listed subclass and falls back to the nearest listed ancestor for unknown ones. The XmlInclude
''' list is shorter: SDTeam, SDUser and SSObjectKey are absent. ParentSSObjectKey is hidden from the
''' grid and from both serializers. Save forwards to that parent key, so a subclass persists only
''' through its key unless it overrides Save.
''' </summary>
<System.Text.Json.Serialization.JsonPolymorphic(UnknownDerivedTypeHandling:=Text.Json.Serialization.JsonUnknownDerivedTypeHandling.FallBackToNearestAncestor)>
<System.Text.Json.Serialization.JsonDerivedType(GetType(SmartDataCustomer))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(ScheduledProcess))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(CustomerRole))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(SDTeam))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(SDUser))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(CustomerProcessType))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(CustomerConnection))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(SSObjectKey))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(ParameterKeyPair))>
<System.Text.Json.Serialization.JsonDerivedType(GetType(SDParameterMetadata))>
<System.Xml.Serialization.XmlInclude(GetType(SmartDataCustomer))>
<System.Xml.Serialization.XmlInclude(GetType(ScheduledProcess))>
<System.Xml.Serialization.XmlInclude(GetType(CustomerRole))>
<System.Xml.Serialization.XmlInclude(GetType(CustomerProcessType))>
<System.Xml.Serialization.XmlInclude(GetType(SDParameterMetadata))>
<System.Xml.Serialization.XmlInclude(GetType(ParameterKeyPair))>
<System.Xml.Serialization.XmlInclude(GetType(CustomerConnection))>
Public MustInherit Class SDGenericObjectBase
    Implements ISDGenericObject
    ''' <summary>
    ''' Excluded from JSON and XML, so after deserialization it is Nothing until reassigned, and
    ''' Save then returns Error_Other.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Property ParentSSObjectKey As SSObjectKey Implements ISDGenericObject.ParentSSObjectKey
    ''' <summary>
    ''' Each subclass reports its own dirty status; it is not serialized.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public MustOverride ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus Implements ISDGenericObject.Dirty

    ''' <summary>
    ''' Returns the parent key's save result rather than saving this object directly.
    ''' </summary>
    Public Overridable Async Function Save(Override As Boolean) As Task(Of SSAPI.EnumAPIStatus) Implements ISDGenericObject.Save
        ' An SSObjectKey never forwards from here; other objects forward only when a parent key is
        ' set. And evaluates both operands, so ParentSSObjectKey is read even for a key.
        If TypeOf Me IsNot SSObjectKey And Me.ParentSSObjectKey IsNot Nothing Then
            ' Indirectly updates the related table...
            Return Await ParentSSObjectKey.Save(Override)
        Else

            ' Reached by objects with no parent key and by SSObjectKey instances that do not
            ' override Save.
            Return SSAPI.EnumAPIStatus.Error_Other
        End If
    End Function

End Class
