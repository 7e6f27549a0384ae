' Supplies a modal property-grid editor that opens a NiceTextEditorForm over the property's text
' and hands back the form's EditedText as the new value; it is MustInherit, so it is only used
' through derived editors.
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Drawing.Design

Public MustInherit Class NiceTextEditor
    Inherits UITypeEditor

    Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function


    Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        ' Without an IWindowsFormsEditorService no dialog is shown and the incoming value is
        ' returned unchanged.
        Dim editorService As IWindowsFormsEditorService = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        Dim mydxO As _BL_GENERICITem_BaseClass = Nothing
        If Not editorService Is Nothing Then

            ' The edited object reaches the form only when the grid's instance is a generic item;
            ' otherwise Nothing is passed and the form leaves out its item-specific menus.
            If TypeOf context.Instance Is _BL_GenericItem_Interface Then mydxO = DirectCast(context.Instance, _BL_GENERICITem_BaseClass)

            If value Is Nothing Then value = ""

            Using displayForm As New NiceTextEditorForm(DXC.NZ(value.ToString, ""), "Script", False, mydxO, Me)
                editorService.ShowDialog(displayForm)
                value = displayForm.EditedText
            End Using

        End If
        Return value
    End Function 'EditValue

End Class
