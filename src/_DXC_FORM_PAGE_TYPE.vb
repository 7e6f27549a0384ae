''' <summary>
''' The form page a browser session belongs to (IBrowserCreator, IBrowserInterfaceHost).
''' </summary>
Public Class _DXC_FORM_PAGE_TYPE
End Class
