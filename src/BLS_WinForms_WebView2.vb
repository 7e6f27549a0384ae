''' <summary>
''' The WinForms WebView2 control a browser session drives (IBrowserInterface, _DXCBrowser).
''' </summary>
Public Class BLS_WinForms_WebView2
    Inherits Microsoft.Web.WebView2.WinForms.WebView2
End Class
