Imports POSMySQL.POSControl

''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Vendor): lists the suppliers with group, term of
''' payment and credit days; choosing one reopens the request page with that vendor selected.
''' </summary>
Public Class Inventory_SearchVendors
    Inherits System.Web.UI.Page
    Protected WithEvents lbResult As Label
    Private objDB As New CDBUtil
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated = False Then
            Response.Redirect("../logout.aspx")
        End If
        Dim pms_url As String = "&LangID=" & Q("LangID") & "&StaffID=" & Q("StaffID") & "&StaffRoleID=" & Q("StaffRoleID") & "&InvenID=" & Q("InvenID")
        Dim baseUrl As String = "PurcahseRequest.aspx?Action=" & Q("Action") & "&DocumentID=" & Q("DocumentID") & "&DocumentShopID=" & Q("DocumentShopID")
        objCnn = objDB.EstablishConnection()
        Dim tbVendor As DataTable = objDB.List("SELECT v.VendorID, v.VendorGroupID, v.VendorName, v.VendorTermOfPayment, v.VendorCreditDay, g.VendorGroupName " &
            "FROM vendors v LEFT JOIN vendorgroup g ON g.VendorGroupID=v.VendorGroupID WHERE v.VendorTypeID=@p0 " &
            "ORDER BY g.VendorGroupName, v.VendorName", objCnn, 2)

        Dim strTBody As New System.Text.StringBuilder
        strTBody.Append("<table border=""1"" cellpadding=""3"" cellspacing=""0"" width=""100%"">")
        strTBody.Append("<tr><th>Vendor Group</th><th>Vendor</th><th>Term of Payment</th><th>Credit Days</th></tr>")
        For Each row As DataRow In tbVendor.Rows
            Dim url As String = baseUrl & "&vendorGroupID=" & row("VendorGroupID") & "&vendorID=" & row("VendorID") &
                "&creditterm=" & row("VendorTermOfPayment") & "&creditday=" & row("VendorCreditDay") & pms_url
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("VendorGroupName")), "", CStr(row("VendorGroupName")))) & "</td>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("VendorName"))) & "</td>")
            strTBody.Append("<td style=""text-align:right;"">" & CInt(row("VendorTermOfPayment")) & "</td>")
            strTBody.Append("<td style=""text-align:right;"">" & CInt(row("VendorCreditDay")) & "</td>")
            strTBody.Append("</tr>")
        Next
        If tbVendor.Rows.Count = 0 Then
            strTBody.Append("<tr><td colspan=""4"" style=""text-align:center;"">No Data</td></tr>")
        End If
        strTBody.Append("</table>")
        lbResult.Text = strTBody.ToString()
    End Sub

    Function Q(ByVal name As String) As String
        Return HttpUtility.UrlEncode(Request.QueryString(name))
    End Function

    Function ChooseLink(ByVal url As String, ByVal text As String) As String
        Return "<a href=""" & HttpUtility.HtmlAttributeEncode(url) & """ onclick=""if (window.opener) { window.opener.location='" &
            HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url)) & "'; window.close(); return false; }"">" &
            HttpUtility.HtmlEncode(text) & "</a>"
    End Function

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
End Class
