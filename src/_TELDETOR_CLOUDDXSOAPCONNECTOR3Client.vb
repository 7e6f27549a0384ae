''' <summary>
''' WCF client of the SOAP connector. The binding and endpoint come from the SAP connection, so no
''' configuration file entry is needed. The channel is built over IOperations, the same operation
''' in the begin/end form, and the task-returning contract method is served from it: some WCF
''' runtimes (Mono) cannot build a channel for a task-returning operation.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")>
Public Class _TELDETOR_CLOUDDXSOAPCONNECTOR3Client
    Inherits System.ServiceModel.ClientBase(Of _TELDETOR_CLOUDDXSOAPCONNECTOR3Client.IOperations)
    Implements _TELDETOR_CLOUDDXSOAPCONNECTOR3

    ''' <summary>
    ''' The operation of _TELDETOR_CLOUDDXSOAPCONNECTOR3 with the same names, actions and faults,
    ''' declared with Begin/End methods.
    ''' </summary>
    <System.ServiceModel.ServiceContractAttribute(Name:="_-TELDETOR_-CLOUDDXSOAPCONNECTOR3", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", ConfigurationName:="_TELDETOR_CLOUDDXSOAPCONNECTOR3")>
    Public Interface IOperations
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=True, Action:="urn:sap-com:document:sap:soap:functions:mc-style:_-TELDETOR_-CLOUDDXSOAPCONNECTOR3:_-teldetor_-hrdxMainRequest", ReplyAction:="urn:sap-com:document:sap:soap:functions:mc-style:_-TELDETOR_-CLOUDDXSOAPCONNECTOR3:_-teldetor_-hrdxMainResponse")>
        <System.ServiceModel.FaultContractAttribute(GetType(_teldetor_hrdxMainRfcException), Action:="http://www.w3.org/2005/08/addressing/soap/fault", Name:="_-teldetor_-hrdxMain.Exception")>
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)>
        Function Begin_teldetor_hrdxMain(ByVal request As _teldetor_hrdxMainRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult

        Function End_teldetor_hrdxMain(ByVal result As System.IAsyncResult) As _teldetor_hrdxMainResponse1
    End Interface

    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
    Function _TELDETOR_CLOUDDXSOAPCONNECTOR3__teldetor_hrdxMainAsync(ByVal request As _teldetor_hrdxMainRequest) As System.Threading.Tasks.Task(Of _teldetor_hrdxMainResponse1) Implements _TELDETOR_CLOUDDXSOAPCONNECTOR3._teldetor_hrdxMainAsync
        Return System.Threading.Tasks.Task.Factory.FromAsync(AddressOf MyBase.Channel.Begin_teldetor_hrdxMain, AddressOf MyBase.Channel.End_teldetor_hrdxMain, request, Nothing)
    End Function

    ''' <summary>
    ''' Wraps the request body in its message contract and sends it.
    ''' </summary>
    Public Function _teldetor_hrdxMainAsync(ByVal request As _teldetor_hrdxMain) As System.Threading.Tasks.Task(Of _teldetor_hrdxMainResponse1)
        Dim inValue As New _teldetor_hrdxMainRequest()
        inValue._teldetor_hrdxMain = request
        Return CType(Me, _TELDETOR_CLOUDDXSOAPCONNECTOR3)._teldetor_hrdxMainAsync(inValue)
    End Function
End Class
