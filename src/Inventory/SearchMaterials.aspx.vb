''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Material): lists the materials whose code or name
''' matches the typed text; choosing one reopens the request page with selMaterial=1&amp;MaterialCode=.
''' </summary>
Public Class Inventory_SearchMaterials
    Inherits Inventory_PickListPage
    Protected WithEvents txtSearch As TextBox
    Protected WithEvents btnSearch As Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim baseUrl As String = "PurcahseRequest.aspx?Action=" & Q("Action") & "&DocumentID=" & Q("DocumentID") & "&DocumentShopID=" & Q("DocumentShopID") & "&selMaterial=1&MaterialCode="
        ' The posted text is loaded into txtSearch before Load, so the button only needs to post back.
        Dim tbMaterial As DataTable = objDB.List("SELECT m.MaterialCode, m.MaterialName, mu.UnitLargeName " &
            "FROM materials m LEFT JOIN materialunit mu ON mu.MaterialID=m.MaterialID AND mu.IsDefault=1 " &
            "WHERE m.MaterialCode LIKE @p0 OR m.MaterialName LIKE @p0 ORDER BY m.MaterialCode", DocumentConnection(),
            "%" & txtSearch.Text.Trim() & "%")

        Dim strTBody As New System.Text.StringBuilder
        For Each row As DataRow In tbMaterial.Rows
            Dim url As String = baseUrl & HttpUtility.UrlEncode(CStr(row("MaterialCode"))) & pms_url
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("MaterialCode"))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(CStr(row("MaterialName"))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("UnitLargeName")), "", CStr(row("UnitLargeName")))) & "</td>")
            strTBody.Append("</tr>")
        Next
        ShowRows(strTBody, "<th>Code</th><th>Name</th><th>Unit</th>", 3)
    End Sub
End Class
