' Offers a property grid drop-down of IANA time zone names from TimeZoneConverter, narrowed to
' names containing the current value. The constructor loads the full name list. EditValue filters
' that list, preselects an exact match and shows it through the editor service. The selection
' handler closes the drop-down, and the chosen name is returned.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design


#If CONFIG = "Design" Then
Friend Class DropDownTimeZones
    Inherits UITypeEditor
    ''' <summary>
    ''' Loaded with every known IANA name in the constructor; the property lets the list be replaced
    ''' before editing.
    ''' </summary>
    Dim _tzcollection As List(Of String)
    Public Property tzcollection() As List(Of String)
        Get
            Return _tzcollection
        End Get
        Set(ByVal Value As List(Of String))
            _tzcollection = Value
        End Set
    End Property
    Dim _editorService As IWindowsFormsEditorService

    Public Sub New()
        tzcollection = TimeZoneConverter.TZConvert.KnownIanaTimeZoneNames.ToList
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
        ' Case-insensitive contains test via Like: a Nothing or blank value gives "*", keeping
        ' every name, while "paris" gives "*PARIS*", keeping "Europe/Paris" but not
        ' "Europe/London".
        For Each st In tzcollection.Where(Function(x) x.ToUpper Like If(DXC.NZ(value, "").Trim = "", "*", "*" & value.ToString & "*").ToString.ToUpper)
            Dim res = lb.Items.Add(st)
            If Not value Is Nothing Then
                ' Only a full case-insensitive match is preselected, not a partial one.
                If st.ToUpper = CStr(value).ToUpper Then lb.SelectedIndex = res
            End If
        Next


        _editorService.DropDownControl(lb)

        If lb.SelectedItem Is Nothing Then
            Return value
        Else
            ' The picked entry is the zone name string itself.
            Return lb.SelectedItem
        End If
    End Function
    Private Sub OnListBoxSelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Close the drop-down
        _editorService.CloseDropDown()
    End Sub

End Class
#End If
