''' <summary>Footer line of the inventory pages.</summary>
Partial Public Class UserControl_Footer
    Inherits System.Web.UI.UserControl
End Class
