''' <summary>
''' Holds the reply shape for XmlSerializer: the data, fields and script arrays also found on
''' _teldetor_hrdxMain, plus a ReturnTable array of Bapiret2 entries. None of the request's string
''' members appear here, and each property simply stores or returns its array without copying. The
''' Order values 0 to 3 set the element sequence.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class _teldetor_hrdxMainResponse
    Inherits System.Object

    Private dataTableField() As _teldetor_hrdxData

    Private fieldsTableField() As RfcDbFld

    ''' <summary>
    ''' ReturnTable sits at Order 2, between FieldsTable and ScriptTable, so its item list is
    ''' written in that position of the reply.
    ''' </summary>
    Private returnTableField() As Bapiret2

    Private scriptTableField() As _teldetor_hrdxScript

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property DataTable() As _teldetor_hrdxData()
        Get
            ' A reply without a DataTable element never calls the setter, so this getter returns
            ' Nothing rather than an empty array and callers must test before looping.
            Return Me.dataTableField
        End Get
        Set
            Me.dataTableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1),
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
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property ReturnTable() As Bapiret2()
        Get
            Return Me.returnTableField
        End Get
        Set
            Me.returnTableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3),
     System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property ScriptTable() As _teldetor_hrdxScript()
        Get
            Return Me.scriptTableField
        End Get
        Set
            Me.scriptTableField = value
        End Set
    End Property
End Class
