''' <summary>
''' A modal window lists the tasks DX is tracking and the objects currently locked in
''' LockManagement. It rebuilds both lists on load, on each one-second timer tick and when the
''' refresh button is clicked. ShowMe builds the form inside a Using block, copies the script and
''' its DXstatus into it, and blocks in ShowDialog until the window closes. Double-clicking a task
''' asks for confirmation and then cancels it by its Id. Closing the form stops and disposes the
''' timer.
''' </summary>
Public Class V_APP_STATUS
#Region "Properties and Constructors"

    ''' <summary>
    ''' Hidden keeps the designer from writing these runtime-only properties into the generated form
    ''' code.
    ''' </summary>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property MyDXStatus As C_DXSTATUS_BaseClass
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property MyScript As BL_Project

    Public Shared Sub ShowMe(MyScript As BL_Project)

        Using MYD As New V_APP_STATUS
            MYD.MyDXStatus = MyScript.DXstatus
            MYD.MyScript = MyScript
            MYD.Text = "Script Execution Task Status"
            MYD.ShowDialog()
        End Using

    End Sub

#End Region

#Region "Control"
    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
    End Sub


    Private Sub V_STATUS_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' With Normal draw mode the list box paints each item as its ToString text.
        Me.ListBoxJobRunning.DrawMode = DrawMode.Normal
        ' The form's text colour, ActiveCaptionText, is white under Mono: the lists would show nothing.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then ForeColor = SystemColors.WindowText
        RefreshScreen()
        ' The timer ticks on this form's thread: the lists follow the running tasks every second.
        AddHandler RTimer.Tick, AddressOf TimerTick
        RTimer.Start()

        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.5, 0.4, 16)
    End Sub
    Dim RTimer As New Windows.Forms.Timer With {.Interval = 1000}
    Public Sub RefreshScreen()

        ' Both lists are emptied and refilled on every call, which also drops any selection.
        ListBoxJobRunning.Items.Clear()
        If DX.Count = 0 Then
            ListBoxJobRunning.Items.Add("No jobs currently running")
        Else
            For Each job In DX.GetTasks
                ListBoxJobRunning.Items.Add(job)
            Next
        End If
        ListBox1.Items.Clear()
        Dim LI = LockManagement._locks.GetAllLockInfos
        If LI.Count = 0 Then
            ListBox1.Items.Add("No objects are locked currently")
        Else
            For Each lck In LI
                ' Only Item1 and Item3 of each lock tuple are shown.
                ListBox1.Items.Add($"{lck.Item1} locked by {lck.Item3}")
            Next
        End If

    End Sub

    Private Sub V_STATUS_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RTimer.Stop()
        RTimer.Dispose()
        RTimer = Nothing
    End Sub
#End Region
    Private Sub TimerTick(sender As Object, e As EventArgs)
        RefreshScreen()
    End Sub
    Private Sub ListBoxJobRunning_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListBoxJobRunning.MouseDoubleClick
        ' Placeholder rows are plain strings, not TrackedTask, so double-clicking them or an empty
        ' area does nothing.
        If (TryCast(ListBoxJobRunning.SelectedItem, DX.TrackedTask) Is Nothing) Then Return
        Dim selectedJob As DX.TrackedTask = ListBoxJobRunning.SelectedItem
        Try
            ' Button2 (No) is the default, so pressing Enter does not cancel the task.
            If selectedJob IsNot Nothing AndAlso MessageBox.Show($"Attempt to Abort {selectedJob.Name}?" & vbCrLf & vbCrLf & $"Currently processing Step {selectedJob.ProgressStep} : {selectedJob.ProgressDetail}", "Attempt to Abort task?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                DX.Cancel(selectedJob.Id)
            End If
        Catch ex As Exception

        End Try
    End Sub



    Private Sub Button_Refresh_Click(sender As Object, e As EventArgs) Handles Button_Refresh.Click
        RefreshScreen()
    End Sub

End Class
