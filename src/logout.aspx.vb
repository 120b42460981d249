Imports System.Web.Security

''' <summary>
''' Stands in for the application's sign-in. GET signs out and shows the form; a valid staff code and
''' password sign the staff member in and open the purchase-request page with that staff's row.
''' </summary>
Partial Public Class Logout
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As HtmlForm
    Protected WithEvents txtStaffCode As TextBox
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents btnSignIn As Button
    Protected WithEvents lbMessage As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            FormsAuthentication.SignOut()
        End If
    End Sub

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSignIn.Click
        Dim db As New POSMySQL.POSControl.CDBUtil
        Dim staff As DataTable
        Dim password As String = FormsAuthentication.HashPasswordForStoringInConfigFile(txtPassword.Text, "SHA1")
        Using cnn As MySql.Data.MySqlClient.MySqlConnection = db.EstablishConnection()
            staff = db.List("SELECT StaffID, StaffRoleID, LangID, InventoryID FROM staffs WHERE StaffCode=@p0 AND StaffPassword=@p1", cnn, txtStaffCode.Text, password)
        End Using
        If staff.Rows.Count = 0 Then
            lbMessage.Text = "Wrong staff code or password."
            Exit Sub
        End If
        Dim row As DataRow = staff.Rows(0)
        FormsAuthentication.SetAuthCookie(txtStaffCode.Text, False)
        Response.Redirect("Inventory/PurcahseRequest.aspx?LangID=" & row("LangID") & "&StaffID=" & row("StaffID") & "&StaffRoleID=" & row("StaffRoleID") & "&InvenID=" & row("InventoryID"))
    End Sub
End Class
