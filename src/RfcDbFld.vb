''' <summary>
''' One field description of the fields table, in the element order of the RFC_DB_FLD structure.
''' Offset and Length are numeric-text (NUMC) values and stay strings; callers convert them.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class RfcDbFld
    Inherits System.Object

    ''' <summary>
    ''' Each backing field holds an element's text exactly as XmlSerializer sets it through the
    ''' property below; no property checks or converts its value, so an element that is absent
    ''' leaves its field Nothing.
    ''' </summary>
    Private fieldnameField As String

    Private offsetField As String

    ''' <summary>
    ''' Being a string, a numeric-text value keeps its digits as written, so "000010" stays "000010"
    ''' until a caller converts it.
    ''' </summary>
    Private lengthField As String

    ''' <summary>
    ''' Backs the property named [Type], which needs brackets because Type is a Visual Basic
    ''' keyword; the element is still written and read as "Type".
    ''' </summary>
    Private typeField As String

    Private fieldtextField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
    Public Property Fieldname() As String
        Get
            Return Me.fieldnameField
        End Get
        Set
            Me.fieldnameField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
    Public Property Offset() As String
        Get
            Return Me.offsetField
        End Get
        Set
            Me.offsetField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
    Public Property Length() As String
        Get
            ' Returns the stored text unconverted, so a caller must parse it before using it as a
            ' number.
            Return Me.lengthField
        End Get
        Set
            Me.lengthField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>
    Public Property [Type]() As String
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>
    Public Property Fieldtext() As String
        Get
            Return Me.fieldtextField
        End Get
        Set
            Me.fieldtextField = value
        End Set
    End Property
End Class
