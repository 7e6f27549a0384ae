' Shows a property grid drop-down ListBox through the editor service. No items are added before it
' is shown, so SelectedItem stays Nothing and EditValue hands back the incoming value.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

#If CONFIG = "Design" Then
Public Class DropdownRoles
    Inherits UITypeEditor
    ''' <summary>
    ''' Set in EditValue and read by the handler to close the drop-down.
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
        ' Blocks until the drop-down is closed.
        _editorService.DropDownControl(lb)

        If lb.SelectedItem Is Nothing Then
            Return value
        Else
            Return lb.SelectedItem
        End If
    End Function
    ''' <summary>
    ''' Any selection change closes the drop-down.
    ''' </summary>
    Private Sub OnListBoxSelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Close the drop-down
        _editorService.CloseDropDown()
    End Sub
End Class
#End If
