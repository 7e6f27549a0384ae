''' <summary>
''' Holds one text value that XmlSerializer writes as an unqualified Text child element, in the SOAP
''' functions namespace named by the XmlType attribute. Arrays of it fill the options table of
''' _teldetor_hrdxMain.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class RfcDbOpt
    Inherits System.Object

    Private textField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
    Public Property Text() As String
        Get
            Return Me.textField
        End Get
        Set
            Me.textField = value
        End Set
    End Property
End Class
