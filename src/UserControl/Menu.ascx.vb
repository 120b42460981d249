''' <summary>Menu bar of the inventory pages: the page title and the sign-out link.</summary>
Partial Public Class UserControl_Menu
    Inherits System.Web.UI.UserControl
End Class
