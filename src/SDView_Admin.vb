''' <summary>
''' Class which encapsulates the concept of an Admin
''' </summary>
Public Class SDView_Admin
    Inherits SDView_Customer
    ''' <summary>
    ''' An administrator is a customer view with Admin on by default.
    ''' </summary>
    Public Overrides Property Admin As Boolean = True
End Class
