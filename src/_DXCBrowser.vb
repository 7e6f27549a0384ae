Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Win32
Public Class _DXCBrowser
    Inherits Control
    'Allows to generate multiple Browser sessions
    Implements IDisposable

    Public Property MySeleniumControl As BLS_WinForms_WebView2

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths


#Region "Design time compatible new() constructor for dynamic property addition"

    ''' <summary>
    ''' A parameterless constructor is kept so the designer can create the control and add
    ''' properties dynamically.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub


#End Region

    ''' <summary>
    ''' Only forwards to the base Control. Nothing else is released here.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class
