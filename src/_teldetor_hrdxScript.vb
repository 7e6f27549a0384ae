''' <summary>
''' One line of an SAP batch script: the command and up to three arguments. A Nothing argument
''' leaves its element out of the request.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="_-teldetor_-hrdxScript", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
Public Class _teldetor_hrdxScript
    Inherits System.Object

    ''' <summary>
    ''' Backing store of Command, which the XmlSerializer writes first, as Order 0, under an
    ''' unqualified element name.
    ''' </summary>
    Private commandField As String

    ''' <summary>
    ''' The argument fields follow in Orders 1 to 3; the XML element order comes from those Order
    ''' values, not from the order these fields are declared.
    ''' </summary>
    Private argument1Field As String

    Private argument2Field As String

    Private argument3Field As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>
    Public Property Command() As String
        Get
            ' Returns the stored text unchanged, so an unset command stays Nothing.
            Return Me.commandField
        End Get
        Set
            ' Stores any value unchecked; the serializer, not this setter, decides what is sent.
            Me.commandField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>
    Public Property Argument1() As String
        Get
            Return Me.argument1Field
        End Get
        Set
            Me.argument1Field = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>
    Public Property Argument2() As String
        Get
            Return Me.argument2Field
        End Get
        Set
            Me.argument2Field = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>
    Public Property Argument3() As String
        Get
            Return Me.argument3Field
        End Get
        Set
            ' Argument3 is set and read independently of the other arguments; nothing requires
            ' Argument1 and Argument2 to be set first.
            Me.argument3Field = value
        End Set
    End Property
End Class
