Imports System.ComponentModel

Imports DX.ScriptWorker

Partial Public Class VScriptWorker
    Inherits Form


    ''' <summary>
    ''' Edit the label 
    ''' </summary>
    ''' <param name="TreeN"></param>
    Private Async Sub EditLabel(TreeN As TreeNode)

        Dim editafter As String

        editafter = InputBox(String.Format("Renaming {0}", CType(TreeN.Tag, _BL_GENERICITem_BaseClass).ObjectName), "Rename Step", CType(TreeN.Tag, _BL_GENERICITem_BaseClass).ObjectName)

        ' InputBox returns an empty string both on Cancel and on an empty entry, and both keep the
        ' old name.
        If editafter = "" Then
            ' label edit was cancelled
            TreeN.Text = CType(TreeN.Tag, _BL_GENERICITem_BaseClass).VerboseObjectName 'reset treenoed .text to original, otherwise it stays deleted 
            Exit Sub
        End If

        Dim RRC As Boolean = Await SelectedItem.Rename(editafter)
        If RRC = False Then
            MessageBox.Show("Objectname already exists or has invalid characters")
            Exit Sub
        End If

        ' The name is stored only after Rename accepted it.
        CType(TreeN.Tag, _BL_GENERICITem_BaseClass).ObjectName = editafter
        TreeN.Text = CType(TreeN.Tag, _BL_GENERICITem_BaseClass).VerboseObjectName

        Await ShowConfigForm()

        ' Change time is kept in UTC.
        MyScript.ConfigLastChanged = Now.ToUniversalTime

    End Sub

    ''' <summary>
    ''' Displays the Real Config Form
    ''' </summary>
    ''' <returns></returns>
    Public Async Function SetSelectedNode(Optional Snode As TreeNode = Nothing) As Task(Of Boolean)

        If Snode IsNot Nothing Then DXProjectTreeView.SelectedNode = Snode

        If DXProjectTreeView.SelectedNode IsNot Nothing Then

            SelectedNode = DXProjectTreeView.SelectedNode
            SelectedItem = CType(SelectedNode.Tag, _BLS_StepType_BaseClass)

            Await ShowConfigForm()
        Else
            ' Nothing Selected
            SelectedNode = Nothing
            SelectedItem = Nothing
            Await ShowConfigForm()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Shows the Real Config form
    ''' </summary>
    Private Async Function ShowConfigForm() As Task(Of Boolean)
        ' Without a loaded script no config form is shown and False is returned.
        If MyScript Is Nothing Then Return False

        ' Avoid flickering changes - don't allow re-entrance
        SyncLock SLObject

            ' Turn off current Config Form
            If ConfigForm IsNot Nothing Then
                ' Cached forms are removed and closed through the interface but kept for reuse,
                ' not disposed.
                SplitContainer1.Panel2.Controls.Remove(ConfigForm)
                CType(ConfigForm, _VS_ConfigForm_Interface).DXClose()
            End If


            If SelectedItem Is Nothing Then
                SplitContainer1.Panel2.BackColor = Color.White
                ' Show Nothing config form
                Me.ResumeLayout()
                Return False
            End If


            ' If a configform of the type is already created, then don't create it again
            If ConfigForms.TryGetValue(SelectedItem.TypeName, ConfigForm) = False Then

                'Create form to configure
                Select Case SelectedItem.TypeName
                    Case "Migration" : ConfigForm = New VS_Migration()
                    Case "Manual Step" : ConfigForm = New VS_ManualStep()
                    Case "Transmit" : ConfigForm = New VS_SendStep()
                    Case "Import" : ConfigForm = New VS_Import()
                    Case "DX Project" : ConfigForm = New VS_Project()
                    Case BL_Group.ConstTypeName : ConfigForm = New VS_Group()
                    Case "SendSFTP" : ConfigForm = New VS_GenericStep()
                    Case "SendGraph" : ConfigForm = New VS_GenericStep()
                    Case "SendConvertFile" : ConfigForm = New VS_GenericStep()
                    Case "SendAutomation" : ConfigForm = New VS_GenericStep()
                    Case "AI Step" : ConfigForm = New VS_GenericStep()
                    ' Unknown types are not cached and leave the panel empty after the previous
                    ' form was removed.
                    Case Else
                        ConfigForm = Nothing
                        Return False

                End Select

                ' Forms are cached per type name, so every step of the same type shares one form
                ' instance.
                ConfigForms.Add(SelectedItem.TypeName, ConfigForm)

                ' A Form can only be added to a panel's controls when it is not top level.
                ConfigForm.TopLevel = False
                ConfigForm.FormBorderStyle = FormBorderStyle.None
                ConfigForm.AutoSizeMode = AutoSizeMode.GrowAndShrink
                ConfigForm.AutoScaleMode = AutoScaleMode.Dpi
                ConfigForm.Dock = DockStyle.Fill

            End If

            'Display this form
            ConfigForm.SuspendLayout()

            ' The black background with one pixel of padding shows as a thin border around the
            ' docked form.
            SplitContainer1.Panel2.BackColor = Color.Black
            SplitContainer1.Panel2.Padding = New Padding(1, 1, 1, 1)

            'Quick hack during save
            Try
                SplitContainer1.Panel2.Controls.Add(ConfigForm)
            Catch ex As Exception
                MessageBox.Show("Cannot add Config Form: " & ex.Message)

            End Try


        End SyncLock
        ' Awaiting is not allowed inside a SyncLock block, so the form is displayed only after the
        ' lock is released.
        Await CType(ConfigForm, _VS_ConfigForm_Interface).DXDisplay(SelectedItem)

        'ConfigForm running check the Config Tab 
        CType(ConfigForm, _VS_ConfigForm_Interface).CheckLock()

        ' Matches the SuspendLayout before the form was added to the panel.
        ConfigForm.ResumeLayout()

        Return True

    End Function

    ''' <summary>
    ''' SmartData is closing
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub V_PCWorker_Closing(sender As Object, e As CancelEventArgs) Handles Me.FormClosing
        'Prevent re-entering this code 
        If _isClosingHandled Then Exit Sub

        ' The handler is Async Sub, so e.Cancel must be settled here, before the first Await,
        ' while the close is still pending.
        If Not AskBeforeClose() Then
            e.Cancel = True
            Exit Sub
        End If

        ' This close is cancelled: Application.Exit below closes the window once the script is
        ' closed and cleaned up, and _isClosingHandled lets that second FormClosing through.
        e.Cancel = True

        'Prevent refresh after this event
        Me.Visible = False
        TaskRefreshTimer.Enabled = False

        Try
            If MyScript IsNot Nothing Then
                Await MyScript.CloseAsync()
            End If
            ConfigForm = Nothing
            For Each aConfigForm In ConfigForms
                aConfigForm.Value.Close()
                aConfigForm.Value.Dispose()

            Next
            ConfigForms.Clear()

        Catch ex As Exception
            ' A failure here is only logged, and the application still exits below.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Error closing SmartData", ex, C_Message.InteractionLevel.TechnicalSilent)

        End Try

        ' Set before Application.Exit, which raises FormClosing again for this window.
        _isClosingHandled = True

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Create a report to be displayed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub Report_Sequence_Click(sender As Object, e As EventArgs) Handles ReportsToolStripMenuItem.Click
        If SelectedItem Is Nothing Then Exit Sub
        Await V_DXReport.ShowReport(SelectedItem)

    End Sub

    Private Async Sub AllObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AllObjectsToolStripMenuItem.Click
        ' Reset DX Status of selected step
        If SelectedItem Is Nothing Then Exit Sub

        Await SelectedItem.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)

        ' Update the config form, the lock might have been freed and another node has lock
        Await ShowConfigForm()


    End Sub
End Class
