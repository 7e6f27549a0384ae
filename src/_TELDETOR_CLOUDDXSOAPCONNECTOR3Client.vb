''' <summary>
''' WCF client of the SOAP connector. The binding and endpoint come from the SAP connection, so no
''' configuration file entry is needed.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")>
Public Class _TELDETOR_CLOUDDXSOAPCONNECTOR3Client
    Inherits System.ServiceModel.ClientBase(Of _TELDETOR_CLOUDDXSOAPCONNECTOR3)
    Implements _TELDETOR_CLOUDDXSOAPCONNECTOR3

    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
    Function _TELDETOR_CLOUDDXSOAPCONNECTOR3__teldetor_hrdxMainAsync(ByVal request As _teldetor_hrdxMainRequest) As System.Threading.Tasks.Task(Of _teldetor_hrdxMainResponse1) Implements _TELDETOR_CLOUDDXSOAPCONNECTOR3._teldetor_hrdxMainAsync
        Return MyBase.Channel._teldetor_hrdxMainAsync(request)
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
