''' <summary>
''' Unwrapped message contract of the reply: the SOAP body holds the _-teldetor_-hrdxMainResponse
''' element directly.
''' The XmlElement namespace repeats the body member's namespace: some WCF runtimes (Mono) take
''' the element namespace only from it.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0"),
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),
 System.ServiceModel.MessageContractAttribute(IsWrapped:=False)>
Public Class _teldetor_hrdxMainResponse1

    <System.ServiceModel.MessageBodyMemberAttribute(Name:="_-teldetor_-hrdxMainResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", Order:=0),
     System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>
    Public _teldetor_hrdxMainResponse As _teldetor_hrdxMainResponse

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal response As _teldetor_hrdxMainResponse)
        MyBase.New()
        Me._teldetor_hrdxMainResponse = response
    End Sub
End Class
