''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Document): lists the documents of one type,
''' newest first; choosing one reopens the request page with Action=2 on that document.
''' </summary>
Public Class Inventory_SearchDocument
    Inherits Inventory_PickListPage
    Protected WithEvents lbResult As Label
    Private InvC As New System.Globalization.CultureInfo("en-US")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim langID As Integer = CInt(Val(Request.QueryString("LangID")))
        Dim tbDoc As DataTable = objDB.List("SELECT d.DocumentID, d.ShopID, d.DocumentNumber, d.DocumentDate, d.DocumentStatus, v.VendorName " &
            "FROM document d LEFT JOIN vendors v ON v.VendorID=d.VendorID WHERE d.DocumentTypeID=@p0 " &
            "ORDER BY d.DocumentDate DESC, d.DocumentID DESC", objCnn, CInt(Val(Request.QueryString("documenttypeid"))))
        Dim statusList As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)

        Dim strTBody As New System.Text.StringBuilder
        strTBody.Append("<table border=""1"" cellpadding=""3"" cellspacing=""0"" width=""100%"">")
        strTBody.Append("<tr><th>Document Number</th><th>Date</th><th>Vendor</th><th>Status</th></tr>")
        For Each row As DataRow In tbDoc.Rows
            Dim url As String = "PurcahseRequest.aspx?Action=2&DocumentID=" & row("DocumentID") & "&DocumentShopID=" & row("ShopID") & pms_url
            Dim statusName As String = ""
            For Each item As ClsWebInventory.ListItem_Data In statusList
                If item.Value = CInt(row("DocumentStatus")) Then statusName = item.Text
            Next
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("DocumentNumber"))) & "</td>")
            strTBody.Append("<td>" & CDate(row("DocumentDate")).ToString("dd/MM/yyyy", InvC) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("VendorName")), "", CStr(row("VendorName")))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(statusName) & "</td>")
            strTBody.Append("</tr>")
        Next
        If tbDoc.Rows.Count = 0 Then
            strTBody.Append("<tr><td colspan=""4"" style=""text-align:center;"">No Data</td></tr>")
        End If
        strTBody.Append("</table>")
        lbResult.Text = strTBody.ToString()
    End Sub
End Class
