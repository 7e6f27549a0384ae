Imports System.Threading
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.Threading.Tasks
''' <summary>Endpoint interface between consumer and provider of the Service Consumer Proxy</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")>
<System.ServiceModel.ServiceContractAttribute(Name:="_-TELDETOR_-CLOUDDXSOAPCONNECTOR3", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", ConfigurationName:="_TELDETOR_CLOUDDXSOAPCONNECTOR3")>
Public Interface _TELDETOR_CLOUDDXSOAPCONNECTOR3

    ''' <summary>
    ''' The Action and ReplyAction URIs must match the service exactly, or calls are not dispatched.
    ''' SupportFaults lets a SOAP fault arrive as _teldetor_hrdxMainRfcException.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:sap-com:document:sap:soap:functions:mc-style:_-TELDETOR_-CLOUDDXSOAPCONNECTOR3:_-teldetor_-hrdxMainRequest", ReplyAction:="urn:sap-com:document:sap:soap:functions:mc-style:_-TELDETOR_-CLOUDDXSOAPCONNECTOR3:_-teldetor_-hrdxMainResponse")>
    <System.ServiceModel.FaultContractAttribute(GetType(_teldetor_hrdxMainRfcException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="_-teldetor_-hrdxMain.Exception")>
    <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)>
    Function _teldetor_hrdxMainAsync(request As _teldetor_hrdxMainRequest) As System.Threading.Tasks.Task(Of _teldetor_hrdxMainResponse1)
End Interface
''' <summary>
''' XmlSerializer writes these members by name, so renaming one changes the value sent and expected
''' on the wire.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")>
<System.SerializableAttribute(), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", TypeName:="_-teldetor_-hrdxMain.RfcExceptions")> _
Public Enum _teldetor_hrdxMainRfcExceptions

    InvalidData

    MethodNotSupported

    NoAuthorization
End Enum
