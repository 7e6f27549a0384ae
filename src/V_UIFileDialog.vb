' Property-grid editor that sets a string file-path property through an open-file dialog. The
' stored value goes through BLC_Folder.FinalFilePath to seed the dialog. The chosen file goes
' through BLC_Folder.GetRelativeFilePath before it is stored. Cancelling keeps the original text.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Public Class V_UIFileDialog
    Inherits UITypeEditor

    Private oldvalue As String

    ''' <summary>
    ''' Função para alterar o valor do parametro
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then
            Dim tmpv As String = CStr(value)
            Dim FoundCompleteFilePath As String
            ' The edited object must be a _BL_GENERICITem_BaseClass, otherwise CType throws. Its
            ' ObjectName becomes the dialog title.
            Dim a_Class As _BL_GENERICITem_BaseClass = CType(context.Instance, _BL_GENERICITem_BaseClass)
            FoundCompleteFilePath = BLC_Folder.FinalFilePath(tmpv)
            Dim halfDone As String = V_File_Utility.OpenFileName(a_Class.ObjectName, "All Files (*.*)|*.*", FoundCompleteFilePath)

            If halfDone = "" Then
                value = tmpv
            Else
                value = BLC_Folder.GetRelativeFilePath(halfDone)
            End If

        End If
        ' The base editor returns value unchanged, so the result is the converted path or the
        ' original text.
        Return MyBase.EditValue(context, provider, value)
    End Function

    ''' <summary>
    ''' Função para abrir o browser
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Modal style, which shows the ellipsis button, applies only while a concrete instance is
        ' being edited.
        If Not IsNothing(context) AndAlso Not IsNothing(context.Instance) Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function
End Class
