' Defines three plain data classes that XmlSerializer maps onto SOAP message types in the urn
' namespace given on each class. Each class keeps private backing fields behind read-write
' properties with no logic, so values pass straight through in both directions. The XmlElement
' attributes set the wire layout: each property becomes an unqualified child element, written in
' the ascending Order given on it. _teldetor_hrdxMainRfcException nests an RfcExceptionMessage
' through its Message property, while Bapiret2 stands on its own.
Imports System.Xml.Serialization


''' <summary>
''' Instances of this class are read and written as the SOAP type
''' "_-teldetor_-hrdxMain.RfcException" in the SAP mc-style namespace. The VB class can be renamed
''' freely, but TypeName and Namespace must stay as they are or the XML will no longer match.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="_-teldetor_-hrdxMain.RfcException", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
Public Class _teldetor_hrdxMainRfcException
    
    ''' <summary>
    ''' Backing field for Name; it holds whatever the serializer reads from the Name element, and
    ''' nothing here checks it.
    ''' </summary>
    Private nameField As _teldetor_hrdxMainRfcExceptions
    
    Private textField As String
    
    Private messageField As RfcExceptionMessage
    
    ''' <summary>
    ''' Order 0 puts Name first. Once one member has an Order, XmlSerializer needs an Order on every
    ''' element member, so any new property needs its own value that fits the sequence. Unqualified
    ''' form means the child element carries no namespace, even though the type has one.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
    Public Property Name() As _teldetor_hrdxMainRfcExceptions
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Text is the second element. A null string is left out of the written XML rather than written
    ''' as an empty element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
    Public Property Text() As String
        Get
            Return Me.textField
        End Get
        Set
            Me.textField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Message is written as a nested element of the RfcException.Message type below, with its ID
    ''' and Number children inside it; a null value drops the element on write.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
    Public Property Message() As RfcExceptionMessage
        Get
            Return Me.messageField
        End Get
        Set
            Me.messageField = value
        End Set
    End Property
End Class

''' <summary>
''' The TypeName contains a dot, which is valid in an XML name but not in a VB identifier, so only
''' this attribute ties the class to its XML type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="RfcException.Message", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
Public Class RfcExceptionMessage
    
    Private idField As String
    
    Private numberField As String
    
    ''' <summary>
    ''' ID comes before Number because of Orders 0 and 1. Both are strings, so Number is never
    ''' parsed as a number, even when it holds digits.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
    Public Property ID() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
    Public Property Number() As String
        Get
            Return Me.numberField
        End Get
        Set
            Me.numberField = value
        End Set
    End Property
End Class

''' <summary>
''' No TypeName is given, so the XML type name comes from the class name Bapiret2. Unlike the two
''' classes above, renaming this class changes the type it matches.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
Public Class Bapiret2
    
    ''' <summary>
    ''' Fourteen backing fields follow, one per property, in the same sequence as the Order values 0
    ''' to 13.
    ''' </summary>
    Private typeField As String
    
    Private idField As String
    
    Private numberField As String
    
    Private messageField As String
    
    Private logNoField As String
    
    Private logMsgNoField As String
    
    Private messageV1Field As String
    
    Private messageV2Field As String
    
    Private messageV3Field As String
    
    Private messageV4Field As String
    
    Private parameterField As String
    
    Private rowField As Integer
    
    Private fieldField As String
    
    Private systemField As String
    
    ''' <summary>
    ''' Attributes in this class spell Global.System because the System property at the end shadows
    ''' the System namespace inside the class; without Global. these names would resolve against
    ''' that property. Type is bracketed because it is a reserved word in VB.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
    Public Property [Type]() As String
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
    Public Property Id() As String
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
    Public Property Number() As String
        Get
            Return Me.numberField
        End Get
        Set
            Me.numberField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
    Public Property Message() As String
        Get
            Return Me.messageField
        End Get
        Set
            Me.messageField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
    Public Property LogNo() As String
        Get
            Return Me.logNoField
        End Get
        Set
            Me.logNoField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
    Public Property LogMsgNo() As String
        Get
            Return Me.logMsgNoField
        End Get
        Set
            Me.logMsgNoField = value
        End Set
    End Property
    
    ''' <summary>
    ''' MessageV1 through MessageV4 take Orders 6 to 9 as four separate string elements, not a
    ''' repeated list.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
    Public Property MessageV1() As String
        Get
            Return Me.messageV1Field
        End Get
        Set
            Me.messageV1Field = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
    Public Property MessageV2() As String
        Get
            Return Me.messageV2Field
        End Get
        Set
            Me.messageV2Field = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
    Public Property MessageV3() As String
        Get
            Return Me.messageV3Field
        End Get
        Set
            Me.messageV3Field = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
    Public Property MessageV4() As String
        Get
            Return Me.messageV4Field
        End Get
        Set
            Me.messageV4Field = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
    Public Property Parameter() As String
        Get
            Return Me.parameterField
        End Get
        Set
            Me.parameterField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Row is an Integer, a value type that can't be null, so it is written on every serialization.
    ''' If the element is missing on read, it stays at the default 0, and non-numeric text in it
    ''' makes deserialization fail.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
    Public Property Row() As Integer
        Get
            Return Me.rowField
        End Get
        Set
            Me.rowField = value
        End Set
    End Property
    
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
    Public Property Field() As String
        Get
            Return Me.fieldField
        End Get
        Set
            Me.fieldField = value
        End Set
    End Property
    
    ''' <summary>
    ''' This property's name is why the class uses Global.System above. Renaming it would end the
    ''' shadowing, but it would also change the element name the serializer expects, since no
    ''' ElementName is set.
    ''' </summary>
    <Global.System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
    Public Property System() As String
        Get
            Return Me.systemField
        End Get
        Set
            Me.systemField = value
        End Set
    End Property
End Class
