''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Document): lists the documents of one type,
''' newest first; choosing one reopens the request page with Action=2 on that document.
''' </summary>
Public Class Inventory_SearchDocument
    Inherits Inventory_PickListPage
    ''' <summary>
    ''' en-US keeps the slashes of dd/MM/yyyy literal on any server.
    ''' </summary>
    Private InvC As New System.Globalization.CultureInfo("en-US")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim langID As Integer = CInt(Val(Request.QueryString("LangID")))
        ' Reads from the same database the request page uses. A missing documenttypeid becomes 0,
        ' and documents with the same date are ordered by descending ID.
        Dim tbDoc As DataTable = objDB.List("SELECT d.DocumentID, d.ShopID, d.DocumentNumber, d.DocumentDate, d.DocumentStatus, v.VendorName " &
            "FROM document d LEFT JOIN vendors v ON v.VendorID=d.VendorID WHERE d.DocumentTypeID=@p0 " &
            "ORDER BY d.DocumentDate DESC, d.DocumentID DESC", DocumentConnection(), CInt(Val(Request.QueryString("documenttypeid"))))
        Dim statusList As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)

        Dim strTBody As New System.Text.StringBuilder
        For Each row As DataRow In tbDoc.Rows
            ' Both DocumentID and ShopID are sent back because a document is identified by the
            ' pair; pms_url carries the sign-in values.
            Dim url As String = "PurcahseRequest.aspx?Action=2&DocumentID=" & row("DocumentID") & "&DocumentShopID=" & row("ShopID") & pms_url
            Dim statusName As String = ""
            For Each item As ClsWebInventory.ListItem_Data In statusList
                ' The last matching status wins; an unknown code shows a blank name.
                If item.Value = CInt(row("DocumentStatus")) Then statusName = item.Text
            Next
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("DocumentNumber"))) & "</td>")
            strTBody.Append("<td>" & CDate(row("DocumentDate")).ToString("dd/MM/yyyy", InvC) & "</td>")
            ' A document without a vendor row gets NULL from the LEFT JOIN and shows an empty
            ' cell.
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("VendorName")), "", CStr(row("VendorName")))) & "</td>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(statusName) & "</td>")
            strTBody.Append("</tr>")
        Next
        ShowRows(strTBody, "<th>Document Number</th><th>Date</th><th>Vendor</th><th>Status</th>", 4)
    End Sub
End Class
