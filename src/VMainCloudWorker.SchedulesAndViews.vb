' Sends schedule actions for the selected customer tree node and switches the main window between
' its views. The schedule menu items all go through CommonScheduleSub, which takes the node's
' SSObjectKey, calls SSAPI.SaveSchedule and reports the result in NiceTextEditorForm, or in a
' message box if the API fails. The view menu items each set CurrentView, choose preset items in
' LastModifiedCombobox and MineCombobox, run each combobox handler directly, and then await
' StartMainWindow.
Imports System.Security.Claims
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports TimeZoneConverter


Partial Public Class VMainCloudWorker
    Inherits Form

    Private Async Sub CreateScheduleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCreateSchedule.Click
        Await CommonScheduleSub(ScheduledProcess.EnumScheduleAction.CreateSchedule)
    End Sub

    Private Async Sub DisableScheduleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DisableScheduleToolStripMenuItem.Click
        Await CommonScheduleSub(ScheduledProcess.EnumScheduleAction.DisableSchedule)
    End Sub

    Private Async Sub EnableScheduleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnableScheduleToolStripMenuItem.Click
        Await CommonScheduleSub(ScheduledProcess.EnumScheduleAction.EnableSchedule)
    End Sub

    ''' <summary>
    ''' Returns False when no SSObjectKey node is selected (Exit Function leaves the default False)
    ''' or when the API status is not OK, and True once the message has been shown.
    ''' </summary>
    Public Async Function CommonScheduleSub(ByVal Action As ScheduledProcess.EnumScheduleAction) As Task(Of Boolean)
        ' With no selected node the ?. gives Nothing, and a TypeOf test on Nothing is False, so
        ' the function exits.
        Dim x = Me.TreeViewCustomer.SelectedNode?.Tag

        If TypeOf x Is SSObjectKey = False Then
            Exit Function
        End If
        Dim tk = CType(x, SSObjectKey)
        Dim SRequest = Await SSAPI.SaveSchedule(tk, Action)
        If SRequest.APIStatus <> SSAPI.EnumAPIStatus.OK Then
            MessageBox.Show(SRequest.ResponseString)
            Return False
        End If
        ' Parse throws if the response is not valid JSON, so an OK response must carry a JSON body
        ' even though only msg is built here.
        Using json = JsonDocument.Parse(SRequest.ResponseString)
            Dim msg As String
            Select Case Action
                Case ScheduledProcess.EnumScheduleAction.GetSchedule

                    Dim TimeZone = DXJSON.GetJSONParam(SRequest.ResponseString, "ScheduleExpressionTimezone")
                    ' The response gives an IANA zone id, which TZConvert maps to the Windows id
                    ' where the system needs one.
                    Dim tz = TimeZoneConverter.TZConvert.GetTimeZoneInfo(TimeZone)
                    Dim StartDate = DXJSON.GetJSONParam(SRequest.ResponseString, "StartDate")
                    ' If StartDate or the zone is missing, StartTime keeps its default value and
                    ' the message shows that default.
                    Dim StartTime As DateTime
                    If StartDate IsNot Nothing AndAlso TimeZone IsNot Nothing Then
                        ' .DateTime drops any offset and keeps the clock time, which
                        ' ConvertTimeFromUtc then treats as UTC; 14:00+00:00 in a UTC−5 zone shows
                        ' as 09:00, but 14:00+02:00 would also be read as 14:00 UTC.
                        StartTime = TimeZoneInfo.ConvertTimeFromUtc(DateTimeOffset.Parse(StartDate).DateTime, tz)
                    End If
                    Dim EndDate = DXJSON.GetJSONParam(SRequest.ResponseString, "EndDate")
                    Dim EndTime As DateTime
                    If EndDate IsNot Nothing AndAlso TimeZone IsNot Nothing Then
                        EndTime = TimeZoneInfo.ConvertTimeFromUtc(DateTimeOffset.Parse(EndDate).DateTime, tz)
                    End If
                    ' The next run is worked out from ScheduleExpression and the UTC start, or
                    ' DateTime.MinValue when there is no start, and is then converted into the
                    ' schedule's zone.
                    msg = $"Schedule Status: {DXJSON.GetJSONParam(SRequest.ResponseString, "State")}{vbCrLf}{vbCrLf}" &
                            $"TimeZone: {TimeZone}{vbCrLf}" &
                            $"Start:    {StartTime}{vbCrLf}" &
                            $"End:      {EndTime}{vbCrLf}{vbCrLf}" &
                            $"Rate:     {DXJSON.GetJSONParam(SRequest.ResponseString, "ScheduleExpression")}{vbCrLf}{vbCrLf}" &
                            $"Next Execution: {TimeZoneInfo.ConvertTimeFromUtc(ScheduledProcess.GetNextScheduledDateAndTime(DXJSON.GetJSONParam(SRequest.ResponseString, "ScheduleExpression"), If(StartDate Is Nothing, DateTime.MinValue, DateTimeOffset.Parse(StartDate).DateTime)), tz)}{vbCrLf}{vbCrLf}" &
                            $"Id: {DXJSON.GetJSONParam(SRequest.ResponseString, "Name")}"
                Case ScheduledProcess.EnumScheduleAction.CreateSchedule
                    msg = $"Schedule has been created"
                Case ScheduledProcess.EnumScheduleAction.DeleteSchedule
                    msg = $"Schedule has been deleted"
                Case ScheduledProcess.EnumScheduleAction.DisableSchedule
                    msg = $"Schedule has been updated and disabled"
                Case ScheduledProcess.EnumScheduleAction.EnableSchedule
                    msg = $"Schedule has been updated and enabled"
                ' Other actions leave msg as Nothing, and the editor form is still opened.
                Case Else
                    msg = Nothing
            End Select


            ' The node's KeyName is passed to the form together with the message.
            NiceTextEditorForm.ShowMe(msg, CType(x, SSObjectKey).KeyName, True, New DXLanguageGeneralTextWithDXTokens, Nothing)

        End Using

        Return True


    End Function

    Private Async Sub ToolStripMenuItem_AdminView_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_AdminView.Click
        ' Admin view: all time and no user filter.
        Me.CurrentView = New SDView_Admin
        LastModifiedCombobox.SelectedItem = Me.Const_ComboAllTime
        ' Setting SelectedItem raises SelectedIndexChanged only when the index actually changes,
        ' so the handler is called directly to make it run even if the item was already selected.
        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Const_ComboNoUser
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        Await StartMainWindow()
    End Sub

    Private Async Sub ProcessTypesViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProcessTypesViewToolStripMenuItem.Click
        Await SetProcessTypeFilterView()
    End Sub

    ''' <summary>
    ''' Month and Mine filters; the result of StartMainWindow is passed back to the caller.
    ''' </summary>
    Private Async Function SetProcessTypeFilterView() As Task(Of Boolean)
        Me.CurrentView = New SDView_FilteredProcessType
        LastModifiedCombobox.SelectedItem = Me.Const_ComboMonth
        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Me.Const_ComboMine
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        Return Await StartMainWindow()
    End Function

    Private Async Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemSchedulingView.Click
        ' Scheduling view: the last week, filtered to the scheduler entry in MineCombobox.
        Me.CurrentView = New SDView_Scheduling
        LastModifiedCombobox.SelectedItem = Me.Const_ComboWeek
        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Me.Const_ComboSmartDataScheduler
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        Await StartMainWindow()
    End Sub

    Private Async Sub ToolStripMenuItem_ProcessView_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_ProcessView.Click
        ' Process view: the last day, filtered to Mine.
        Me.CurrentView = New SDView_Process
        LastModifiedCombobox.SelectedItem = Me.Const_ComboDay
        LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing)
        MineCombobox.SelectedItem = Me.Const_ComboMine
        MineCombobox_SelectedIndexChanged(Nothing, Nothing)
        Await StartMainWindow()
    End Sub


End Class
