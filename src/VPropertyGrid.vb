' Shows any object in a modal property grid dialog and reports whether the user changed it. Every
' EditMe overload routes through CommonDisplayEdit. For an editable connection it first takes a
' lock, and falls back to read-only when the lock is refused. It then snapshots the object as
' JSON, shows the form and compares a second snapshot. When a change is reported, the overloads
' stamp a modification time on their own object type, while the form shares the caller's status
' object for its status strip.
Imports System.Text.Json.Serialization

Public Class VPropertyGrid

    ''' <summary>
    ''' Kept out of JSON and designer serialization; CommonDisplayEdit sets it before ShowDialog
    ''' because the Load handler reads it.
    ''' </summary>
    <JsonIgnore, System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property DXStatus As C_DXSTATUS_BaseClass

    Public Shared Function CommonDisplayEdit(ByVal GenericObject As Object, Title As String, DXStatus As C_DXSTATUS_BaseClass, editable As Boolean) As Boolean
        Dim OriginalSerialization As String = Nothing
        Dim NewSerialization As String = Nothing
        Dim AcquiredLock As Boolean
        Dim Releaser As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing


        'check if we have to get a lock, but only if the user want to edit and the driver want to edit an connection
        If editable AndAlso TypeOf (GenericObject) Is _BLC_Connection_BaseClass Then
            ' The lock is keyed to the current task id; when it is refused the dialog still opens,
            ' but disabled and with a title suffix.
            AcquiredLock = LockManagement.LockObject(DirectCast(GenericObject, _BL_GENERICITem_BaseClass), Releaser, TaskContext.GetCurrentTaskId)
            If AcquiredLock = False Then
                editable = False
                Title &= " (Object is Locked)"
            End If
        End If


        Try
            ' Snapshots are taken only when editable, so a read-only view always returns False.
            If editable Then OriginalSerialization = DXJSON.MSerialize(GenericObject)
            Using txForm As New VPropertyGrid
                txForm.PropertyGridDX.Enabled = editable
                txForm.Text = Title

                txForm.PropertyGridDX.SelectedObject = GenericObject
                txForm.DXStatus = DXStatus
                ' The grid edits GenericObject in place while the form is open; nothing is copied
                ' back afterwards.
                txForm.ShowDialog()

            End Using
            If editable Then NewSerialization = DXJSON.MSerialize(GenericObject)
            ' A change means the serialized JSON text differs, so only properties the serializer
            ' writes count; for example, a change to a JsonIgnore property returns False.
            If editable AndAlso OriginalSerialization <> NewSerialization Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure is reported through the passed status object and treated as no change.
            DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        Finally
            ' Because editable was cleared when the lock was refused, this releases only a lock
            ' that was actually acquired.
            If editable AndAlso TypeOf (GenericObject) Is _BLC_Connection_BaseClass Then Releaser.Dispose()
        End Try

    End Function

    Public Shared Function EditMe(ByVal DXObject As _BL_GENERICITem_BaseClass) As Boolean
        ' The UTC change stamp is written only when a difference was detected.
        If CommonDisplayEdit(DXObject, DXObject.ObjectName, DXObject.DXstatus, True) Then
            DXObject.ConfigLastChanged = Now.ToUniversalTime
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function EditMe(ByVal Worker As CScriptWorker) As Boolean
        Return CommonDisplayEdit(Worker, "DX Application", Worker.DXStatus, True)
    End Function

    Public Shared Function EditMe(ByVal SendObject As _BLS_SENDObject_BaseClass, editable As Boolean) As Boolean
        ' Messages go to the status of the send object's step.
        If CommonDisplayEdit(SendObject, "DX Send", SendObject.MySendStep.DXstatus, editable) Then
            SendObject.ConfigLastChanged = Now.ToUniversalTime
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function EditMe(ByVal SSOBj As _SSObject, editable As Boolean) As Boolean
        ' Stamps both the UTC time and the current user name on a change.
        If CommonDisplayEdit(SSOBj, $"Properties of {SSOBj}", DX.ScriptWorker.DXStatus, editable) Then
            SSOBj.LastModifiedAt = Now.ToUniversalTime
            SSOBj.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Async because the parent object may have to be fetched; a changed object with no parent key
    ''' still returns False.
    ''' </summary>
    Public Shared Async Function EditMe(ByVal ISDOBj As ISDGenericObject, editable As Boolean) As Task(Of Boolean)

        If CommonDisplayEdit(ISDOBj, $"Properties of {ISDOBj}", DX.ScriptWorker.DXStatus, editable) Then
            Dim SSKey = ISDOBj.ParentSSObjectKey
            If SSKey Is Nothing Then Return False


            ' The parent may come from the local store or the cloud, and that object receives the
            ' modification stamp.
            Dim SSObj = Await SSKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
            SSObj.LastModifiedAt = Now.ToUniversalTime
            SSObj.LastModifiedBy = SSAPI.CurrentCognitoUser.Username

            Return True
        Else
            Return False
        End If

    End Function


    Public Shared Function EditMe(ByVal Other As Object, editable As Boolean) As Boolean
        Return CommonDisplayEdit(Other, "Properties", DX.ScriptWorker.DXStatus, editable)
    End Function

    Private Sub V_PropertyGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Binds the shared status object to this form's strip; the Closed handler unbinds it.
        DXStatus.UpdateControl(StatusStrip1)
    End Sub

    Private Sub PropertyGridDX_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PropertyGridDX.PropertyValueChanged
        ' Comparing serialized forms keeps a re-entry of an equal value from touching the owner's
        ' change time.
        If DXJSON.MSerialize(e.OldValue) <> DXJSON.MSerialize(e.ChangedItem.Value) Then
            If DXStatus.MyOwner IsNot Nothing Then DXStatus.MyOwner.ConfigLastChanged = Now.ToUniversalTime
        End If

    End Sub

    Private Sub V_PropertyGrid_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        DXStatus.RemoveControl(StatusStrip1)
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        If DXStatus Is Nothing OrElse DXStatus.MyOwner Is Nothing Then Exit Sub
        ' Only non-worker owners can be cast to the item base class that the status view expects.
        If TypeOf DXStatus.MyOwner Is CScriptWorker Then Exit Sub

        V_STATUS.ShowMe(DirectCast(DXStatus.MyOwner, _BL_GENERICITem_BaseClass))
    End Sub

    Private Sub PropertyGridDX_Enter(sender As Object, e As EventArgs) Handles PropertyGridDX.Enter
        ' Looks only at the form's direct child controls.
        For Each crtl In MyBase.Controls
            If TypeOf crtl Is ComboBox Then
                DirectCast(crtl, ComboBox).AutoCompleteMode = AutoCompleteMode.SuggestAppend
            End If
        Next
    End Sub

    Private Sub PropertyGridDX_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PropertyGridDX.MouseDoubleClick
        ' Double-clicking a connection value opens a nested dialog through the editable overload,
        ' which takes that connection's lock.
        If TypeOf (PropertyGridDX.SelectedGridItem.Value) Is _BLC_Connection_BaseClass Then
            EditMe(DirectCast(PropertyGridDX.SelectedGridItem.Value, _BL_GENERICITem_BaseClass))
        End If
    End Sub

    Private Sub V_PropertyGrid_MouseClick(sender As Object, e As MouseEventArgs) Handles PropertyGridDX.MouseClick
        If e.Button = MouseButtons.Right Then
        End If

    End Sub
End Class
