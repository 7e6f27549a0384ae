''' <summary>
''' Unwrapped message contract: the SOAP body holds the _-teldetor_-hrdxMain element directly.
''' The XmlElement namespace repeats the body member's namespace: some WCF runtimes (Mono) take
''' the element namespace only from it.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),
 System.ServiceModel.MessageContractAttribute(IsWrapped:=False)>
Public Class _teldetor_hrdxMainRequest

    <System.ServiceModel.MessageBodyMemberAttribute(Name:="_-teldetor_-hrdxMain", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", Order:=0),
     System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
    Public _teldetor_hrdxMain As _teldetor_hrdxMain

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal request As _teldetor_hrdxMain)
        MyBase.New()
        Me._teldetor_hrdxMain = request
    End Sub
End Class
