''' <summary>
''' Lets a property grid edit a value through a modal dialog instead of inline text, and reports the
''' modal style only when the context has an instance. When context, instance and provider are all
''' present, a collection value opens the list dialog for its single generic element type just to
''' show it. Any other value opens a chooser for the property's declared type with the current
''' object preselected. If the chooser returns nothing, the current object is kept, and the result
''' then passes through the base editor.
''' </summary>
Public Class BL_PropertyGridCollectionsEditor
    Inherits System.Drawing.Design.UITypeEditor


    Private oldValue As _BL_GenericItem_Interface
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then

            If TypeOf value Is ICollection Then
                V_DXCollections.ShowMe(DirectCast(context.Instance, _BL_GenericItem_Interface).MyScript, value.GetType.GetGenericArguments().Single, V_DXCollections.EnumMaintenanceMode.Connections, Nothing, "List of DX Objects", Nothing)
            Else
                oldValue = DirectCast(value, _BL_GENERICITem_BaseClass)
                value = V_DXCollections.ShowMe(DirectCast(context.Instance, _BL_GenericItem_Interface).MyScript, context.PropertyDescriptor.PropertyType, V_DXCollections.EnumMaintenanceMode.Connections, oldValue, "Choose a DX Object", Nothing)
            End If
            If value Is Nothing Then value = oldValue

        End If

        Return (MyBase.EditValue(context, provider, value))

    End Function

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If Not IsNothing(context) AndAlso Not IsNothing(context.Instance) Then
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        Else
            Return (MyBase.GetEditStyle(context))
        End If
    End Function
End Class
