' Offers a property grid drop-down for an SDAuthorization instance. Which list of strings it shows
' depends on the property being edited, and each list comes from a shared member of
' SDAuthorization. EditValue fills and preselects the list, then shows it through the editor
' service. Either handler closes the drop-down, and the picked string or the unchanged value is
' returned.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

#If CONFIG = "Design" Then
Public Class DropdownAllowedAuthorizations
    Inherits UITypeEditor
    ''' <summary>
    ''' Stored per call so the shared close handler can reach the service that opened the drop-down.
    ''' </summary>
    Dim _editorService As IWindowsFormsEditorService

    Public Sub New()
    End Sub
    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function
    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        _editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        Dim lb As New ListBox
        lb.SelectionMode = SelectionMode.One
        AddHandler lb.SelectedValueChanged, AddressOf OnListBoxSelectedValueChanged
        lb.DisplayMember = "Name"
        ' Click also closes the drop-down. Clicking the already preselected item raises no
        ' selection change, so without this it would not end the edit.
        AddHandler lb.Click, AddressOf OnListBoxSelectedValueChanged
        Dim sdo As SDAuthorization
        sdo = CType(context.Instance, SDAuthorization)
        ' Any property name other than these three leaves the list empty, so nothing can be picked
        ' and the old value comes back.
        Select Case context.PropertyDescriptor.Name
            Case "AllowedObjectType"
                Dim items = SDAuthorization.DropDownAllowedObjectTypes
                For Each st As String In items
                    Dim res = lb.Items.Add(st)
                    ' String.Equals(Object) matches only another string with identical case; a
                    ' Nothing or differently cased value preselects nothing.
                    If st.Equals(value) Then lb.SelectedIndex = res
                Next
            Case "AllowedOwnerShip"
                Dim items = SDAuthorization.DropdownAllowedOwnerships
                For Each st As String In items
                    Dim res = lb.Items.Add(st)
                    If st.Equals(value) Then lb.SelectedIndex = res
                Next
            Case "AllowedActions"
                Dim items = SDAuthorization.DropdownAllowedActions
                For Each st As String In items
                    Dim res = lb.Items.Add(st)
                    If st.Equals(value) Then lb.SelectedIndex = res
                Next

        End Select
        ' Blocks until a handler or the user closes the drop-down.
        _editorService.DropDownControl(lb)

        If lb.SelectedItem Is Nothing Then
            Return value
        Else
            Return lb.SelectedItem
        End If
    End Function
    ''' <summary>
    ''' Serves both SelectedValueChanged and Click.
    ''' </summary>
    Private Sub OnListBoxSelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Close the drop-down
        _editorService.CloseDropDown()
    End Sub
End Class
#End If
