' A modal dialog that shows a status object's message history and properties, and lets the user
' list the owner's parents, inspect or clear locks, and force status changes. ShowMe builds the
' form, assigns MyDXStatus from the item and shows it modally. The Load handler binds the status
' strip and property grid and fills the list, and the Closed handler unbinds the strip. MyDXStatus
' must be set before the form loads, because Load, drawing and every menu handler dereference it.
' Status-changing menu items all go through StatusChange, which locks the owner, applies a reset
' or override, releases the lock and refreshes the list.
Imports BririNia.StatusHelper

Public Class V_STATUS
    Inherits System.Windows.Forms.Form
    Public Shared Sub ShowMe(ByVal MYBL As _BL_GENERICITem_BaseClass)
        ' A null item shows nothing.
        If MYBL Is Nothing Then Return
        ' The Using block disposes the form once ShowDialog returns, because a dialog shown
        ' modally is not disposed when it closes.
        Using V As New V_STATUS
            V.MyDXStatus = MYBL.DXstatus
            V.Text = "Status of " & MYBL.ObjectName
            V.ShowDialog()
        End Using
    End Sub

    ' ===============================================================
    ' Message CLOSED 
    ' ===============================================================

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property MyDXStatus As C_DXSTATUS_BaseClass

    Public Editable As Boolean

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub V_STATUS_Load(sender As Object, e As EventArgs) Handles Me.Load

        ListBox_History.MultiColumn = False
        ' With an owner-draw mode, item painting is done by ListBox_History_DrawItem instead of
        ' the default text rendering.
        ListBox_History.DrawMode = DrawMode.OwnerDrawVariable
        ' This line is crucial for horizontal scrolling
        ListBox_History.ScrollAlwaysVisible = True

        ' This is paired with RemoveControl(StatusStrip1) in V_STATUS_Closed, so a change to one
        ' needs the matching change to the other.
        MyDXStatus.UpdateControl(StatusStrip1)

        PropertyGrid1.SelectedObject = MyDXStatus

        RefreshScreen()

        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.4, 0.6, 16) ' or 0.9 / 0.8 for almost full screen

    End Sub

    Sub RefreshScreen()

        ListBox_History.Items.Clear()

        For I As Integer = 0 To MyDXStatus.MyMessages.Count - 1
            ListBox_History.Items.Add(MyDXStatus.MyMessages(I))
        Next

    End Sub

    Private Sub V_STATUS_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        MyDXStatus.RemoveControl(StatusStrip1)
    End Sub

    Private Sub ListBox_History_DoubleClick(sender As Object, e As EventArgs) Handles ListBox_History.DoubleClick
        ' SelectedItem is Nothing when the double-click lands with no item selected.
        Dim Entry As C_Message = CType(ListBox_History.SelectedItem, C_Message)
        If Entry Is Nothing Then Return
        ' Technical detail is cut to its first 500 characters; Strings.Left returns shorter
        ' strings whole.
        Dim S As String = Entry.MessageText & vbCrLf & vbCrLf & "Activity: " & Entry.FunctionalActivity & vbCrLf & "ObjectId: " & Entry.FunctionalObjectId & vbCrLf & vbCrLf _
            & "Technical Details: " & Strings.Left(Entry.TechnicalDetail, 500) _
            & vbCrLf & vbCrLf & DXC.AIDate(Entry.MessageDate) & vbCrLf & "(" & Entry.MessageDate.ToLongDateString & Entry.MessageDate.ToLongTimeString & ")"
        ' Mid(..., 2) drops the first character of the severity name for the caption, so xAbort
        ' shows as "Abort".
        MessageBox.Show(S, Mid(Entry.Severity.ToString, 2), MessageBoxButtons.OK)
    End Sub

    Private Sub ListBox_History_DrawItem(sender As Object, e As DrawItemEventArgs) Handles ListBox_History.DrawItem
        ' DrawItem can fire with index -1, for example when the list is empty, and there is no
        ' item to cast then.
        If e.Index = -1 Then Return
        Dim Entry As C_Message = CType(ListBox_History.Items(e.Index), C_Message)
        ' Display text is capped at 100 characters, and NoWrap keeps it on one line so horizontal
        ' scrolling applies.
        Dim S As String = Strings.Left(Entry.ToString, 100)

        e.DrawBackground()
        Using F As New StringFormat(StringFormatFlags.NoWrap)
            Try
                ' Items whose index is below CurrentMessageCount are drawn bold in the message's
                ' own color, and later ones italic gray. With CurrentMessageCount = 3, items 0 to
                ' 2 are bold and item 3 onward is gray.
                Dim IsCurrent As Boolean = MyDXStatus.CurrentMessageCount > e.Index
                ' A font and a brush are created per item and disposed at the end of the Using.
                Using Fnt As New System.Drawing.Font("Arial", 9, If(IsCurrent, FontStyle.Bold, FontStyle.Italic)), Br As New SolidBrush(If(IsCurrent, Entry.Color, System.Drawing.Color.Gray))
                    e.Graphics.DrawString(S, Fnt, Br, e.Bounds, F)
                End Using
            Catch ex As Exception
            End Try
            ' The focus rectangle is drawn outside the Try, so it still appears if drawing the
            ' text throws.
            e.DrawFocusRectangle()
        End Using
    End Sub

    Private Sub WhereUsed_Click(sender As Object, e As EventArgs) Handles ListParentsToolStripMenuItem.Click
        If MyDXStatus.MyOwner Is Nothing Then Return
        If MyDXStatus.MyOwner.DXParents.Count = 0 Then
            MessageBox.Show("This DX Object does not have any parents")
        Else
            ' Duplicate parent references are removed, and the reduced list is written back to the
            ' owner, so viewing parents also changes DXParents.
            Dim X As List(Of _BL_GENERICITem_BaseClass) = (From n In MyDXStatus.MyOwner.DXParents Distinct).ToList
            MyDXStatus.MyOwner.DXParents = X
            MessageBox.Show(String.Join(vbLf, (From l In MyDXStatus.MyOwner.DXParents Select l.TypeName & " : " & l.ObjectName)), "List of DX Objects that contain " & MyDXStatus.MyOwner.ObjectName)
        End If
    End Sub

#Region "LOCKS"


    Private Sub InfToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfToolStripMenuItem.Click
        If MyDXStatus.MyOwner Is Nothing Then
            MessageBox.Show("No Owner found", "Lock Information")
            Return
        End If
        ' GetLockDetails returns a tuple whose Item1 is the lock flag; the formatted details are
        ' shown only when it is True.
        If LockManagement.GetLockDetails(CType(MyDXStatus.MyOwner, _BL_GENERICITem_BaseClass)).Item1 Then ' Or Form is in Edit Mode then

            MessageBox.Show(LockManagement.FormatLockDetails(CType(MyDXStatus.MyOwner, _BL_GENERICITem_BaseClass)), "Lock Information")

        Else
            MessageBox.Show("Not Locked", "Lock Information")
        End If
    End Sub

    Private Sub ReleaseAlllLocksToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReleaseAlllLocksToolStripMenuItem.Click
        LockManagement.ForceUnlock(CType(MyDXStatus.MyOwner, _BL_GENERICITem_BaseClass))
        ' The confirmation is shown whenever ForceUnlock returns without throwing.
        MessageBox.Show("All locks were removed")
    End Sub
#End Region

#Region "Properties modification"

    ' ===============================================================
    ' Changes the Object STATUS and verify the locking
    ' ===============================================================
    Private Async Function StatusChange(NewStatus As StatusHelper.SLevels) As Task(Of Boolean)

        ' TL is the releaser for the owner's lock; the Finally block disposes it, so each path
        ' past a successful lock releases it.
        Dim TL As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        Dim tLockAttempClaimed As Boolean = LockManagement.LockObject(MyDXStatus.MyOwner, TL, TaskContext.GetCurrentTaskId())

        ' When the lock is not claimed, nothing changes and False is returned; the menu handlers
        ' ignore the result.
        If tLockAttempClaimed = False Then
            MessageBox.Show("Unable to lock object at this time", "Unable to lock object")
            Return False
        End If

        Try
            Select Case NewStatus
                ' Missing and Initial both do a full Initialize reset, InitialWithData resets only
                ' the status, and any other level is stored in STATUSOVERRIDE.
                Case StatusHelper.SLevels.Missing, StatusHelper.SLevels.Initial, StatusHelper.SLevels.InitialWithData
                    Select Case NewStatus
                        Case StatusHelper.SLevels.Missing
                            Await MyDXStatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
                        Case StatusHelper.SLevels.Initial
                            Await MyDXStatus.Reset(_BL_GenericItem_Interface.DXResetOptions.Initialize)
                        Case StatusHelper.SLevels.InitialWithData
                            Await MyDXStatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
                    End Select
                Case Else
                    MyDXStatus.STATUSOVERRIDE = NewStatus
            End Select
        Catch ex As Exception
            ' Handle the exception
            Dim Err As Exception = ex
            ' Failures are logged silently as an xAbort technical message rather than shown, and
            ' the function still refreshes and returns True.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Internal Error", Err.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            TL.Dispose()
        End Try

        ' The list is refreshed only after the lock is released, so it shows the messages produced
        ' by the reset.
        RefreshScreen()
        Return True
    End Function

    ' ===============================================================
    ' NO OVERRIDE
    ' ===============================================================
    Private Async Sub NoOverrideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NoOverrideToolStripMenuItem.Click
        ' No override maps to Missing, which is a full Initialize reset.
        Await StatusChange(StatusHelper.SLevels.Missing)
    End Sub

    ' ===============================================================
    ' READY
    ' ===============================================================
    Private Async Sub ReadyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReadyToolStripMenuItem.Click
        Await StatusChange(StatusHelper.SLevels.Initial)
    End Sub

    ' ===============================================================
    ' EXECUTED
    ' ===============================================================
    Private Async Sub ExecutedOkToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExecutedOkToolStripMenuItem.Click
        Await StatusChange(StatusHelper.SLevels.ExecutedOk)
    End Sub

    ' ===============================================================
    ' RECONCILED
    ' ===============================================================
    Private Async Sub ReconciledSuccessfullyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReconciledSuccessfullyToolStripMenuItem.Click
        Await StatusChange(StatusHelper.SLevels.ExecutedOk)
    End Sub

    ' ===============================================================
    ' ERRORS
    ' ===============================================================
    Private Async Sub ErrorsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ErrorsToolStripMenuItem.Click
        Await StatusChange(StatusHelper.SLevels.Errors)
    End Sub

    ' ===============================================================
    ' CHECK FOR ERRORS
    ' ===============================================================
    Private Async Sub MessagesOnlyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MessagesOnlyToolStripMenuItem.Click
        ' Analyze runs first, then the owner's Check(False) decides which message box appears.
        MyDXStatus.Analyze()

        Dim tb As _BLT_Table_BaseClass = Nothing
        If TypeOf (MyDXStatus.MyOwner) Is _BLT_Table_BaseClass Then
            tb = CType(MyDXStatus.MyOwner, _BLT_Table_BaseClass)
        End If

        If Not Await MyDXStatus.MyOwner.Check(False) Then
            MessageBox.Show($"The DX Object has errors that need to be resolved. Check Error Logs!")
        Else
            MessageBox.Show($"The DX Object has no errors. {MyDXStatus._LastStatusText.ToString()}")
        End If
        ' The list is refreshed last so it shows messages that Analyze and Check added.
        RefreshScreen()
    End Sub

    ' ===============================================================
    ' CLEAR ALL
    ' ===============================================================
    Private Async Sub AllStatusFieldsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AllStatusFieldsToolStripMenuItem.Click
        ' Clear all maps to InitialWithData, which resets the status only.
        Await StatusChange(StatusHelper.SLevels.InitialWithData)
    End Sub

    Private Async Sub ResetCompletelyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetCompletelyToolStripMenuItem1.Click
        ' A complete reset maps to Initial, the same full Initialize reset as Ready.
        Await StatusChange(StatusHelper.SLevels.Initial)
    End Sub

    Private Async Sub RemoveFromDatabaseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveFromDatabaseToolStripMenuItem.Click
        ' This maps to Missing, the same Initialize reset as No override.
        Await StatusChange(StatusHelper.SLevels.Missing)

    End Sub
#End Region

End Class
