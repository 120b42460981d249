Imports POSMySQL.POSControl

''' <summary>
''' Plain stand-in for the application's report renderer: opened by PurcahseRequest.aspx (Print),
''' it loads the document with POSInventoryPOROModule.LoadDocumentDetail and shows it as printable HTML.
''' </summary>
Public Class Inventory_Report_CRReportPurchase
    Inherits Inventory_PickListPage
    ''' <summary>
    ''' Receives the whole printable HTML; Page_Load sets it once, either to the report or to the
    ''' not-found message.
    ''' </summary>
    Protected WithEvents lbReport As Label
    Private xUtilsFunc As New UtilityFunction
    ''' <summary>
    ''' Starts with the class defaults and is overwritten by FormatParam in Page_Load before
    ''' ShowReport formats any figure.
    ''' </summary>
    Private formatObject As New FormatClass
    ''' <summary>
    ''' A fixed en-US culture makes digits, separators and the dd/MM/yyyy slashes come out the same
    ''' whatever culture the server runs under.
    ''' </summary>
    Private InvC As New System.Globalization.CultureInfo("en-US")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Val turns a missing or non-numeric query value into 0, so an absent ID becomes 0 instead
        ' of raising an error.
        Dim langID As Integer = CInt(Val(Request.QueryString("LangID")))
        Dim staffID As Integer = CInt(Val(Request.QueryString("StaffID")))
        Dim invID As Integer = CInt(Val(Request.QueryString("InvenID")))
        ' The formats are read through the local connection, even when the document itself comes
        ' from the head-office database.
        xUtilsFunc.FormatParam(formatObject, langID, objCnn)
        ' DocumentConnection picks the local or the head-office database, so the document is read
        ' from the same place the request page stores it.
        Dim objInv As New POSInventoryPOROModule.POSInventoryPOROModule(objDB, DocumentConnection(), staffID, invID, langID)
        Dim docData As New POSInventoryPOROModule.Document_Data
        Dim resultText As String = ""
        ' False means there is no document row for this DocumentID and DocumentShopID pair (both
        ' are 0 when absent), and the page then shows only the message.
        If objInv.LoadDocumentDetail(CInt(Val(Request.QueryString("DocumentID"))), CInt(Val(Request.QueryString("DocumentShopID"))), False, 0, 0, docData, resultText) = False Then
            lbReport.Text = "<p>Document not found.</p>"
            Exit Sub
        End If
        lbReport.Text = ShowReport(docData, langID)
    End Sub

    Function ShowReport(ByVal objDocData As POSInventoryPOROModule.Document_Data, ByVal langID As Integer) As String
        Dim resultText As String = ""
        Dim inventoryName As String = ""
        ' The inventory name is looked up in the local database; an unknown InventoryID leaves it
        ' blank.
        Dim tbShop As DataTable = objDB.List("SELECT ShopName FROM shops WHERE ShopID=@p0", objCnn, objDocData.InventoryID)
        If tbShop.Rows.Count > 0 Then inventoryName = CStr(tbShop.Rows(0)("ShopName"))
        Dim vendorName As String = ""
        Dim vendData As New ClsWebInventory.Vendor_Data
        ' Only vendors of type 2 are found; a VendorID of 0 skips the lookup, and a miss leaves
        ' the name blank.
        If objDocData.VendorID > 0 AndAlso ClsWebInventory.Vendors.VendorInfo(objDB, objCnn, objDocData.VendorID, 2, vendData, resultText) Then
            vendorName = vendData.VendorName
        End If
        Dim statusName As String = ""
        ' The last list entry whose value matches wins; a status outside the list leaves the name
        ' blank.
        For Each item As ClsWebInventory.ListItem_Data In ClsWebInventory.Documents.Status(langID)
            If item.Value = objDocData.DocumentStatus Then statusName = item.Text
        Next
        Dim dueDate As String = "-"
        ' LoadDoc maps a NULL date to Nothing (Date.MinValue), and that value is shown as a dash.
        If objDocData.DueDate <> Nothing Then dueDate = objDocData.DueDate.ToString("dd/MM/yyyy", InvC)
        Dim docDate As String = "-"
        If objDocData.DocumentDate <> Nothing Then docDate = objDocData.DocumentDate.ToString("dd/MM/yyyy", InvC)

        Dim strReport As New System.Text.StringBuilder
        strReport.Append("<h2>" & HttpUtility.HtmlEncode(objDocData.DocumentTypeName) & "</h2>")
        strReport.Append("<table cellpadding=""3"">")
        strReport.Append(HeaderRow("Document Number", objDocData.DocumentNumber, "Document Date", docDate))
        strReport.Append(HeaderRow("Inventory", inventoryName, "Status", statusName))
        strReport.Append(HeaderRow("Vendor", vendorName, "Invoice Ref", objDocData.InvoiceRef))
        strReport.Append(HeaderRow("Term of Payment", CStr(objDocData.TermOfPayment), "Credit Days", CStr(objDocData.CreditDay)))
        strReport.Append(HeaderRow("Due Date", dueDate, "Note", objDocData.DocumentNote))
        strReport.Append("</table><br />")

        strReport.Append("<table class=""lines"">")
        strReport.Append("<tr><th>#</th><th>Code</th><th>Name</th><th>Amount</th><th>Unit</th><th>Price</th><th>Discount</th><th>VAT</th><th>Total</th></tr>")
        Dim count As Integer = 1
        For Each detail As POSInventoryPOROModule.DocDetail_Data In objDocData.DocDetailList
            Dim vatType As String = ""
            ' Codes 0, 1 and 2 become N, E and V; any other code leaves the cell empty.
            Select Case detail.MaterialVATType
                Case 0
                    vatType = "N"
                Case 1
                    vatType = "E"
                Case 2
                    vatType = "V"
            End Select
            Dim lineTotal As Decimal = detail.MaterialNetPrice
            ' For type 1 the VAT is already inside the net price, so net 107 at rate 7 holds VAT
            ' 7.00 and the total stays 107. For type 2 the VAT is added on top, so net 100 gives a
            ' total of 107.
            If detail.MaterialVATType = 2 Then lineTotal = detail.MaterialVAT + detail.MaterialNetPrice
            strReport.Append("<tr class=""line"">")
            strReport.Append("<td style=""text-align:center;"">" & count & "</td>")
            strReport.Append("<td>" & HttpUtility.HtmlEncode(detail.MaterialCode) & "</td>")
            strReport.Append("<td>" & HttpUtility.HtmlEncode(detail.MaterialName) & "</td>")
            ' Quantities use the quantity format and the money columns use the currency format;
            ' both come from the settings table.
            strReport.Append("<td style=""text-align:right;"">" & detail.Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
            strReport.Append("<td>" & HttpUtility.HtmlEncode(detail.UnitName) & "</td>")
            strReport.Append("<td style=""text-align:right;"">" & detail.PricePerUnit.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
            strReport.Append("<td style=""text-align:right;"">" & detail.MaterialDiscount.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
            strReport.Append("<td style=""text-align:center;"">" & vatType & "</td>")
            strReport.Append("<td style=""text-align:right;"">" & lineTotal.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
            strReport.Append("</tr>")
            count = count + 1
        Next

        ' Grand total as the request page shows it: the shown net price plus the shown VAT.
        Dim netTotal As Decimal = Decimal.Parse(objDocData.DocSummary.NetPrice.ToString(formatObject.CurrencyFormat, InvC), InvC)
        Dim vatTotal As Decimal = Decimal.Parse(objDocData.DocSummary.TotalVAT.ToString(formatObject.CurrencyFormat, InvC), InvC)
        ' With NetPrice 100.004 and TotalVAT 7.004 the shown figures are 100.00 and 7.00, so the
        ' grand total is 107.00, whereas formatting the raw sum 107.008 would show 107.01.
        Dim grandTotal As Decimal = netTotal + vatTotal
        strReport.Append(TotalRow("Sub Total", "subTotal", objDocData.DocSummary.SubTotal))
        strReport.Append(TotalRow("Discount", "discount", objDocData.DocSummary.Discount))
        strReport.Append(TotalRow("Net Price", "netPrice", objDocData.DocSummary.NetPrice))
        strReport.Append(TotalRow("Total VAT", "totalVAT", objDocData.DocSummary.TotalVAT))
        ' Only the grand-total row is computed here; the other four rows come straight from
        ' DocSummary.
        strReport.Append(TotalRow("Grand Total", "grandTotal", grandTotal))
        strReport.Append("</table>")
        Return strReport.ToString()
    End Function

    ''' <summary>
    ''' The labels are written exactly as the caller passes them, while both values are
    ''' HTML-encoded.
    ''' </summary>
    Function HeaderRow(ByVal label1 As String, ByVal value1 As String, ByVal label2 As String, ByVal value2 As String) As String
        Return "<tr><th style=""text-align:left;"">" & label1 & "</th><td>" & HttpUtility.HtmlEncode(value1) & "</td>" &
            "<th style=""text-align:left;"">" & label2 & "</th><td>" & HttpUtility.HtmlEncode(value2) & "</td></tr>"
    End Function

    Function TotalRow(ByVal label As String, ByVal id As String, ByVal value As Decimal) As String
        ' The label spans the first eight of the lines table's nine columns, so the figure lands
        ' under Total; id gives each total cell a fixed name.
        Return "<tr><th colspan=""8"" style=""text-align:right;"">" & label & "</th><td id=""" & id & """ style=""text-align:right;"">" &
            value.ToString(formatObject.CurrencyFormat, InvC) & "</td></tr>"
    End Function
End Class
