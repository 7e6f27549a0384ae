' Sets up the main form's tree view: it defines the node colours and filter choices, attaches a
' DPI-change handler at run time, and keeps the tree's fonts and row height matched to the form
' font. RePaintNode reads the object held in a node's Tag and turns its dirty state and key status
' into back colour, fore colour and one of four shared variant fonts. NormalizeTreeViewFonts
' creates those fonts and recreates them on each DPI change. BusyState keeps a counter so that
' overlapping operations share one busy cursor. The menu handlers pass keys, links and folders to
' the clipboard, the shell or a protocol handler.
Imports System.ComponentModel

Partial Public Class VMainCloudWorker
    Inherits Form

    ''' <summary>
    ''' Hidden stops the designer from writing this property's value into the generated
    ''' initialization code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Property CurrentView As ISDView
    ''' <summary>
    ''' RePaintNode uses this palette: white back and dark grey text for key-only nodes, light green
    ''' for unsaved local work, light pink for cloud-side changes, and red when a node changed both
    ''' locally and in the cloud.
    ''' </summary>
    Private DefaultBackCol As Color = Color.White
    Private DefaultGrey As Color = Color.DarkSlateGray
    Private NoChangetoObjectYetColor As Color = Color.LightCyan
    Private UnsavedColor As Color = Color.LightGreen
    Private ChangedinCloudColor As Color = Color.LightPink
    Private OffLineColor As Color = Color.LightSkyBlue
    Private ErrorColor As Color = Color.Red
    ''' <summary>
    ''' ComboName is the text shown in the list and ComboObject is a distinct integer from 1 to 12.
    ''' InitializeFilters puts codes 1 to 5 in the user filter and the rest in the date filter.
    ''' </summary>
    Dim Const_ComboMine As New CBI With {.ComboName = "I own Or changed", .ComboObject = 1}
    Dim Const_ComboNoUser As New CBI With {.ComboName = "Do Not filter by user", .ComboObject = 2}
    Dim Const_ComboByUser As New CBI With {.ComboName = "By User ...", .ComboObject = 3}
    Dim Const_ComboSmartDataProd As New CBI With {.ComboName = "Cloud (SmartDataProd)", .ComboObject = 4}
    Dim Const_ComboSmartDataScheduler As New CBI With {.ComboName = "Cloud (SmartDataScheduler)", .ComboObject = 5}
    Dim Const_ComboDay As New CBI With {.ComboName = "Changed within a day", .ComboObject = 6}
    Dim Const_ComboWeek As New CBI With {.ComboName = "Changed last 7 days", .ComboObject = 7}
    Dim Const_ComboMonth As New CBI With {.ComboName = "Changed last 30 days", .ComboObject = 8}
    Dim Const_ComboYear As New CBI With {.ComboName = "Changed last 12 months", .ComboObject = 9}
    Dim Const_ComboAllTime As New CBI With {.ComboName = "Do Not filter by date", .ComboObject = 10}
    ''' <summary>
    ''' This entry has code 12 but is listed first in the date filter, ahead of code 6, so the codes
    ''' do not follow display order.
    ''' </summary>
    Dim Const_ComboLast3Hours As New CBI With {.ComboName = "Changed last 3 hours", .ComboObject = 12}
    Dim Const_ComboCustomerDate As New CBI With {.ComboName = "Changed within a custom range...", .ComboObject = 11}

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' Form.DpiChanged (.NET Framework 4.7 and later) is bound at run time, because Mono's Windows Forms has no such event.
        Dim DpiChangedEvent = GetType(Form).GetEvent("DpiChanged")
        ' GetEvent returns Nothing when the running Form type has no such event, and then no
        ' handler is attached. Otherwise the private handler is bound to the event's own delegate
        ' type. Its Object parameters let it bind without naming the event-args type at compile
        ' time.
        If DpiChangedEvent IsNot Nothing Then DpiChangedEvent.AddEventHandler(Me, [Delegate].CreateDelegate(DpiChangedEvent.EventHandlerType, Me, GetType(VMainCloudWorker).GetMethod(NameOf(MainForm_DpiChanged), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)))

    End Sub
    ''' <summary>
    ''' Rebuilds the four variant font fields from the form font, moves every node's explicit font
    ''' onto the new fields by style, then resizes the rows and recreates the handle. RePaintNode
    ''' assigns these same fields.
    ''' </summary>
    Private Sub NormalizeTreeViewFonts(tv As TreeView)
        ' A missing or disposed tree returns at once, and the existing fonts are left as they are.
        If tv Is Nothing OrElse tv.IsDisposed Then Return

        tv.BeginUpdate()

        ' 1) Normalize the control's font to the current form font
        tv.Font = Me.Font

        ' 2) Recreate and reassign variant fonts derived from that base font
        ItalicFont?.Dispose()
        BoldFont?.Dispose()
        NormalFont?.Dispose()
        DeletedFont?.Dispose()

        ItalicFont = New Font(tv.Font, FontStyle.Italic)
        BoldFont = New Font(tv.Font, FontStyle.Bold)
        NormalFont = New Font(tv.Font, FontStyle.Regular)
        DeletedFont = New Font(tv.Font, FontStyle.Strikeout)

        ' 3) Rewire only node-assigned fonts that use the variant fonts.
        '    This enumerates the Nodes collection (cheaper than ExpandAll/Collapse).
        Dim stack As New Stack(Of TreeNode)(tv.Nodes.Cast(Of TreeNode))
        While stack.Count > 0
            Dim n = stack.Pop()
            ' Nodes without an explicit font inherit tv.Font and need no change.
            If n.NodeFont IsNot Nothing Then
                ' Reapply based on the style bits of the existing explicit font
                Dim style As FontStyle = n.NodeFont.Style
                ' The tests run in priority order, so a Bold plus Strikeout font maps to
                ' DeletedFont and a Bold plus Italic font maps to ItalicFont. Only a font with
                ' none of the three bits gets NormalFont.
                If (style And FontStyle.Strikeout) = FontStyle.Strikeout Then
                    n.NodeFont = DeletedFont
                ElseIf (style And FontStyle.Italic) = FontStyle.Italic Then
                    n.NodeFont = ItalicFont
                ElseIf (style And FontStyle.Bold) = FontStyle.Bold Then
                    n.NodeFont = BoldFont
                Else
                    n.NodeFont = NormalFont
                End If
            End If
            For Each child As TreeNode In n.Nodes
                stack.Push(child)
            Next
        End While

        ' 4) Recompute ItemHeight to match the new font (and node images if any)
        Dim textH As Integer = TextRenderer.MeasureText("Ag", tv.Font, Size.Empty, TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Height
        Dim imgH As Integer = If(tv.ImageList Is Nothing, 0, tv.ImageList.ImageSize.Height)
        ' For example, 15 px of text with 16 px images gives an ItemHeight of 16 + 6 = 22.
        tv.ItemHeight = Math.Max(textH, imgH) + 6

        ' 5) Ensure TextRenderer cache rebuild (recreate handle)
        ForceRecreateHandle(tv)

        tv.EndUpdate()
        tv.Invalidate()
    End Sub
    Private Sub MainForm_DpiChanged(Source As Object, e As Object)
        '' Re-normalize the tree's font & handle for the new DPI
        NormalizeTreeViewFonts(TreeViewCustomer)
    End Sub
    ' Uses reflection to invoke the protected RecreateHandle to guarantee a fresh handle
    Private Sub ForceRecreateHandle(tv As TreeView)
        ' RecreateHandle is protected on Control, so only a NonPublic instance lookup finds it. If
        ' the lookup returns Nothing, the null-conditional call is skipped.
        Dim mi = GetType(Control).GetMethod("RecreateHandle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        mi?.Invoke(tv, Nothing)
    End Sub
    ''' <summary>
    ''' Returns with no change when the node or its Tag is missing, or when the Tag is not an
    ''' ISDGenericObject. Only SSObjectKey nodes get colours here. Collections get italic, other
    ''' objects get the regular font, and both of those clear the tooltip.
    ''' </summary>
    Sub RePaintNode(MyNode As TreeNode)
        If MyNode Is Nothing OrElse MyNode.Tag Is Nothing OrElse (Not TypeOf (MyNode.Tag) Is ISDGenericObject) Then
            Return
        Else
            Dim MyObjectKey As ISDGenericObject = CType(MyNode.Tag, ISDGenericObject)
            TreeViewCustomer.BeginUpdate()


            ' Select Case True takes the first Case that evaluates True, so the SSObjectKey test
            ' runs before the ViewCollection test.
            Select Case True
                Case TypeOf (MyObjectKey) Is SSObjectKey
                    Dim MyObjectKey1 As SSObjectKey = MyObjectKey
                    ' Each listed dirty status sets both colours. A status not listed leaves the
                    ' colours from the previous paint.
                    Select Case MyObjectKey.Dirty
                        Case SSObjectKey.SSObjectDirtyStatus.KeyOnly
                            MyNode.BackColor = DefaultBackCol
                            MyNode.ForeColor = DefaultGrey
                        Case SSObjectKey.SSObjectDirtyStatus.NoChange
                            MyNode.BackColor = DefaultBackCol
                            MyNode.ForeColor = Color.Black
                        Case SSObjectKey.SSObjectDirtyStatus.NewObject, SSObjectKey.SSObjectDirtyStatus.ChangedLocally
                            MyNode.ForeColor = Color.Black
                            MyNode.BackColor = UnsavedColor
                        Case SSObjectKey.SSObjectDirtyStatus.ChangedInCloud
                            MyNode.BackColor = ChangedinCloudColor
                            MyNode.ForeColor = Color.Black
                        Case SSObjectKey.SSObjectDirtyStatus.ChangedLocallyandInCloud
                            MyNode.ForeColor = Color.Black
                            MyNode.BackColor = ErrorColor
                    End Select
                    ' The status check runs after the dirty check, so it can override ForeColor.
                    ' For example, ChangedLocally plus "Deleted" gives a light green back, grey
                    ' text and strikeout. Both sides are upper-cased, so matching ignores case.
                    ' Any other status gets bold and keeps the dirty-state colours.
                    Select Case DXC.NZ(MyObjectKey1.KeyStatus, "").ToUpper()
                        Case "Active".ToUpper(), "In Progress".ToUpper()
                            MyNode.ForeColor = Color.Black
                            MyNode.NodeFont = BoldFont
                        Case "Deleted".ToUpper()
                            MyNode.ForeColor = Color.Gray
                            MyNode.NodeFont = DeletedFont

                        Case "InActive".ToUpper
                            MyNode.ForeColor = Color.Gray
                            MyNode.NodeFont = BoldFont

                        Case Else
                            MyNode.NodeFont = BoldFont
                    End Select
                    ' The interpolation uses the object's ToString for the node label.
                    MyNode.Text = $"{MyObjectKey}"

                Case TypeOf (MyObjectKey) Is ViewCollection
                    MyNode.Text = $"{MyObjectKey}"
                    MyNode.NodeFont = ItalicFont
                    MyNode.ToolTipText = Nothing

                Case Else
                    MyNode.Text = $"{MyObjectKey}"
                    MyNode.NodeFont = NormalFont
                    MyNode.ToolTipText = Nothing
            End Select
            TreeViewCustomer.EndUpdate()
        End If
    End Sub

    Private Sub SaveObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveObjectToolStripMenuItem.Click
        SaveNode(TreeViewCustomer.SelectedNode)
    End Sub

    ''' <summary>
    ''' The counter lets nested operations overlap. For example, On, On, Off leaves 1 and keeps the
    ''' AppStarting cursor. Values at or below zero are clamped to 0, so a surplus Off cannot make a
    ''' later On fail to show the cursor.
    ''' </summary>
    Private Sub BusyState(OnOrOff As Boolean)
        If OnOrOff Then
            BusyProcesses += 1
        Else
            BusyProcesses -= 1
        End If
        If BusyProcesses <= 0 Then
            TreeViewCustomer.Cursor = Cursors.Default
            BusyProcesses = 0
        Else
            TreeViewCustomer.Cursor = Cursors.AppStarting
        End If
    End Sub
    ''' <summary>
    ''' Shows a message and returns Nothing when the current customer has no KeyStatus or is the
    ''' all-customers entry. Callers must check for Nothing, as FileAsShortCut does.
    ''' </summary>
    Shared Function GetCurrentCustomer() As SSObjectKey
        If Nothing Is SDViewCommon.CurrentCustomer.KeyStatus Or
            SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
            MessageBox.Show("Action is not allowed without a Customer! Please select one!")
            Return Nothing
        Else
            Return SDViewCommon.CurrentCustomer
        End If

    End Function

    ''' <summary>
    ''' Only Yes returns True. No, or closing the dialog, returns False.
    ''' </summary>
    Private Function ConfirmLeave() As Boolean
        ' Determine what it has to be done.
        Dim MyResult As DialogResult = MessageBox.Show("Are you sure you want to quit?", "Quit SmartData Cloud Maintenance?", MessageBoxButtons.YesNo)
        Select Case MyResult
            Case DialogResult.Yes
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Sub MENU_DXApplication_Settings_Click(sender As Object, e As EventArgs) Handles MENU_DXApplication_Settings.Click
        VPropertyGrid.EditMe(DX.ScriptWorker)
    End Sub

    Private Sub AsKeyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AsKeyToolStripMenuItem.Click
        ' sent the current object as a key to the clipboard
        Dim MyObject = TreeViewCustomer.SelectedNode?.Tag
        ' TypeOf on Nothing is False, so having no selection and having a tag that is not a key
        ' both return here.
        If Not TypeOf (MyObject) Is SSObjectKey Then
            Return
        End If
        Dim myKey As SSObjectKey = CType(MyObject, SSObjectKey)
        ' The key is placed on the clipboard as plain text from ToKeyString.
        Clipboard.SetData(DataFormats.StringFormat, myKey.ToKeyString())

    End Sub

    Private Sub ToolStripMenuItemPaste_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemPaste.Click
        Dim MyNode As TreeNode = TreeViewCustomer.SelectedNode
        If MyNode Is Nothing Then Return
        Dim MyObjectKey As ISDGenericObject = CType(MyNode.Tag, ISDGenericObject)
        ' Declares an IDataObject  
        Dim iData As IDataObject = Clipboard.GetDataObject()

        ' Determines whether the data is in a format you can use.  
        Select Case True
            Case TypeOf (iData) Is String
                Dim mykeystring = iData.GetData(DataFormats.StringFormat).ToString()
                Try
                Catch ex As Exception

                End Try
        End Select
        Select Case True

            Case TypeOf (MyObjectKey) Is ViewCollection
                Dim MyCollection = CType(MyObjectKey, ViewCollection)
                Select Case True
                    Case MyCollection.NewObjectType = "PTM" Or MyCollection.NewObjectType = "PTV"

                End Select
            Case TypeOf (MyObjectKey) Is SSObjectKey
        End Select
    End Sub
    ''' <summary>
    ''' A URL can only be opened through the shell, so UseShellExecute is set. That hands the fixed
    ''' logout address to the default browser.
    ''' </summary>
    Private Sub BrowserLogoffToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BrowserLogoffToolStripMenuItem.Click
        Dim P As New Process
        P.StartInfo.FileName = "https://YOUR_COGNITO_DOMAIN.auth.us-east-1.amazoncognito.com/logout?client_id=YOUR_CLIENT_ID&response_type=code&scope=email+openid&redirect_uri=https%3A%2F%2Fportal.example"
        P.StartInfo.UseShellExecute = True
        P.Start()


    End Sub
    ''' <summary>
    ''' This handler and the two below differ only in dashboard name and look-back window, given as
    ''' ISO 8601 durations: 24 hours here, 72 hours and 3 hours below.
    ''' </summary>
    Private Sub MonitoringToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloudMonitoringToolStripMenuItem.Click
        Dim P As New Process
        P.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartData-Cloud&context=YOUR_DASHBOARD_CONTEXT&start=PT24H&end=null"
        P.StartInfo.UseShellExecute = True
        P.Start()


    End Sub
    Private Sub LocalMonitoringToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LocalMonitoringToolStripMenuItem.Click
        Dim P As New Process
        P.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartData-Local&context=YOUR_DASHBOARD_CONTEXT&start=PT72H&end=null"
        P.StartInfo.UseShellExecute = True
        P.Start()


    End Sub
    Private Sub AdvancedTechnicalDashboardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdvancedTechnicalDashboardToolStripMenuItem.Click
        Dim P As New Process
        P.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartDataTechnicalMonitoring&context=YOUR_DASHBOARD_CONTEXT&start=PT3H&end=null"
        P.StartInfo.UseShellExecute = True
        P.Start()


    End Sub
    Private Sub InitializeFilters()
        MineCombobox.Items.Clear()
        Dim myComboList As New List(Of CBI) From
                            {Const_ComboMine, Const_ComboNoUser, Const_ComboByUser, Const_ComboSmartDataProd, Const_ComboSmartDataScheduler}
        MineCombobox.Items.AddRange(myComboList.ToArray)
        MineCombobox.SelectedItem = Const_ComboMine
        LastModifiedCombobox.Items.Clear()
        Dim myComboList2 As New List(Of CBI) From
                            {Const_ComboLast3Hours, Const_ComboDay, Const_ComboWeek, Const_ComboMonth, Const_ComboYear, Const_ComboAllTime, Const_ComboCustomerDate}
        LastModifiedCombobox.Items.AddRange(myComboList2.ToArray)
        LastModifiedCombobox.SelectedItem = Const_ComboDay
        ' SelectionChangeCommitted fires only on user choices. The default selections set just
        ' above therefore do not trigger these handlers.
        AddHandler LastModifiedCombobox.ComboBox.SelectionChangeCommitted, AddressOf LastModifiedCombobox_SelectedIndexChanged
        AddHandler MineCombobox.ComboBox.SelectionChangeCommitted, AddressOf MineCombobox_SelectedIndexChanged
        AddHandler CustomerComboBox.ComboBox.SelectionChangeCommitted, AddressOf CustomerComboBox_SelectedIndexChanged
    End Sub


    ''' <summary>
    ''' Acts only when the selected node holds an SSObjectKey and a current customer exists. It then
    ''' asks the shortcut helper to create a protocol shortcut for that key and customer with the
    ''' "Local" setting.
    ''' </summary>
    Private Sub FileAsShortCutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileAsShortCutToolStripMenuItem.Click
        Dim MyNode = TreeViewCustomer.SelectedNode
        If MyNode Is Nothing OrElse
           MyNode.Tag Is Nothing OrElse
           (Not TypeOf (MyNode.Tag) Is SSObjectKey) Then
            Return
        End If

        Dim MyKey As SSObjectKey = CType(MyNode.Tag, SSObjectKey)
        If MyKey Is Nothing Then Return
        Dim CurrentCustomerKey As SSObjectKey = GetCurrentCustomer()
        If CurrentCustomerKey Is Nothing Then Return

        Dim ok As Boolean = V_File_Utility.CreateProtocolUrlShortcut(MyKey, CurrentCustomerKey, Nothing, "Local", False)

    End Sub

    ''' <summary>
    ''' Shell-executing a directory path opens it in the system's file browser.
    ''' </summary>
    Private Sub OpenMainLogFolderToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles OpenMainLogFolderToolStripMenuItem.Click
        Dim P As New Process
        P.StartInfo.FileName = DX.TorvaVioMainDirectory
        P.StartInfo.UseShellExecute = True
        P.Start()
    End Sub

    ''' <summary>
    ''' Each key and value is escaped with EscapeDataString and the pairs are joined by "&amp;".
    ''' With this single pair the query is FRG8=AIChat, and it is appended to the custom-scheme link
    ''' passed to StartProtocolUrl.
    ''' </summary>
    Private Sub AIToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AIToolStripMenuItem.Click
        Dim QueryPairs As New Dictionary(Of String, String) From
            {
                {"FRG8", "AIChat"}
            }

        Dim QueryString = String.Join("&", QueryPairs.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}"))
        Dim OpenBuilderlink = $"SMARTDATA://open?{QueryString}"
        V_File_Utility.StartProtocolUrl(OpenBuilderlink)

    End Sub
    Private Sub ToolStripTextBox1_Click(sender As Object, e As EventArgs)

    End Sub
End Class
