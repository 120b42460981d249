Imports POSMySQL.POSControl

''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Material): lists the materials whose code or name
''' matches the typed text; choosing one reopens the request page with selMaterial=1&amp;MaterialCode=.
''' </summary>
Public Class Inventory_SearchMaterials
    Inherits System.Web.UI.Page
    Protected WithEvents txtSearch As TextBox
    Protected WithEvents btnSearch As Button
    Protected WithEvents lbResult As Label
    Private objDB As New CDBUtil
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated = False Then
            Response.Redirect("../logout.aspx")
        End If
        Dim pms_url As String = "&LangID=" & Q("LangID") & "&StaffID=" & Q("StaffID") & "&StaffRoleID=" & Q("StaffRoleID") & "&InvenID=" & Q("InvenID")
        Dim baseUrl As String = "PurcahseRequest.aspx?Action=" & Q("Action") & "&DocumentID=" & Q("DocumentID") & "&DocumentShopID=" & Q("DocumentShopID") & "&selMaterial=1&MaterialCode="
        objCnn = objDB.EstablishConnection()
        ' The posted text is loaded into txtSearch before Load, so the button only needs to post back.
        Dim tbMaterial As DataTable = objDB.List("SELECT m.MaterialCode, m.MaterialName, mu.UnitLargeName " &
            "FROM materials m LEFT JOIN materialunit mu ON mu.MaterialID=m.MaterialID AND mu.IsDefault=1 " &
            "WHERE m.MaterialCode LIKE @p0 OR m.MaterialName LIKE @p0 ORDER BY m.MaterialCode", objCnn,
            "%" & txtSearch.Text.Trim() & "%")

        Dim strTBody As New System.Text.StringBuilder
        strTBody.Append("<table border=""1"" cellpadding=""3"" cellspacing=""0"" width=""100%"">")
        strTBody.Append("<tr><th>Code</th><th>Name</th><th>Unit</th></tr>")
        For Each row As DataRow In tbMaterial.Rows
            Dim url As String = baseUrl & HttpUtility.UrlEncode(CStr(row("MaterialCode"))) & pms_url
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("MaterialCode"))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(CStr(row("MaterialName"))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("UnitLargeName")), "", CStr(row("UnitLargeName")))) & "</td>")
            strTBody.Append("</tr>")
        Next
        If tbMaterial.Rows.Count = 0 Then
            strTBody.Append("<tr><td colspan=""3"" style=""text-align:center;"">No Data</td></tr>")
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
