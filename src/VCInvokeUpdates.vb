''' <summary>
''' Pushes a status object's color, messages, lock text and icons onto whatever WinForms element
''' displays it, choosing the work by the element's runtime type. UpdateUIStatusObject refreshes
''' elements that are already set up, while InitializeUIStatusObject also assigns icons, image keys,
''' names and display styles. When a call arrives off the UI thread, InvokeNeeded re-posts
''' UpdateUIStatusObject to that thread with BeginInvoke, and the caller returns at once. The three
''' shared bitmaps are loaded once and reused by every call, and errors are logged, not thrown.
''' </summary>
Public Class VCInvokeUpdates


    ''' <summary>
    ''' These bitmaps are shared by all buttons. Image.Equals is not overridden, so the Equals
    ''' checks below only match when a button already holds this same instance.
    ''' </summary>
    Private Shared STATUSUSER As Drawing.Bitmap = My.Resources.SDResources.Sign_In
    ''' <summary>
    ''' ToBitmap converts the icon resource once, when the class is first used, rather than on every
    ''' status change.
    ''' </summary>
    Private Shared STATUSWARNING As Drawing.Bitmap = My.Resources.SDResources.StatusWarning.ToBitmap
    Private Shared STATUSALERT As Drawing.Bitmap = My.Resources.SDResources.StatusOffline_stop.ToBitmap

    ''' <summary>
    ''' Refreshes the status-dependent properties of one element. Types not listed fall through the
    ''' Select and are left unchanged.
    ''' </summary>
    Public Shared Sub UpdateUIStatusObject(UIStatusObject As Object, DXStatus As C_DXSTATUS_BaseClass)

        'UPDATE GUI PICTUREBOX
        Try
            ' Select Case True runs the first Case whose TypeOf test holds, so an object matching
            ' several types only takes the earliest branch.
            Select Case True
                Case TypeOf UIStatusObject Is System.Windows.Forms.PictureBox
                    Dim PictureBox As System.Windows.Forms.PictureBox = UIStatusObject
                    ' Off the UI thread, the same call is queued on the control's thread and this
                    ' one exits. The queued call re-enters this method where InvokeRequired is
                    ' False and carries on to the assignment.
                    If VCInvokeUpdates.InvokeNeeded(PictureBox, PictureBox, DXStatus) Then Exit Sub
                    PictureBox.ForeColor = DXStatus.StatusColor

                Case TypeOf UIStatusObject Is _VS_ConfigForm_Interface
                    Dim UIConfigForm As _VS_ConfigForm_Interface = UIStatusObject
                    ' The CType to Form throws when the implementer is not a Form, and the Catch
                    ' below logs it.
                    If VCInvokeUpdates.InvokeNeeded(CType(UIConfigForm, System.Windows.Forms.Form), UIConfigForm, DXStatus) Then Exit Sub
                    UIConfigForm.CheckLock()

                Case TypeOf UIStatusObject Is System.Windows.Forms.TreeNode
                    Dim TreeNode As System.Windows.Forms.TreeNode = CType(UIStatusObject, TreeNode)
                    ' A node not yet added to a tree has no control to marshal onto, so nothing is
                    ' updated until it is attached.
                    If TreeNode.TreeView Is Nothing Then Exit Sub
                    If VCInvokeUpdates.InvokeNeeded(TreeNode.TreeView, TreeNode, DXStatus) Then Exit Sub
                    TreeNode.ForeColor = DXStatus.StatusColor
                    ' Text is assigned only when it differs from the owner's verbose name.
                    If TreeNode.Text <> DXStatus.MyOwner.VerboseObjectName Then TreeNode.Text = DXStatus.MyOwner.VerboseObjectName

                Case TypeOf UIStatusObject Is System.Windows.Forms.ListViewItem
                    Dim ListViewItem As ListViewItem = UIStatusObject
                    If ListViewItem.ListView Is Nothing Then Exit Sub
                    If VCInvokeUpdates.InvokeNeeded(ListViewItem.ListView, ListViewItem, DXStatus) Then Exit Sub
                    ' The tooltip carries the status level plus the short message. The status
                    ' strip's long label uses the same detail level.
                    ListViewItem.ToolTipText = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage)
                    ListViewItem.ForeColor = DXStatus.StatusColor


                Case TypeOf UIStatusObject Is System.Windows.Forms.TextBox
                    Dim nTextBox As System.Windows.Forms.TextBox = UIStatusObject
                    If VCInvokeUpdates.InvokeNeeded(nTextBox, nTextBox, DXStatus) Then Exit Sub
                    nTextBox.ForeColor = DXStatus.StatusColor

                Case TypeOf UIStatusObject Is System.Windows.Forms.Label
                    Dim Label As System.Windows.Forms.Label = UIStatusObject
                    If VCInvokeUpdates.InvokeNeeded(Label, Label, DXStatus) Then Exit Sub
                    Label.ForeColor = DXStatus.StatusColor


                Case TypeOf UIStatusObject Is System.Windows.Forms.StatusStrip
                    Dim StatusStrip As System.Windows.Forms.StatusStrip = UIStatusObject
                    If VCInvokeUpdates.InvokeNeeded(StatusStrip, StatusStrip, DXStatus) Then Exit Sub
                    ' Items(key) returns Nothing when no item has that name, so a strip without a
                    ' lock button skips this block. An item of another type under that name makes
                    ' the conversion fail, and the Catch logs it.
                    Dim lock As System.Windows.Forms.ToolStripSplitButton = StatusStrip.Items("StatusLockButton")
                    If lock IsNot Nothing Then
                        ' The image is cleared and the style forced to text only, so the lock
                        ' state is shown purely as LockInformation text.
                        lock.Image = Nothing
                        lock.Visible = True
                        lock.TextImageRelation = Windows.Forms.TextImageRelation.TextBeforeImage
                        lock.Text = DXStatus.LockInformation
                        lock.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Text
                    End If
                    Dim nStatusLabel As ToolStripStatusLabel = StatusStrip.Items("StatusLabel")
                    If nStatusLabel IsNot Nothing Then
                        ' Flow layout is set whenever either label is present, so both labels sit
                        ' in a flowing row.
                        StatusStrip.LayoutStyle = ToolStripLayoutStyle.Flow
                        nStatusLabel.Text = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage)
                        nStatusLabel.ForeColor = DXStatus.StatusColor
                    End If
                    Dim StatusLabelShort As ToolStripStatusLabel = StatusStrip.Items("StatusLabelShort")
                    If StatusLabelShort IsNot Nothing Then
                        StatusStrip.LayoutStyle = ToolStripLayoutStyle.Flow
                        ' The short label shows only the status level, not the message.
                        StatusLabelShort.Text = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusLevelOnly)
                        StatusLabelShort.ForeColor = DXStatus.StatusColor
                    End If

                Case TypeOf UIStatusObject Is System.Windows.Forms.Button
                    Dim Button As System.Windows.Forms.Button = UIStatusObject
                    If VCInvokeUpdates.InvokeNeeded(Button, Button, DXStatus) Then Exit Sub
                    Button.ForeColor = DXStatus.StatusColor
                    Dim nIcon As Drawing.Image = DXStatus.MyOwner.GetIconImage
                    ' A Nothing icon keeps whatever background image the button already had.
                    If nIcon IsNot Nothing Then Button.BackgroundImage = nIcon

                ' ToolStripItem does not derive from Control, so InvokeNeeded is given the button's
                ' owning ToolStrip instead.
                Case TypeOf UIStatusObject Is System.Windows.Forms.ToolStripButton

                    Dim ToolstripButton As System.Windows.Forms.ToolStripButton = UIStatusObject
                    ' Owner is Nothing for a button not on a strip. InvokeNeeded then returns
                    ' False, and the update runs on the calling thread.
                    If VCInvokeUpdates.InvokeNeeded(ToolstripButton.Owner, ToolstripButton, DXStatus) Then Exit Sub

                    ' Image and text follow the global authentication mode, not DXStatus. Any mode
                    ' not listed leaves both unchanged.
                    Select Case SSAPI.AuthenticationMode
                        Case SSAPI.EnumAuthenticationMode.User, SSAPI.EnumAuthenticationMode.UserSSO, SSAPI.EnumAuthenticationMode.EC2
                            ' Here a button with no image is left without one. Only
                            ' InitializeUIStatusObject gives an empty button its first image.
                            If ToolstripButton.Image IsNot Nothing AndAlso ToolstripButton.Image.Equals(STATUSUSER) = False Then ToolstripButton.Image = STATUSUSER
                            ToolstripButton.Text = "Sign Out"

                        Case SSAPI.EnumAuthenticationMode.LoginRequired
                            If ToolstripButton.Image IsNot Nothing AndAlso ToolstripButton.Image.Equals(STATUSWARNING) = False Then ToolstripButton.Image = STATUSWARNING
                            ToolstripButton.Text = "Sign In"

                        Case SSAPI.EnumAuthenticationMode.WorkingOffLine
                            If ToolstripButton.Image IsNot Nothing AndAlso ToolstripButton.Image.Equals(STATUSALERT) = False Then ToolstripButton.Image = STATUSALERT
                            ToolstripButton.Text = "Off-line"

                    End Select

                    ' Whatever the mode, the tooltip shows the latest raw status text.
                    ToolstripButton.ToolTipText = DXStatus._LastStatusText

            End Select
        Catch ex As Exception
            ' Failures are reported through the script worker's status as silent technical errors,
            ' so a broken UI element does not stop the caller.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Status UI Object Status Update:  {0}", ex.Message), C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub

    ''' <summary>
    ''' Performs one-time setup of an element. Unlike the update path, only the config form branch
    ''' marshals. Because InvokeNeeded queues UpdateUIStatusObject, an off-thread call for a form
    ''' runs the update, which also ends in CheckLock.
    ''' </summary>
    Public Shared Sub InitializeUIStatusObject(UIStatusObject As Object, DXStatus As C_DXSTATUS_BaseClass)

        'UPDATE GUI PICTUREBOX
        Try
            Select Case True
                Case TypeOf UIStatusObject Is System.Windows.Forms.PictureBox
                    Dim PictureBox As System.Windows.Forms.PictureBox = UIStatusObject
                    PictureBox.ForeColor = DXStatus.StatusColor
                    ' The owner's icon is only a default: a picture box that already has a
                    ' background image keeps it.
                    If PictureBox.BackgroundImage Is Nothing Then PictureBox.BackgroundImage = DXStatus.MyOwner.GetIconImage

                Case TypeOf UIStatusObject Is _VS_ConfigForm_Interface
                    Dim UIConfigForm As _VS_ConfigForm_Interface = UIStatusObject
                    If VCInvokeUpdates.InvokeNeeded(CType(UIConfigForm, System.Windows.Forms.Form), UIConfigForm, DXStatus) Then Exit Sub
                    UIConfigForm.CheckLock()

                Case TypeOf UIStatusObject Is System.Windows.Forms.TreeNode
                    Dim TreeNode As System.Windows.Forms.TreeNode = CType(UIStatusObject, TreeNode)

                    If TreeNode.TreeView Is Nothing Then Exit Sub
                    ' Both icons and keys need an image list. Without one, the node is left
                    ' entirely untouched, including its color and text.
                    If TreeNode.TreeView.ImageList Is Nothing Then Exit Sub

                    TreeNode.ForeColor = DXStatus.StatusColor

                    TreeNode.ToolTipText = DXStatus.MyOwner.Documentation


                    ' Items with the same TypeGroup and TypeName share one key, so their icon is
                    ' added to the list once. The selected image uses the same key so the icon
                    ' does not change when the node is selected.
                    TreeNode.ImageKey = StoreIconInImageList(TreeNode.TreeView.ImageList, DXStatus.MyOwner)
                    TreeNode.SelectedImageKey = TreeNode.ImageKey
                    ' Naming the node after ObjectName lets it be found through the tree
                    ' collection's key-based lookups.
                    TreeNode.Name = DXStatus.MyOwner.ObjectName
                    TreeNode.Text = DXStatus.MyOwner.VerboseObjectName

                Case TypeOf UIStatusObject Is System.Windows.Forms.ListViewItem
                    Dim ListViewItem As ListViewItem = UIStatusObject
                    If ListViewItem.ListView Is Nothing Then Exit Sub

                    ' This repeats the check above and has no further effect.
                    If ListViewItem.ListView Is Nothing Then Exit Sub
                    ' ListViewItem.ImageList is the list for the current view. Setup needs it and
                    ' LargeImageList, and the icon is always stored in LargeImageList.
                    If ListViewItem.ImageList Is Nothing Then Exit Sub
                    If ListViewItem.ListView.LargeImageList Is Nothing Then Exit Sub

                    ListViewItem.ToolTipText = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage)
                    ListViewItem.ForeColor = DXStatus.StatusColor

                    ' A Nothing owner gives a Nothing key, which leaves the item without an icon.
                    ListViewItem.ImageKey = StoreIconInImageList(ListViewItem.ListView.LargeImageList, DXStatus.MyOwner)

                    ListViewItem.Name = DXStatus.MyOwner.ObjectName


                Case TypeOf UIStatusObject Is System.Windows.Forms.TextBox
                    Dim nTextBox As System.Windows.Forms.TextBox = UIStatusObject
                    nTextBox.ForeColor = DXStatus.StatusColor

                Case TypeOf UIStatusObject Is System.Windows.Forms.Label
                    Dim Label As System.Windows.Forms.Label = UIStatusObject
                    Label.ForeColor = DXStatus.StatusColor

                Case TypeOf UIStatusObject Is System.Windows.Forms.StatusStrip
                    Dim StatusStrip As System.Windows.Forms.StatusStrip = UIStatusObject

                    Dim lock As System.Windows.Forms.ToolStripSplitButton = StatusStrip.Items("StatusLockButton")
                    If lock IsNot Nothing Then
                        lock.Image = Nothing
                        lock.Visible = True
                        lock.TextImageRelation = Windows.Forms.TextImageRelation.TextBeforeImage
                        lock.Text = DXStatus.LockInformation
                        lock.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Text
                    End If

                    Dim nStatusLabel As ToolStripStatusLabel = StatusStrip.Items("StatusLabel")
                    If nStatusLabel IsNot Nothing Then
                        StatusStrip.LayoutStyle = ToolStripLayoutStyle.Flow
                        nStatusLabel.Text = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage)
                        nStatusLabel.ForeColor = DXStatus.StatusColor
                    End If

                    Dim StatusLabelShort As ToolStripStatusLabel = StatusStrip.Items("StatusLabelShort")
                    If StatusLabelShort IsNot Nothing Then
                        StatusStrip.LayoutStyle = ToolStripLayoutStyle.Flow
                        StatusLabelShort.Text = DXStatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusLevelOnly)
                        StatusLabelShort.ForeColor = DXStatus.StatusColor
                    End If

                Case TypeOf UIStatusObject Is System.Windows.Forms.Button
                    Dim Button As System.Windows.Forms.Button = UIStatusObject
                    Button.ForeColor = DXStatus.StatusColor
                    Dim nIcon As Drawing.Image = DXStatus.MyOwner.GetIconImage
                    If nIcon IsNot Nothing Then Button.BackgroundImage = nIcon

                Case TypeOf UIStatusObject Is System.Windows.Forms.ToolStripButton

                    Dim ToolstripButton As System.Windows.Forms.ToolStripButton = UIStatusObject

                    Select Case SSAPI.AuthenticationMode
                        Case SSAPI.EnumAuthenticationMode.User, SSAPI.EnumAuthenticationMode.UserSSO, SSAPI.EnumAuthenticationMode.EC2
                            ' OrElse also covers a button with no image, so initialization always
                            ' leaves one of the three status bitmaps on it for the listed modes.
                            If ToolstripButton.Image Is Nothing OrElse ToolstripButton.Image.Equals(STATUSUSER) = False Then ToolstripButton.Image = STATUSUSER
                            ToolstripButton.Text = "Sign Out"

                        Case SSAPI.EnumAuthenticationMode.LoginRequired
                            If ToolstripButton.Image Is Nothing OrElse ToolstripButton.Image.Equals(STATUSWARNING) = False Then ToolstripButton.Image = STATUSWARNING
                            ToolstripButton.Text = "Sign In"

                        Case SSAPI.EnumAuthenticationMode.WorkingOffLine
                            If ToolstripButton.Image Is Nothing OrElse ToolstripButton.Image.Equals(STATUSALERT) = False Then ToolstripButton.Image = STATUSALERT
                            ToolstripButton.Text = "Off-line"

                    End Select

                    ' SizeToFit scales the status bitmap to the strip's image size, and the button
                    ' shows it together with the mode text.
                    ToolstripButton.ImageScaling = ToolStripItemImageScaling.SizeToFit
                    ToolstripButton.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText


                    ToolstripButton.BackColor = Drawing.Color.Beige

                    ToolstripButton.ToolTipText = DXStatus._LastStatusText

            End Select
        Catch ex As Exception
            ' This logs at the same level as the update path, under its own message text.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("StatusUIObject Initialization exception:  {0}", ex.Message), C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the update has been queued on the control's thread, so the caller must
    ''' stop. False means the caller may touch the UI object directly. It always queues
    ''' UpdateUIStatusObject, whichever method called it.
    ''' </summary>
    Public Shared Function InvokeNeeded(UIControl As System.Windows.Forms.Control, UIStatusObject As Object, DXStatus As C_DXSTATUS_BaseClass) As Boolean

        '... Do the Invoke so that this thread can safely access the GUI control.

        Dim UpdateUIStatus As New UpdateUIStatusObjectDelegate1(AddressOf UpdateUIStatusObject)

        ' With no control to marshal onto, the caller proceeds on its own thread.
        If UIControl Is Nothing Then Return False

        If UIControl.InvokeRequired Then
            ' BeginInvoke does not wait. The worker carries on, and the queued update reads
            ' DXStatus only when the UI thread runs it.
            UIControl.BeginInvoke(UpdateUIStatus, UIStatusObject, DXStatus)
            Return True ' indicate that we invoked
        Else
            Return False ' indicate that we didn't invoke and can now update the UI object
        End If


    End Function

    ''' <summary>
    ''' Returns the image-list key for an item's type, adding the item's icon on first use. For
    ''' example, TypeGroup "G" and TypeName "T" give key "GT". A later item of the same type finds
    ''' "GT" already present and reuses it without calling GetIconImage again.
    ''' </summary>
    Private Shared Function StoreIconInImageList(p_ImageList As ImageList, DXitem As _BL_GenericItem_Interface) As String
        ' A Nothing item yields a Nothing key, and the caller assigns that key as is.
        If DXitem Is Nothing Then Return Nothing
        Dim nKey As String = DXitem.TypeGroup & DXitem.TypeName
        If p_ImageList.Images.Keys.Contains(nKey) Then
            Return nKey
        Else
            ' The key and icon are added together, so each key in the list always has its image.
            p_ImageList.Images.Add(nKey, DXitem.GetIconImage)
            Return nKey

        End If
    End Function

    ' Declare the delegate that will be used to invoke the method.
    Public Delegate Sub UpdateUIStatusObjectDelegate1(ByVal UIStatusObject As Object, DXStatus As C_DXSTATUS_BaseClass)


End Class
