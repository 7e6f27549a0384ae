' Offers a property grid drop-down holding a fixed list of schedule expressions (rate, cron and at
' forms), each paired with a readable label. The constructor builds the list once per editor
' instance. Each EditValue call fills a new ListBox from that list and shows it through the editor
' service. The selection handler closes the drop-down. The chosen entry's ComboObject string is
' returned, or the incoming value if nothing was picked.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design


#If CONFIG = "Design" Then
Friend Class DropDownRateCron
    Inherits UITypeEditor

    ''' <summary>
    ''' Two entries carry an empty ComboObject, so picking "No Schedule" or the closing hint line
    ''' sets the property to an empty string.
    ''' </summary>
    Private Examples As List(Of CBI)
    Public Sub New()
        Examples = New List(Of CBI)
        Examples.Add(New CBI With {.ComboObject = "", .ComboName = "No Schedule"})
        Examples.Add(New CBI With {.ComboObject = "rate(1 day)", .ComboName = "Every Day"})
        Examples.Add(New CBI With {.ComboObject = "rate(15 minutes)", .ComboName = "Every 15 minutes"})
        Examples.Add(New CBI With {.ComboObject = "cron(5 2 1 * ? *)", .ComboName = "2:05am UTC 1st of every month, all weekdays, every year"})
        Examples.Add(New CBI With {.ComboObject = "cron(15 10 ? * 6L 2022-2023)", .ComboName = "10:15am UTC on the last Friday of each month during the years 2022 to 2023"})
        Examples.Add(New CBI With {.ComboObject = "at(2030-01-01T14:11:22)", .ComboName = "Run it once at this date and time (UTC)"})
        Examples.Add(New CBI With {.ComboObject = "", .ComboName = "<check event bridge scheduling on the AWS website for additional examples>"})
    End Sub
    ''' <summary>
    ''' Kept as a field so the event handler, which gets no provider, can close the drop-down opened
    ''' by EditValue.
    ''' </summary>
    Dim _editorService As IWindowsFormsEditorService

    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function
    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        _editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        Dim lb As New ListBox
        lb.SelectionMode = SelectionMode.One
        AddHandler lb.SelectedValueChanged, AddressOf OnListBoxSelectedValueChanged
        lb.DisplayMember = "Name"
        For Each itm In Examples
            Dim res = lb.Items.Add(itm)
        Next


        ' DropDownControl blocks until the drop-down closes, so SelectedItem is read only after
        ' the user picks or dismisses.
        _editorService.DropDownControl(lb)

        ' Dismissing without a pick leaves SelectedItem as Nothing and keeps the old value.
        If lb.SelectedItem Is Nothing Then
            Return value
        Else
            Return CType(lb.SelectedItem, CBI).ComboObject
        End If
    End Function
    ''' <summary>
    ''' Any selection change ends the edit, so a single click commits.
    ''' </summary>
    Private Sub OnListBoxSelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Close the drop-down
        _editorService.CloseDropDown()
    End Sub

End Class
#End If
