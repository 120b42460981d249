''' <summary>
''' Window opened by PurcahseRequest.aspx (Search Vendor): lists the suppliers with group, term of
''' payment and credit days; choosing one reopens the request page with that vendor selected.
''' </summary>
Public Class Inventory_SearchVendors
    Inherits Inventory_PickListPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Sends back the opener's Action and document, so the request page returns to the same
        ' document with the vendor filled in.
        Dim baseUrl As String = "PurcahseRequest.aspx?Action=" & Q("Action") & "&DocumentID=" & Q("DocumentID") & "&DocumentShopID=" & Q("DocumentShopID")
        ' Lists only vendors of type 2, read from the local database and sorted by group and then
        ' by name; vendors without a group have a NULL group name and sort first.
        Dim tbVendor As DataTable = objDB.List("SELECT v.VendorID, v.VendorGroupID, v.VendorName, v.VendorTermOfPayment, v.VendorCreditDay, g.VendorGroupName " &
            "FROM vendors v LEFT JOIN vendorgroup g ON g.VendorGroupID=v.VendorGroupID WHERE v.VendorTypeID=@p0 " &
            "ORDER BY g.VendorGroupName, v.VendorName", objCnn, 2)

        Dim strTBody As New System.Text.StringBuilder
        For Each row As DataRow In tbVendor.Rows
            ' Group, ID, term and credit days go into the link unencoded, taken from the row's own
            ' columns.
            Dim url As String = baseUrl & "&vendorGroupID=" & row("VendorGroupID") & "&vendorID=" & row("VendorID") &
                "&creditterm=" & row("VendorTermOfPayment") & "&creditday=" & row("VendorCreditDay") & pms_url
            strTBody.Append("<tr>")
            strTBody.Append("<td>" & HttpUtility.HtmlEncode(If(IsDBNull(row("VendorGroupName")), "", CStr(row("VendorGroupName")))) & "</td>")
            strTBody.Append("<td>" & ChooseLink(url, CStr(row("VendorName"))) & "</td>")
            strTBody.Append("<td style=""text-align:right;"">" & CInt(row("VendorTermOfPayment")) & "</td>")
            strTBody.Append("<td style=""text-align:right;"">" & CInt(row("VendorCreditDay")) & "</td>")
            strTBody.Append("</tr>")
        Next
        ' There are four header cells, so the No Data row spans 4 columns.
        ShowRows(strTBody, "<th>Vendor Group</th><th>Vendor</th><th>Term of Payment</th><th>Credit Days</th>", 4)
    End Sub
End Class
