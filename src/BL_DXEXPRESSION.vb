''' <summary>
''' Holds one customized expression entry (menu name, item, function text and two help texts), all
''' filled once by the constructor.
''' </summary>
Public Class BL_DXEXPRESSION

    'customized expressions saved in the table DXEXPRESSION

    Public Property MENUNAME As String
    Public Property ITEM As String
    Public Property Func As String
    Public Property FHelp As String
    Public Property AdvancedHelp As String


    ''' <summary>
    ''' Only the menu name is required, and any omitted argument leaves its property as an empty
    ''' string rather than Nothing.
    ''' </summary>
    Public Sub New(MenuN As String, Optional SubMenuN As String = "", Optional sqlF As String = "", Optional help As String = "", Optional advhelp As String = "")
        MENUNAME = MenuN
        ITEM = SubMenuN
        Func = sqlF
        FHelp = help
        AdvancedHelp = advhelp
    End Sub
End Class
