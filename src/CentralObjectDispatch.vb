''' <summary>
''' Starts long-running work on steps and tables without waiting for it to finish, and hands back
''' the tracking Guid that FireAndTrack returns so callers can follow the work. Each method wraps
''' the object's locked async call in a lambda that takes a cancellation token, passes it to
''' FireAndTrack with a description, and returns the Guid at once. Exceptions raised before
''' FireAndTrack returns are logged silently to DX.ScriptWorker.DXStatus, and the method then
''' returns the default Guid.
''' </summary>
Public Class CentralObjectDispatch

    Public Shared Async Function SyncExecuteDXStep(DXStep As _BLS_StepType_BaseClass, mode As _BLS_StepType_Interface.EnumSubStep) As Task(Of Guid)
        ' A missing step is not logged, and the caller gets the default Guid.
        If DXStep Is Nothing Then Return Nothing
        Try
            ' The step's own mode and FireAndTrack's token go through ASyncExecuteWithLock, so the
            ' lock and the cancellation are handled there, not here.
            Dim myid = DXExtensions.FireAndTrack(Async Function(token)
                                                     'call step execute here to ensure that everything is queued properly
                                                     Return Await DXStep.ASyncExecuteWithLock(mode, token)
                                                 End Function, $"Executing Step {DXStep}", Nothing)
            ' not waiting here for the async execution (Fire and foget) but the central command dispatcher
            Return Await Task.FromResult(myid)
        Catch ex As DXOperationCanceledException
            ' Cancellation counts as a normal outcome, so it is logged at information level, while
            ' any other exception falls through to the error branch.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Execution cancelled for " + DXStep.ObjectName, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Execution Error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        ' This is reached only after one of the catches has run.
        Return Nothing
    End Function
    Public Shared Async Function SyncUserExecuteDXTable(DXTable As _BLT_Table_BaseClass, mode As _BLT_Table_BaseClass.EnumImportMode) As Task(Of Guid)

        Dim l_mode As String
        Dim l_AsIs As _BLT_Table_BaseClass.EnumImportMode = mode
        Select Case (l_AsIs)
            Case _BLT_Table_BaseClass.EnumImportMode.ExportAll
                l_mode = "Exporting"
            Case _BLT_Table_BaseClass.EnumImportMode.FindCombination
                l_mode = "Find Translation Combinations for"
            Case _BLT_Table_BaseClass.EnumImportMode.FindDuplicates
                l_mode = "Find Duplicates for"
        End Select
        Try
            ' The raw mode is passed on and shown in the tracking description.
            Dim myid = DXExtensions.FireAndTrack(Async Function(token)
                                                     Return Await DXTable.AsyncImportExportWithLock(mode, token)
                                                 End Function, $"{DXTable} in mode {mode}", Nothing)
            ' not waiting here for the async execution (Fire and foget) but the central command dispatcher
            Return Await Task.FromResult(myid)
        Catch ex As DXOperationCanceledException
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Import/Export cancelled for" + DXTable.ObjectName, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Import/Export Error for " + DXTable.ObjectName, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return Nothing
    End Function
End Class
