''' <summary>
''' Carries one request payload for XmlSerializer: three plain strings, a mode string and four
''' arrays of row objects, mapped to an anonymous schema type in the SOAP functions namespace. Each
''' property only reads or writes its backing field, so no check or copy happens and array getters
''' hand out the stored reference. The Order values 0 to 7 fix the element sequence on the wire.
''' _teldetor_hrdxMainResponse uses the same data, fields and script array types, so rows of those
''' three kinds appear in both directions.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class _teldetor_hrdxMain
    Inherits System.Object

    Private additionalInfoField As String

    Private convtargetField As String

    Private convtargettypeField As String

    ''' <summary>
    ''' Each array here is written as a wrapper element whose entries are child elements named item,
    ''' and when the array is Nothing the wrapper element is left out.
    ''' </summary>
    Private dataTableField() As _teldetor_hrdxData

    Private fieldsTableField() As RfcDbFld

    Private modeField As String

    Private optionsTableField() As RfcDbOpt

    Private scriptTableField() As _teldetor_hrdxScript

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
    Public Property AdditionalInfo() As String
        Get
            Return Me.additionalInfoField
        End Get
        Set
            ' XmlSerializer calls this setter while reading a message, so any check added here
            ' also runs on deserialization.
            Me.additionalInfoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
    Public Property Convtarget() As String
        Get
            Return Me.convtargetField
        End Get
        Set
            Me.convtargetField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
    Public Property Convtargettype() As String
        Get
            Return Me.convtargettypeField
        End Get
        Set
            Me.convtargettypeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property DataTable() As _teldetor_hrdxData()
        Get
            ' Returns the stored array itself, so a caller that changes an element changes this
            ' object's data too.
            Return Me.dataTableField
        End Get
        Set
            Me.dataTableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property FieldsTable() As RfcDbFld()
        Get
            Return Me.fieldsTableField
        End Get
        Set
            Me.fieldsTableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>
    Public Property Mode() As String
        Get
            Return Me.modeField
        End Get
        Set
            Me.modeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property OptionsTable() As RfcDbOpt()
        Get
            Return Me.optionsTableField
        End Get
        Set
            ' Entries of type RfcDbOpt each serialize to one item element holding a Text child.
            Me.optionsTableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property ScriptTable() As _teldetor_hrdxScript()
        Get
            ' Order must stay unique, and every serialized member needs one, because XmlSerializer
            ' rejects a class where only some members carry Order.
            Return Me.scriptTableField
        End Get
        Set
            Me.scriptTableField = value
        End Set
    End Property
End Class
