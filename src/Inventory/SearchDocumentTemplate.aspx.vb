''' <summary>
''' Window opened by PurcahseRequest.aspx (Create Document from Template): lists the templates of one
''' document type; choosing one reopens the request page with Action=5 on that template.
''' </summary>
Public Class Inventory_SearchDocumentTemplate
    Inherits Inventory_PickListPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim tbTemplate As DataTable = objDB.List("SELECT t.TemplateID, t.ShopID, t.TemplateName, COUNT(td.MaterialID) AS LineCount " &
            "FROM documenttemplate t LEFT JOIN documenttemplatedetail td ON td.TemplateID=t.TemplateID AND td.ShopID=t.ShopID " &
            "WHERE t.DocumentTypeID=@p0 GROUP BY t.TemplateID, t.ShopID, t.TemplateName ORDER BY t.TemplateName", DocumentConnection(),
            CInt(Val(Request.QueryString("documenttypeid"))))

        Dim strTBody As New System.Text.StringBuilder
        For Each row As DataRow In tbTemplate.Rows
            Dim url As String = "PurcahseRequest.aspx?Action=5&DocumentID=" & row("TemplateID") & "&DocumentShopID=" & row("ShopID") & pms_url
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("TemplateName"))) & "</td>")
            strTBody.Append("<td style=""text-align:right;"">" & CInt(row("LineCount")) & "</td>")
            strTBody.Append("</tr>")
        Next
        ShowRows(strTBody, "<th>Template</th><th>Lines</th>", 2)
    End Sub
End Class
