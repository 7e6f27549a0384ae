''' <summary>
''' On form load, either opens the chat view and closes, or awaits TorvaVioEntry with the initial
''' parameters and then closes the form.
''' </summary>
Public Class MainEntry

    <STAThread>
    Private Async Sub SmartDataLoad(sender As Object, e As EventArgs) Handles Me.Load
        Try
            If String.Equals(InitialGlobalExecutionParameters.FRG8, "AIChat", StringComparison.OrdinalIgnoreCase) Then V_AIChat.ShowMe("Ahri Chat for SmartData (Use Control + or Control - to zoom)"): Close() : Return
            Await TorvaVioEntry(InitialGlobalExecutionParameters)
        Catch ex As Exception
            ' Failures go to the script worker's status when it exists, otherwise to the event
            ' log; the form closes either way.
            If ScriptWorker IsNot Nothing AndAlso ScriptWorker.DXStatus IsNot Nothing Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Application Failure", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
            Else
                C_DXLog.AddtoEventLog("Application Failure: " & C_DXSTATUS_BaseClass.RecursiveExceptionMessage(ex))
            End If
        End Try
        Close()
    End Sub

End Class
