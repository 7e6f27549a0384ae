' Handles the main window's menu and filter events. The last-modified combo box turns the chosen
' period into UTC from/to bounds on the current view and then reloads the main window through
' StartMainWindow. Internal calls that pass a Nothing sender reset the period to one day without
' reloading. The download and upload items act on the selected tree node only when its tag is a
' ParameterKeyPair with a parent key. They move an attachment between the cloud and a local file,
' and an upload is followed by a save of the pair and a reload of that node.
Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices
Imports SmartSuite.ODataWrapper.CloudAPITypes


Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

#Region "MAIN MENU"
    ''' <summary>
    ''' Each preset sets only a lower bound relative to now and clears the upper bound, so the
    ''' filter stays open-ended. For example, choosing the week at local noon gives From equal to
    ''' noon seven days earlier, converted to UTC.
    ''' </summary>
    Private Async Sub LastModifiedCombobox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If CurrentView Is Nothing Then Exit Sub
        ' An empty selection falls back to the one-day period before the name is read.
        If LastModifiedCombobox.SelectedItem Is Nothing Then LastModifiedCombobox.SelectedItem = Const_ComboDay

        Dim FilterPeriod As String = DirectCast(LastModifiedCombobox.SelectedItem, CBI).ComboName
        If FilterPeriod = Const_ComboLast3Hours.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = DateTime.Now.AddHours(-3).ToUniversalTime
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboDay.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = DateTime.Now.AddHours(-24).ToUniversalTime
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboWeek.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = DateTime.Now.AddDays(-7).ToUniversalTime
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboMonth.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = DateTime.Now.AddDays(-30).ToUniversalTime
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboYear.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = DateTime.Now.AddYears(-1).ToUniversalTime
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboAllTime.ComboName Then
            CurrentView.FilterLastModifiedAtFrom = Nothing
            CurrentView.FilterLastModifiedAtTo = Nothing
        ElseIf FilterPeriod = Const_ComboCustomerDate.ComboName Then
            ' The custom range asks for both dates in local time, prefilled from the current
            ' bounds or from today. Blank or unparseable input resets the combo to one day and
            ' reruns this handler with a Nothing sender, which recomputes the bounds but skips the
            ' reload.
            Dim sLF As String = InputBox("Start Date (MM/dd/yyyy) [Local Time Zone]", "Start Date", Format(If(CurrentView.FilterLastModifiedAtFrom, DateTime.Now).ToLocalTime, "MM/dd/yyyy"))
            If sLF = "" Then LastModifiedCombobox.SelectedItem = Const_ComboDay : LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing) : Exit Sub
            Dim dLF As Date
            If Date.TryParse(sLF, dLF) = False Then MessageBox.Show("Invalid Date") : LastModifiedCombobox.SelectedItem = Const_ComboDay : LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing) : Exit Sub

            Dim sRT As String = InputBox("End Date (MM/dd/yyyy) [Local Time Zone]", "End Date", Format(If(CurrentView.FilterLastModifiedAtTo, DateTime.Now).ToLocalTime, "MM/dd/yyyy"))
            If sRT = "" Then LastModifiedCombobox.SelectedItem = Const_ComboDay : LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing) : Exit Sub
            Dim dRT As Date
            If Date.TryParse(sRT, dRT) = False Then MessageBox.Show("Invalid Date") : LastModifiedCombobox.SelectedItem = Const_ComboDay : LastModifiedCombobox_SelectedIndexChanged(Nothing, Nothing) : Exit Sub

            CurrentView.FilterLastModifiedAtFrom = dLF.ToUniversalTime
            ' If DateAdd throws, for example on the last representable day, a message is shown,
            ' From is already set, and To keeps its earlier value.
            Try
                ' One day is added so the end date is inclusive: the parsed end date is local
                ' midnight, and To becomes the next local midnight expressed in UTC.
                CurrentView.FilterLastModifiedAtTo = DateAdd(DateInterval.Day, 1, dRT.ToUniversalTime)
            Catch ex As Exception
                MessageBox.Show("Incorrect date")
            End Try
        End If

        ' DateDiff by month counts calendar-month boundaries crossed. A missing From counts as
        ' Date.MinValue, so All Time is always refused for process views, and a missing To counts
        ' as now. The year preset gives 12 and is refused, while the 30-day preset crosses at most
        ' two boundaries and passes.
        If TypeOf CurrentView Is SDView_Process AndAlso (DateDiff(DateInterval.Month, If(CurrentView.FilterLastModifiedAtFrom, Date.MinValue), If(CurrentView.FilterLastModifiedAtTo, DateTime.Now.ToUniversalTime))) > 2 Then
            MessageBox.Show("You may Not use download more than two months of Processes. It may result in too many entries")
            LastModifiedCombobox.SelectedItem = Const_ComboDay
            Exit Sub
        End If

        ' Only calls raised by the control reload the window, because the internal resets pass
        ' Nothing.
        If sender IsNot Nothing Then
            Await StartMainWindow()
        End If
    End Sub

    Private Async Sub MENU_EXECUTION_REPORTS_LOG_Click_1(sender As Object, e As EventArgs) Handles MENU_EXECUTION_REPORTS_LOG.Click
        Await CScriptWorker.Log.ShowMe(C_DXLog.ShowMeVariant.AllMessages)
    End Sub

    Private Async Sub CustomerComboBox_DropDown(sender As Object, e As EventArgs) Handles CustomerComboBox.DropDown
        ' The customer list is refreshed each time the dropdown opens.
        Await SDViewCommon.InitializeCustomerList()
    End Sub

    Private Async Sub ToolStripMenuItemDownloadFile_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDownloadFile.Click
        Dim TN As TreeNode = TreeViewCustomer.SelectedNode
        If TN Is Nothing OrElse TN.Tag Is Nothing OrElse (TypeOf TN.Tag Is ParameterKeyPair) = False Then Exit Sub
        Dim P As ParameterKeyPair = DirectCast(TN.Tag, ParameterKeyPair)
        Dim PKey As SSObjectKey = P.ParentSSObjectKey
        If PKey Is Nothing Then Exit Sub

        ' A Nothing result means the download failed; otherwise the returned name is shown in a
        ' text editor form.
        Dim FileName As String = Await P.DownloadAttachment(PKey, Nothing)
        If FileName Is Nothing Then MessageBox.Show($"Unable to download file {P.Name} from the cloud. ") : Exit Sub
        NiceTextEditorForm.ShowMe($"{FileName}", "Downloaded file", True, New DXLanguageODataURL(), Nothing)
    End Sub

    Private Async Sub ToolStripMenuItemUploadFile_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemUploadFile.Click
        Dim TN As TreeNode = TreeViewCustomer.SelectedNode
        If TN Is Nothing OrElse TN.Tag Is Nothing OrElse (TypeOf TN.Tag Is ParameterKeyPair) = False Then Exit Sub
        Dim P As ParameterKeyPair = DirectCast(TN.Tag, ParameterKeyPair)
        Dim PKey As SSObjectKey = P.ParentSSObjectKey
        If PKey Is Nothing Then Exit Sub

        Dim FileName As String = V_File_Utility.OpenFileName("Upload File", "All Files (*.*)|*.*", "")
        If FileName = "" Then Exit Sub

        ' Even when the upload fails, the pair is still saved and the node is still reloaded.
        If (Await P.UploadAttachment(PKey, FileName)) = False Then MessageBox.Show($"Unable to upload file {P.Name} to the cloud. ")

        ' The pair is saved before the node is reloaded, so the tree rebuilds from the stored
        ' state.
        Await P.Save(True)
        Await ReloadNode(TN)
    End Sub
#End Region

End Class
