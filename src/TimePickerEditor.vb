' Offers a property grid drop-down date/time picker showing "yyyy-MM-dd HH:mm:ss". The picker is
' built once in the constructor and reused. EditValue loads the current value into it, shows it
' and returns whatever it holds when closed.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design


#If CONFIG = "Design" Then
Friend Class TimePickerEditor
    Inherits UITypeEditor
    ''' <summary>
    ''' Reused across edits, so with a Nothing value it still shows the previously edited date.
    ''' </summary>
    Private picker As DateTimePicker
    Private editorService As IWindowsFormsEditorService

    Public Sub New()
        MyBase.New()
        picker = New DateTimePicker()
        picker.Format = DateTimePickerFormat.Custom
        picker.CustomFormat = "yyyy-MM-dd HH:mm:ss"
    End Sub

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        If provider IsNot Nothing Then
            editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        End If

        ' With no provider, editorService keeps any service from an earlier call; if none was ever
        ' set, value is returned untouched.
        If editorService IsNot Nothing Then
            If value IsNot Nothing Then
                ' CDate throws InvalidCastException on a value that cannot convert to a date.
                picker.Value = CDate(value)
            End If

            editorService.DropDownControl(picker)
            ' Taken even when the user just dismisses, so a Nothing value becomes the picker's
            ' current date.
            value = picker.Value
        End If

        Return value
    End Function

End Class
#End If
