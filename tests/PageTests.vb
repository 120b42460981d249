Imports System.Text.RegularExpressions

''' <summary>The jobs of the purchase-request page, each through the running page.</summary>
Public Class PageTests
    ''' <summary>
    ''' Matches any character of the Thai Unicode block, to show that a text changed language
    ''' without fixing its wording.
    ''' </summary>
    Private Shared ReadOnly Thai As New Regex("[\u0E00-\u0E7F]")

    <Fact>
    Public Sub SignedInStaffSeesNoDocumentWithTextsListsAndDatesInBothLanguages()
        ' Fresh leaves the clerk no open document, so the page shows the empty state: status "-"
        ' and an enabled Create button.
        Dim b = Fresh("clerk")
        Assert.Contains("Inventory/PurcahseRequest.aspx", b.Url)
        Assert.Equal("-", b.Text("lbDocumentStatus"))
        Assert.False(Disabled(b, "btnCreateDocument"))
        Assert.Equal("Create", b.Text("btnCreateDocument"))
        Assert.False(String.IsNullOrEmpty(b.Text("lb1")))
        Assert.Contains("Main Store", b.Options("ddlInv"))
        Assert.Contains("Food Suppliers", b.Options("ddlVendorGroup"))
        Assert.Contains("Main Company Ltd.", b.Options("ddlAccountData"))
        Assert.Contains(Now.Year.ToString(), b.Options("RdoDocs_DdlYear"))
        ' The due-day list holds 32 entries, one more than the 31 days a month can have.
        Assert.Equal(32, b.Options("RdoDues_DdlDay").Count)

        ' Changing LangID in the same session reloads the page in Thai, where the year list counts
        ' in the Buddhist era, so a year Y shows as Y + 543.
        b.Open(b.Url.Replace("LangID=1", "LangID=2"))
        Assert.Matches(Thai, b.Text("btnCreateDocument"))
        Assert.Matches(Thai, b.Text("lb1"))
        Assert.Contains((Now.Year + 543).ToString(), b.Options("RdoDocs_DdlYear"))
    End Sub

    <Fact>
    Public Sub WithoutSignInOrLanguageThePageSendsToSignIn()
        ' A new browser holds no session, so even a complete query string is sent to logout.aspx.
        Dim b = New Browser().Open("Inventory/PurcahseRequest.aspx?LangID=1&StaffID=3&StaffRoleID=3&InvenID=1")
        Assert.Contains("logout.aspx", b.Url)
        ' Each later case signs in again and breaks one value: the language is dropped, the staff
        ' ID no longer matches the clerk's 3, or the role ID changes.
        b = Fresh("clerk")
        b.Open(Regex.Replace(b.Url, "LangID=\d+&", ""))
        Assert.Contains("logout.aspx", b.Url)
        b = Fresh("clerk")
        b.Open(b.Url.Replace("&StaffID=3&", "&StaffID=1&"))
        Assert.Contains("logout.aspx", b.Url)
        b = Fresh("clerk")
        b.Open(b.Url.Replace("StaffRoleID=3", "StaffRoleID=1"))
        Assert.Contains("logout.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub CreateThenSaveTheHeaderWithVendorTermsAndDueDate()
        ' Create puts the page at Action=1 with a Temporary document numbered PR, four digits, a
        ' dash and four digits; only Save shows until the header is saved.
        Dim b = Fresh("buyer").Submit("btnCreateDocument")
        Assert.Equal("1", b.Query("Action"))
        Assert.Equal("Temporary", b.Text("lbDocumentStatus"))
        Assert.Matches("^PR\d{4}-\d{4}$", b.Text("lbDocumentNumber"))
        Assert.False(Hidden(b, "btnSave"))
        Assert.True(Hidden(b, "btnAppove"))

        ' February 31 is not a date, so Save answers with a script alert and the stored status
        ' stays 0, the Temporary value.
        b.Submit("btnSave", Values("RdoDocs_DdlDay", "31", "RdoDocs_DdlMonth", "2"))
        Assert.Contains("alert(", b.Html)
        Assert.Equal("0", Column(b, "SELECT DocumentStatus FROM document WHERE DocumentID=@doc AND ShopID=@shop"))

        ' Each dropdown change posts back: the group fills the vendor list, and vendor 2 fills its
        ' payment term (2) and credit days (45).
        b.Submit("ddlVendorGroup", Values("ddlVendorGroup", "1"))
        Assert.Equal({"-- Select --", "Fresh Farm Co.", "Sea Food Trading"}, b.Options("ddlVendor"))
        b.Submit("ddlVendor", Values("ddlVendor", "2"))
        Assert.Equal("2", b.Field("ddlTermOfPayment"))
        Assert.Equal("45", b.Field("txtDay"))

        Dim dueYear = (Now.Year + 1).ToString()
        ' A full header save moves the page to Action=2 and status Working, and every saved field
        ' must read back from the page.
        b.Submit("btnSave", Values("RdoDocs_DdlDay", Now.Day.ToString(), "RdoDocs_DdlMonth", Now.Month.ToString(), "txtInvoice", "INV-7", "txtNote", "weekly order", "RdoDues_DdlDay", "20", "RdoDues_DdlMonth", "1", "RdoDues_DdlYear", dueYear, "ddlHourFromTime", "9", "ddlMinuteFromTime", "30", "ddlAccountData", "2"))
        Assert.Equal("2", b.Query("Action"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
        Assert.Equal("2", b.Field("ddlVendor"))
        Assert.Equal("INV-7", b.Field("txtInvoice"))
        Assert.Equal("weekly order", b.Field("txtNote"))
        Assert.Equal({"20", "1", dueYear, "9", "30"}, {b.Field("RdoDues_DdlDay"), b.Field("RdoDues_DdlMonth"), b.Field("RdoDues_DdlYear"), b.Field("ddlHourFromTime"), b.Field("ddlMinuteFromTime")})
        ' Status 1, vendor 2 and the vendor's shop 2, joined by tabs.
        Assert.Equal("1" & vbTab & "2" & vbTab & "2", Column(b, "SELECT DocumentStatus, VendorID, VendorShopID FROM document WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub

    <Fact>
    Public Sub TypedCodeFillsTheLineUnitSetsPriceChangesFollowAndSaveStoresIt()
        Dim b = WorkingDocument("buyer")
        ' An unknown code shows No Data in red and keeps the line's save button disabled.
        b.Submit("txtCode", Values("txtCode", "ZZZ"))
        Assert.Equal("No Data", b.Text("lbMaterialName"))
        Assert.Contains("Red", b.Tag("lbMaterialName"))
        Assert.True(Disabled(b, "btnSaveMaterial"))

        ' M001 costs 150 per Bag and 560 per Pack of 4; a unit change reloads the price for that
        ' unit.
        b.Submit("txtCode", Values("txtCode", "M001"))
        Assert.Equal("Rice 5 kg", b.Text("lbMaterialName"))
        Assert.Equal({"Bag", "Pack of 4"}, b.Options("ddlUnit"))
        Assert.Equal("150.00", b.Field("txtPricePerUnit"))
        Assert.Equal("150.00", b.Text("lbTotal"))
        b.Submit("ddlUnit", Values("ddlUnit", "2"))
        Assert.Equal("560.00", b.Field("txtPricePerUnit"))
        b.Submit("ddlUnit", Values("ddlUnit", "1"))
        ' Totals: 2 × 150 = 300; price 100 gives 200; a discount amount of 10 gives 190; discount
        ' type 2 makes it 10% of 200, so 180; VAT type 2 adds 7%, 180 × 1.07 = 192.60.
        b.Submit("txtAmount", Values("txtAmount", "2"))
        Assert.Equal("300.00", b.Text("lbTotal"))
        ' After each change the focus moves to the next field in order: price, discount, discount
        ' type, VAT type, then the save button.
        Assert.Equal("txtPricePerUnit", b.Focused())
        b.Submit("txtPricePerUnit", Values("txtPricePerUnit", "100"))
        Assert.Equal("200.00", b.Text("lbTotal"))
        Assert.Equal("txtDiscount", b.Focused())
        b.Submit("txtDiscount", Values("txtDiscount", "10"))
        Assert.Equal("190.00", b.Text("lbTotal"))
        Assert.Equal("ddlDiscount", b.Focused())
        b.Submit("ddlDiscount", Values("ddlDiscount", "2"))
        Assert.Equal("180.00", b.Text("lbTotal"))
        Assert.Equal("ddlVAT", b.Focused())
        b.Submit("ddlVAT", Values("ddlVAT", "2"))
        Assert.Equal("192.60", b.Text("lbTotal"))
        Assert.Equal("btnSaveMaterial", b.Focused())

        b.Submit("btnSaveMaterial")
        Assert.Equal("2", b.Query("Action"))
        ' The saved row is listed under the code FF-RICE-5 with total 192.60, and the stored line
        ' keeps unit 1, amount 2, price 100, percent 10 and VAT type 2, each with four decimals.
        Assert.Contains("FF-RICE-5", b.Text("tr1"))
        Assert.Contains("192.60", b.Text("tr1"))
        Assert.Equal("1" & vbTab & "2.0000" & vbTab & "100.0000" & vbTab & "10.0000" & vbTab & "2", Column(b, "SELECT UnitLargeID, Amount, PricePerUnit, DiscountPercent, VATType FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub

    <Fact>
    Public Sub EditALineThroughItsCodeLinkOrCancelTheEdit()
        Dim b = AddLine(WorkingDocument("buyer"), "M001")
        ' The edit link sits on the line's code; opening it loads the line into the entry row and
        ' leaves it out of the table during the edit.
        Dim edit = EditLink(b, "M001")
        b.Open(edit)
        Assert.Equal("M001", b.Field("txtCode"))
        Assert.Equal("1.00", b.Field("txtAmount"))
        Assert.DoesNotContain("Rice 5 kg", b.Text("tr1") & b.Text("tr2"))
        ' 3 × 150 = 450, and saving writes the new amount over the same line.
        b.Submit("txtAmount", Values("txtAmount", "3"))
        Assert.Equal("450.00", b.Text("lbTotal"))
        b.Submit("btnSaveMaterial")
        Assert.Equal("2", b.Query("Action"))
        Assert.Equal("3.0000", Column(b, "SELECT Amount FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop"))

        ' Cancel leaves edit mode: ModeEdit is gone from the URL and the line is back in the
        ' table.
        b.Open(edit).Submit("btnCancelMaterial")
        Assert.Equal("2", b.Query("Action"))
        Assert.Null(b.Query("ModeEdit"))
        Assert.Contains("Rice 5 kg", b.Text("tr1"))

        ' A percent line opened for edit keeps its type, first in the list and then last.
        b = AddLine(AddLine(WorkingDocument("buyer"), "M001", "ddlDiscount", "2", "txtDiscount", "10"), "M003")
        ' M001 at 10% off: 150 × 0.9 = 135, then 300 × 0.9 = 270 at amount 2; the type stays
        ' percent, so the row stores a percent with a zero discount amount.
        b.Open(EditLink(b, "M001"))
        Assert.Equal({"2", "135.00"}, {b.Field("ddlDiscount"), b.Text("lbTotal")})
        b.Submit("txtAmount", Values("txtAmount", "2"))
        Assert.Equal({"2", "270.00"}, {b.Field("ddlDiscount"), b.Text("lbTotal")})
        b.Submit("btnSaveMaterial")
        Assert.Equal("0.0000" & vbTab & "10.0000", Column(b, "SELECT DiscountAmount, DiscountPercent FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop AND MaterialID=1"))
        AddLine(b, "M002", "txtAmount", "3", "ddlDiscount", "2", "txtDiscount", "20")
        b.Open(EditLink(b, "M002"))
        Assert.Equal({"2", "120.00"}, {b.Field("ddlDiscount"), b.Text("lbTotal")})
    End Sub

    Private Shared Function EditLink(b As Browser, code As String) As String
        ' The pattern takes & raw or as &amp; and unescapes it, and Inventory/ is added because
        ' the href is relative to that folder.
        Return "Inventory/" & Regex.Match(b.Html, "href=""(PurcahseRequest\.aspx\?Action=3&(?:amp;)?ModeEdit=1[^""]*)"">" & code & "<").Groups(1).Value.Replace("&amp;", "&")
    End Function

    <Fact>
    Public Sub DeleteOneCheckedLineThenSeveral()
        Dim b = AddLine(AddLine(AddLine(WorkingDocument("buyer"), "M001"), "M002"), "M003")
        Dim ids = LineIDs(b)
        Assert.Equal(3, ids.Count)
        ' Only the checked IDs are posted, so deleting the first leaves the other two in order,
        ' and deleting those leaves no lines on the page or in the table.
        b.Submit("btnDelete", checked:={ids(0)})
        Assert.Equal(ids.Skip(1), LineIDs(b))
        b.Submit("btnDelete", checked:=ids.Skip(1))
        Assert.Empty(LineIDs(b))
        Assert.Equal("0", Column(b, "SELECT COUNT(*) FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub

    <Fact>
    Public Sub TotalsFollowAmountAndPercentDiscountsAndEachVatType()
        Dim b = WorkingDocument("buyer")
        ' Lines: 2 × 150 − 10 = 290, 100 less 10% = 90, and M003 50 plus 7% = 53.50. Subtotal 450
        ' = 300 + 100 + 50, discount 20 = 10 + 10, grand total 433.50 = 290 + 90 + 53.50 = net
        ' 424.11 + VAT 9.39.
        AddLine(b, "M001", "txtAmount", "2", "txtDiscount", "10")
        AddLine(b, "M002", "ddlDiscount", "2", "txtDiscount", "10")
        AddLine(b, "M003")
        Dim rows = b.Text("tr1")
        Assert.Contains("290.00", rows)
        Assert.Contains("90.00", rows)
        Assert.Contains("53.50", rows)
        Assert.Equal({"450.00", "20.00", "424.11", "9.39", "433.50"}, {b.Text("lbSubTotal"), b.Text("lbDiscount"), b.Text("lbNetPrice"), b.Text("lbTotalVAT"), b.Text("lbGrandTotal")})
        Assert.Contains("Created by: Bua  Buyer", b.Text("ft"))
        Assert.Contains("Updated by: Bua  Buyer", b.Text("ft"))
    End Sub

    <Fact>
    Public Sub ApproveNeedsLinesThePasswordAndThePermission()
        Dim b = WorkingDocument("buyer")
        ' Approving a document with no lines leaves the status at 1, Working.
        b.Submit("btnAppove", Values("txtApproveUser", "manager", "txtApprovePassword", "manager1"))
        Assert.Equal("1", Column(b, "SELECT DocumentStatus FROM document WHERE DocumentID=@doc AND ShopID=@shop"))

        AddLine(b, "M001")
        ' A wrong password and a staff without approve permission each get the same permission
        ' message, and the status stays Working.
        b.Submit("btnAppove", Values("txtApproveUser", "manager", "txtApprovePassword", "wrong"))
        Assert.Contains("ตรวจสอบสิทธิ", b.Text("msgResponse"))
        b.Submit("btnAppove", Values("txtApproveUser", "buyer", "txtApprovePassword", "buyer1"))
        Assert.Contains("ตรวจสอบสิทธิ", b.Text("msgResponse"))
        Assert.Equal("1", Column(b, "SELECT DocumentStatus FROM document WHERE DocumentID=@doc AND ShopID=@shop"))

        ' The manager's approval sets status 2, records staff 1 as approver and hides Save and
        ' Approve.
        b.Submit("btnAppove", Values("txtApproveUser", "manager", "txtApprovePassword", "manager1"))
        Assert.Equal("Approved", b.Text("lbDocumentStatus"))
        Assert.True(Hidden(b, "btnSave") AndAlso Hidden(b, "btnAppove"))
        Assert.Contains("Approve by: Mana  Manager", b.Text("ft"))
        Assert.Equal("2" & vbTab & "1", Column(b, "SELECT DocumentStatus, ApproveStaffID FROM document WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub

    <Fact>
    Public Sub CancelAfterConfirmAndAnApprovedOneOnlyWithThePermission()
        Dim b = WorkingDocument("buyer")
        ' The cancel button asks a script confirm, which a posted click does not meet.
        Assert.Contains("confirm(", b.Tag("btnCancelDocment"))
        b.Submit("btnCancelDocment")
        Assert.Equal("Cancelled", b.Text("lbDocumentStatus"))
        Assert.Contains("Cancel by: Bua  Buyer", b.Text("ft"))

        b = AddLine(WorkingDocument("buyer"), "M001")
        b.Submit("btnAppove", Values("txtApproveUser", "manager", "txtApprovePassword", "manager1"))
        ' Once approved, the buyer cannot cancel; the manager, opening it as staff 1 and role 1,
        ' can, and status 99 and staff 1 are stored.
        Assert.True(Disabled(b, "btnCancelDocment"))
        Dim m = Browser.SignIn("manager", "manager1")
        m.Open(b.Url.Replace("StaffID=2&StaffRoleID=2", "StaffID=1&StaffRoleID=1"))
        Assert.False(Disabled(m, "btnCancelDocment"))
        m.Submit("btnCancelDocment")
        Assert.Equal("Cancelled", m.Text("lbDocumentStatus"))
        Assert.Equal("99" & vbTab & "1", Column(m, "SELECT DocumentStatus, CancelStaffID FROM document WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub

    <Fact>
    Public Sub SignInAgainShowsTheWorkingDocumentAndCancelsALeftTemporaryOne()
        Dim number = WorkingDocument("buyer").Text("lbDocumentNumber")
        Dim b = Browser.SignIn("buyer", "buyer1")
        Assert.Equal(number, b.Text("lbDocumentNumber"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))

        ' A Temporary document left behind is cancelled, status 99, at the next sign-in.
        b = Fresh("buyer").Submit("btnCreateDocument")
        Dim temporary = DocumentID(b)
        Browser.SignIn("buyer", "buyer1")
        Assert.Equal("99", Sql("SELECT DocumentStatus FROM document WHERE DocumentID=" & temporary & " AND ShopID=1"))
    End Sub

    <Fact>
    Public Sub CopyMakesANewDocumentWithTheLinesOfTheGivenOne()
        Dim b = AddLine(AddLine(WorkingDocument("buyer"), "M001"), "M003")
        Dim source = DocumentID(b)
        ' Action=6 with DocumentStatus=1 copies the open document: the page stands at Action=1 on
        ' a new ID holding the source's two lines.
        b.Open(b.Url.Replace("Action=2", "Action=6") & "&DocumentStatus=1")
        Assert.Equal("1", b.Query("Action"))
        Assert.NotEqual(source, DocumentID(b))
        Assert.Contains("M001", b.Text("tr1"))
        Assert.Contains("M003", b.Text("tr1"))
        Assert.Equal("2", Column(b, "SELECT COUNT(*) FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop"))
    End Sub
End Class
