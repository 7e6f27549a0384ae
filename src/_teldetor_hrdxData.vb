''' <summary>
''' One chunk of record data. Dxcontinue "X" means the record goes on in the next chunk. Row is
''' the full length the chunk stands for; it is kept as text, as the caller converts it with CInt.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="_-teldetor_-hrdxData", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class _teldetor_hrdxData
    Inherits System.Object

    Private idataField As String

    Private dxcontinueField As String

    Private rowField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
    Public Property Idata() As String
        Get
            Return Me.idataField
        End Get
        Set
            Me.idataField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
    Public Property Dxcontinue() As String
        Get
            Return Me.dxcontinueField
        End Get
        Set
            Me.dxcontinueField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
    Public Property Row() As String
        Get
            Return Me.rowField
        End Get
        Set
            Me.rowField = value
        End Set
    End Property
End Class
