' Starts the external script worker for the current customer, either to edit the script behind the
' selected tree node or to create or open a local DX file. The edit path and the open path first
' create and save a customer process and then pass its key to LaunchWorker. LaunchWorker encodes
' the keys and the file path as a query string and opens a SMARTDATA protocol URL. Each entry
' point needs a customer from GetCurrentCustomer and returns without launching if there is none.
' BusyState(True) is always paired with BusyState(False) in a Finally block, so the busy indicator
' clears even on early exit or error.
Partial Public Class VMainCloudWorker
    Inherits Form


    ''' <summary>
    ''' Works out which script version to edit, stores that choice on a new customer process, and
    ''' launches the worker only if saving the process returns OK.
    ''' </summary>
    Private Async Sub MaintainScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SpecialEditMenuItem.Click

        Try
            BusyState(True)

            Dim SelectedNode As TreeNode = Nothing
            SelectedNode = TreeViewCustomer.SelectedNode

            ' Only nodes tagged with an SSObjectKey can be maintained; any other selection ends
            ' silently.
            If SelectedNode Is Nothing OrElse SelectedNode.Tag Is Nothing OrElse TypeOf SelectedNode.Tag IsNot SSObjectKey Then
                Exit Sub
            End If

            Dim SelectedSSObjKey As SSObjectKey = CType(SelectedNode.Tag, SSObjectKey)
            Dim SelectedObjectType As String = SelectedSSObjKey.ObjectType
            Dim ParentSSObjKey As SSObjectKey = SelectedSSObjKey.ParentSSObjectKey
            Dim ProcessSSObjKey As SSObjectKey

            ' And and AndAlso bind tighter than Or but are grouped here by the parentheses, so a
            ' PTV node under a non-PTM parent uses the parent, while a PTM node under a PTM
            ' parent, or a node without a parent, uses the node itself.
            If (SelectedObjectType = "PTM" Or SelectedObjectType = "PTV") And ParentSSObjKey IsNot Nothing AndAlso ParentSSObjKey.ObjectType <> "PTM" Then
                ProcessSSObjKey = ParentSSObjKey
            Else
                ProcessSSObjKey = SelectedSSObjKey
            End If

            Dim CustomerSSObjKey As SSObjectKey = GetCurrentCustomer()
            Dim CustomerProcess As SDCustomerProcess
            Dim ExecutingSSObjKey As SSObjectKey

            If CustomerSSObjKey IsNot Nothing Then
                ExecutingSSObjKey = Await SDCustomerProcess.CreateProcess(ProcessSSObjKey, CustomerSSObjKey)
            Else
                Return
            End If

            ' LocalOnly retrieval reads the process that CreateProcess just produced; its script
            ' version key decides the editing mode below.
            CustomerProcess = Await ExecutingSSObjKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly)
            Dim UseLatest As Boolean

            Dim ProcessTypeVersionSSObjectKey As SSObjectKey = CustomerProcess.ProcessTypeVersionSSObjectKey
            Dim ProcessTypeVersionVersionType = Await SDProcessTypeVersion.GetVersionType(ProcessTypeVersionSSObjectKey)
            ' Dynamic keeps the assigned version, Latest switches to the process type's default
            ' version, and Specific asks the user; Cancel or any other assignment type ends
            ' without launching.
            Select Case ProcessTypeVersionVersionType

                Case SDProcessTypeVersion.EnumScriptAssignmentType.Dynamic
                    UseLatest = False

                Case SDProcessTypeVersion.EnumScriptAssignmentType.Latest
                    UseLatest = True

                Case SDProcessTypeVersion.EnumScriptAssignmentType.Specific
                    Dim Result As DialogResult = MessageBox.Show($"A specific Script Version is currently assigned! Would you like to maintain the latest Version of the Script instead?",
                     "Script Version to Edit", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Select Case Result

                        Case DialogResult.Cancel
                            Return
                        Case DialogResult.No
                            UseLatest = False
                        Case DialogResult.Yes
                            UseLatest = True
                    End Select

                Case Else
                    Return

            End Select

            If UseLatest Then

                ' The process type is reloaded from the cloud, overwriting the local copy, so that
                ' its default version key is the current one.
                Dim ProcessType As SDProcessTypeM = Await CustomerProcess.ProcessTypeVersionSSObjectKey.PartitionAsObjectKey().ToSSObjectAsync(Of SDProcessTypeM)(
                            SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)

                CustomerProcess.ProcessTypeVersionSSObjectKey = ProcessType.DefaultProcessTypeVersionSSObjectKey
            End If

            ' Reached when no version was assigned or the process type has no default version;
            ' nothing is saved.
            If CustomerProcess.ProcessTypeVersionSSObjectKey Is Nothing Then
                MessageBox.Show($"No Script has been assigned yet, or script is not accessible")
                Return
            End If

            ' Any status other than OK skips the launch without a message.
            Dim SSAPIStatus As SSAPI.EnumAPIStatus = Await ExecutingSSObjKey.Save(True)

            If SSAPIStatus = SSAPI.EnumAPIStatus.OK Then LaunchWorker(ExecutingSSObjKey, GetCurrentCustomer(), Nothing)

        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Script Maintenance failed with {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            BusyState(False)
        End Try
    End Sub


    ''' <summary>
    ''' New passes an empty path to start from a template; Load lets the user pick any DX file.
    ''' </summary>
    Private Async Sub Menu_NewScript_Click(sender As Object, e As EventArgs) Handles MENU_NEW.Click
        Await LocalScriptNewOrLoadAsync(CScriptWorker.DXFileTypeOption.NewTemplate)
    End Sub

    Private Async Sub MENU_Project_LOAD_Click(sender As Object, e As EventArgs) Handles MENU_Project_LOAD.Click
        Await LocalScriptNewOrLoadAsync(CScriptWorker.DXFileTypeOption.Any)
    End Sub

    ''' <summary>
    ''' Loads or creates a script locally.
    ''' </summary>
    Private Async Function LocalScriptNewOrLoadAsync(ByVal FileType As CScriptWorker.DXFileTypeOption) As Task(Of Boolean)

        Try
            BusyState(True)

            Dim DXFileTypeName As String
            Dim DXFileTypeMask As String

            Dim LocalScriptPath As String = Nothing
            Dim ExecutingSSObjKey As SSObjectKey
            Dim CustomerSSObjKey As SSObjectKey = GetCurrentCustomer()

            If CustomerSSObjKey Is Nothing Then Return False

            ' No process is created for a new template, so ExecutingSSObjKey is still Nothing when
            ' passed to LaunchWorker.
            If FileType = CScriptWorker.DXFileTypeOption.NewTemplate Then
                LocalScriptPath = "" ' indicate that this is a new file

            Else
                ' check to select the right filetype. 
                DXFileTypeName = "DX File"
                DXFileTypeMask = "DX Files|*.DXT;*.DXP;*.DXS;*.DXB;*.DXBT;*.DXB~;"

                LocalScriptPath = V_File_Utility.OpenFileName("Open " & DXFileTypeName, DXFileTypeMask,
                CScriptWorker.ScriptWorkerCurrentDirectory & "\")

                ' An empty result from the dialog ends without launching and returns False.
                If LocalScriptPath = "" Then Return False


                ' The current customer is passed as both arguments, and the version key is cleared
                ' before saving, so the saved process carries no script assignment and only the
                ' local path names the script.
                ExecutingSSObjKey = Await SDCustomerProcess.CreateProcess(GetCurrentCustomer(), GetCurrentCustomer())
                Dim CustomerProcess As SDCustomerProcess = Await ExecutingSSObjKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly)

                CustomerProcess.ProcessTypeVersionSSObjectKey = Nothing
                Dim SSAPIStatus As SSAPI.EnumAPIStatus = Await ExecutingSSObjKey.Save(True)
                If SSAPIStatus <> SSAPI.EnumAPIStatus.OK Then Return False

            End If


            LaunchWorker(ExecutingSSObjKey, GetCurrentCustomer(), LocalScriptPath)
        Catch ex As Exception
            ' The error is logged silently, and the function then still reaches Return True.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Internal Error", ex.ToString(), C_Message.InteractionLevel.TechnicalSilent)
        Finally
            BusyState(False)
        End Try


        ' False comes only from a missing customer, an empty path or a failed save.
        Return True

    End Function

    ''' <summary>
    ''' Launches the worker using the URL protocol.
    ''' </summary>
    Private Sub LaunchWorker(ByVal ExecutingSSObjKey As SSObjectKey, ByVal CustomerObjKey As SSObjectKey, ByVal LocalScriptPath As String)

        Dim parameters = V_File_Utility.GetParameters(ExecutingSSObjKey, CustomerObjKey, LocalScriptPath, "Local", False)
        ' Keys and values are percent-encoded, so a path such as C:\a b.DXT becomes
        ' C%3A%5Ca%20b.DXT and cannot break the & and = separators.
        Dim paramString As String = String.Join("&", parameters.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}"))

        Dim uriString As String = $"SMARTDATA://open?{paramString}"
        ' The launch goes through whatever handler is registered for the SMARTDATA scheme rather
        ' than through a direct process start.
        V_File_Utility.StartProtocolUrl(uriString)


    End Sub

End Class
