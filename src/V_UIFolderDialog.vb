' Property-grid editor that sets a folder property through LocateDirectory. For BLT_SFTP objects
' the path is passed through BLC_Folder.FinalFilePath before browsing and through
' GetRelativeFilePath afterwards. Remote SFTP locations are refused with a message. Any other
' object gets the chosen path stored as returned. In both branches cancelling restores the value
' held on entry.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Public Class V_UIFolderDialog
    Inherits UITypeEditor

    ''' <summary>
    ''' Holds the property value captured at the start of each EditValue call so it can be restored
    ''' on cancel. Each call overwrites it.
    ''' </summary>
    Private oldvalue As String

    ''' <summary>
    ''' Função para alterar o valor do parametro
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then
            oldvalue = CStr(value)

            If TypeOf (context.Instance) Is BLT_SFTP Then
                Dim a_Class As BLT_SFTP = CType(context.Instance, BLT_SFTP)

                ' A remote location shows a message and leaves the value unchanged.
                If a_Class.LocationType = BLT_SFTP.EnumLocationType.RemoteSFTPDirectory Then
                    MessageBox.Show("Remote Directory cannot be browsed yet in this version")
                    Return MyBase.EditValue(context, provider, value)
                End If

                value = V_File_Utility.LocateDirectory("Find Directory", BLC_Folder.FinalFilePath(Convert.ToString(value)))
                ' LocateDirectory returns "" on cancel, which restores the previous value.
                If CStr(value) = "" Then
                    value = oldvalue
                Else
                    value = BLC_Folder.GetRelativeFilePath(CStr(value))
                End If
            Else
                Dim halfDone As String

                ' The raw value seeds the dialog here. A Nothing value makes LocateDirectory start
                ' at the script worker's current directory.
                halfDone = V_File_Utility.LocateDirectory("Find Directory", oldvalue)
                If halfDone = "" Then
                    value = oldvalue
                Else
                    value = halfDone
                End If

            End If
        End If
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
