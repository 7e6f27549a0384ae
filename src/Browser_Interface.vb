' Declares the contracts between WebView2 browser parts: a creator exposes the browser control,
' load state, title and zoom, loads a URL given as Uri or string, and raises an event carrying a
' _DXCBrowser; a host owns a creator; a third interface exposes the browser and mode flags.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Interface IBrowserCreator
    ReadOnly Property MyPage As _DXC_FORM_PAGE_TYPE
    ReadOnly Property ControlType As Type
    ReadOnly Property Browser As WebView2
    ReadOnly Property BrowserLoaded As Boolean
    Sub LoadUrl(Url As Uri)
    Sub LoadUrl(Url As String)
    Property MyTitle As String
    Event SeleniumControlCreated(ByVal sender As Object, ByVal e As BrowserInterface_eventargs)
    ReadOnly Property WebBrowser As WebView2
    Sub MySetZoomFactor(ByVal Zoom As Double)
End Interface
Public Interface IBrowserInterfaceHost
    ReadOnly Property MyPage As _DXC_FORM_PAGE_TYPE
    Property BrowserCreator As IBrowserCreator
    ReadOnly Property MyHostControl As Control
    ''' <summary>
    ''' Has the standard event-handler signature, so it can be attached to a control's resize event.
    ''' </summary>
    Sub Browser_HostControl_UserResized(sender As Object, e As EventArgs)
End Interface
Public Interface IBrowserInterface
    Property Browser As WebView2
    Property MySeleniumControl As BLS_WinForms_WebView2
    ReadOnly Property MySeleniumHostControl As Control
    ReadOnly Property InUserMode As Boolean
    ReadOnly Property InDesignMode As Boolean
    ReadOnly Property InDXMode As Boolean
End Interface

Public Class BrowserInterface_eventargs
    Inherits EventArgs

    Property DXC As _DXCBrowser
End Class
