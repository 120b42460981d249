Imports System.Text.RegularExpressions

''' <summary>The pick-list windows, the print stand-in and the head-office mode, each through the running site.</summary>
Public Class WindowTests
    ''' <summary>Opens a window beside the page with the page's own query values, as its buttons do.</summary>
    Private Shared Function OpenWindow(b As Browser, page As String, query As String) As Browser
        ' The window gets the language, staff, role and inventory values the page itself carries.
        Dim pms = String.Join("&", {"LangID", "StaffID", "StaffRoleID", "InvenID"}.Select(Function(k) k & "=" & b.Query(k)))
        ' Starting at the page's URL gives the relative path the page's base, and CopySession
        ' brings the signed-in session along.
        Return New Browser With {.Url = b.Url}.CopySession(b).Open("Inventory/" & page & "?" & query & "&" & pms)
    End Function

    ''' <summary>Follows the choice link of the row that holds this text: the opener goes where the link points.</summary>
    Private Shared Sub Choose(window As Browser, rowText As String, opener As Browser)
        ' Singleline lets .*? cross line breaks so each match is a whole row; First throws when no
        ' row holds the text.
        Dim row = Regex.Matches(window.Html, "<tr\b.*?</tr>", RegexOptions.Singleline).First(Function(r) r.Value.Contains(rowText)).Value
        ' The row's first link to the request page is unescaped and opened in the opener, where
        ' the window's script would send it.
        Dim href = Regex.Match(row, "href=""([^""]*PurcahseRequest\.aspx\?[^""]*)""").Groups(1).Value.Replace("&amp;", "&")
        opener.Open("Inventory/" & href)
    End Sub

    <Fact>
    Public Sub SearchDocumentOpensTheChosenDocument()
        Dim b = WorkingDocument("buyer")
        Dim number = b.Text("lbDocumentNumber")
        ' Action=0 leaves the document, so only the choice can bring it back at Action=2.
        b.Open(b.Url.Replace("Action=2", "Action=0"))
        Choose(OpenWindow(b, "SearchDocument.aspx", "RequestFormID=PurcahseRequest&documenttypeid=63&DocumentID=0&DocumentShopID=0"), number, b)
        Assert.Equal("2", b.Query("Action"))
        Assert.Equal(number, b.Text("lbDocumentNumber"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
    End Sub

    <Fact>
    Public Sub TemplateMakesADocumentWithItsLinesAndItsLockAndTheSettingsHideTheButtons()
        Dim b = Fresh("buyer")
        Assert.False(Hidden(b, "btnCreateDocumentfromTemplate"))
        ' The template choice makes a new document at Action=1 that already holds the template's
        ' two lines.
        Choose(OpenWindow(b, "SearchDocumentTemplate.aspx", "Action=5&RequestFormID=PurcahseRequest&DocumentID=0&DocumentShopID=0&selInvID=1&documenttypeid=63"), "Weekly rice and oil", b)
        Assert.Equal("1", b.Query("Action"))
        Assert.Equal("2", Column(b, "SELECT COUNT(*) FROM docdetail WHERE DocumentID=@doc AND ShopID=@shop"))
        ' After save the lines show, but the entry row is hidden and no checkboxes appear, so
        ' template lines cannot be edited or deleted.
        b.Submit("btnSave")
        Assert.Contains("Cooking Oil", b.Text("tr1"))
        Assert.True(Hidden(b, "trEdit"))
        Assert.Empty(LineIDs(b))
        Try
            ' Property 20 off and template-only creation for type 1 hide both create buttons;
            ' Finally restores them, since all tests share one database.
            Sql("UPDATE ProgramPropertyValue SET PropertyValue='0' WHERE ProgramTypeID=3 AND PropertyID=20; UPDATE documenttypeproperty SET NewDocumentOnlyFromTemplate=1 WHERE DocumentTypeID=1")
            b = Fresh("buyer")
            Assert.True(Hidden(b, "btnCreateDocumentfromTemplate"))
            Assert.True(Hidden(b, "btnCreateDocument"))
        Finally
            Sql("UPDATE ProgramPropertyValue SET PropertyValue='1' WHERE ProgramTypeID=3 AND PropertyID=20; UPDATE documenttypeproperty SET NewDocumentOnlyFromTemplate=0 WHERE DocumentTypeID=1")
        End Try
    End Sub

    <Fact>
    Public Sub SearchMaterialsNarrowsByTextAndFillsTheLineEntry()
        Dim b = WorkingDocument("buyer")
        Dim window = OpenWindow(b, "SearchMaterials.aspx", "Action=2&RequestFormID=PurcahseRequest&DocumentID=" & DocumentID(b) & "&DocumentShopID=1")
        ' Passing no button and btnSearch in the values posts the form as a Search click; oil
        ' keeps M002 and drops M001.
        window.Submit(Nothing, Values("txtSearch", "zzz", "btnSearch", "Search"))
        Assert.Contains("No Data", window.Html)
        Assert.DoesNotContain("M002", window.Html)
        window.Submit(Nothing, Values("txtSearch", "oil", "btnSearch", "Search"))
        Assert.DoesNotContain("M001", window.Html)
        Choose(window, "M002", b)
        Assert.Equal("M002", b.Field("txtCode"))
        Assert.Equal("Cooking Oil", b.Text("lbMaterialName"))
        Assert.Equal("100.00", b.Text("lbTotal"))
        b.Open(b.Url.Replace("Action=2", "Action=o'clock")).Submit("btnSearchMaterial")
        Assert.Contains("window.open('SearchMaterials.aspx?Action=o\u0027clock&RequestFormID=PurcahseRequest", b.Html)
    End Sub

    <Fact>
    Public Sub SearchVendorsSetsGroupVendorTermAndCreditDays()
        Dim b = WorkingDocument("buyer")
        ' Picking here sets group 1, vendor 2, term 2 and 45 days, as choosing vendor 2 on the
        ' page does.
        Choose(OpenWindow(b, "SearchVendors.aspx", "Action=2&RequestFormID=PurcahseRequest&DocumentID=" & DocumentID(b) & "&DocumentShopID=1"), "Sea Food Trading", b)
        Assert.Equal({"1", "2", "2", "45"}, {b.Field("ddlVendorGroup"), b.Field("ddlVendor"), b.Field("ddlTermOfPayment"), b.Field("txtDay")})
    End Sub

    <Fact>
    Public Sub PrintShowsTheLinesAndTheGrandTotal()
        Dim b = AddLine(AddLine(WorkingDocument("buyer"), "M001"), "M003")
        Dim report = OpenWindow(b, "Report/CRReportPurchase.aspx", "DocumentID=" & DocumentID(b) & "&DocumentShopID=1&documenttypeid=63")
        ' One line row per document line; grand total 203.50 = 150.00 + 53.50 matches the page.
        Assert.Equal(2, Regex.Matches(report.Html, "class=""line""").Count)
        Assert.Contains(b.Text("lbDocumentNumber"), report.Html)
        Assert.Equal("203.50", report.Text("grandTotal"))
        Assert.Equal(b.Text("lbGrandTotal"), report.Text("grandTotal"))
    End Sub

    <Fact>
    Public Sub HeadOfficeModeWorksOnTheHeadOfficeDatabaseOrOpensDisabled()
        Try
            ' Property 21 at 99 turns on head-office mode; counts in both databases show where a
            ' new document goes.
            Sql("UPDATE ProgramPropertyValue SET PropertyValue='99' WHERE ProgramTypeID=3 AND PropertyID=21")
            Dim before = Sql("SELECT COUNT(*) FROM document", "posinventoryhq")
            Dim local = Sql("SELECT COUNT(*) FROM document")
            Dim b = Fresh("clerk")
            Assert.False(Hidden(b, "btnReload"))
            b.Submit("btnCreateDocument")
            Assert.Equal("1", b.Query("Action"))
            Assert.Equal(CInt(before) + 1, CInt(Sql("SELECT COUNT(*) FROM document", "posinventoryhq")))
            Assert.Equal(local, Sql("SELECT COUNT(*) FROM document"))
            b.Submit("ddlVendorGroup", Values("ddlVendorGroup", "1"))
            b.Submit("ddlVendor", Values("ddlVendor", "1"))
            b.Submit("btnSave", Values("txtInvoice", "HQ-1"))
            ' The report and the search read the head-office database: the invoice shows, and the
            ' listed numbers equal its documents newest first.
            Dim report = OpenWindow(b, "Report/CRReportPurchase.aspx", "DocumentID=" & DocumentID(b) & "&DocumentShopID=" & b.Query("DocumentShopID") & "&documenttypeid=63")
            Assert.Contains("HQ-1", report.Html)
            Dim search = OpenWindow(b, "SearchDocument.aspx", "RequestFormID=PurcahseRequest&documenttypeid=63&DocumentID=0&DocumentShopID=0")
            Assert.Equal(Sql("SELECT DocumentNumber FROM document ORDER BY DocumentDate DESC, DocumentID DESC", "posinventoryhq").Split(vbLf), Regex.Matches(search.Html, ">(PR\d{4}-\d{4})</a>").Select(Function(m) m.Groups(1).Value))

            ' A connection to a missing database makes the next sign-in show the message and
            ' disable the controls.
            Sql("UPDATE ipconnection SET DatabaseName='nosuchdatabase' WHERE ShopID=1")
            b = Browser.SignIn("clerk", "clerk1")
            Assert.Equal("Cannot connect to the head-office database.", b.Text("msgResponse"))
            Assert.True(Disabled(b, "btnCreateDocument") AndAlso Disabled(b, "btnSave") AndAlso Disabled(b, "ddlInv"))
        Finally
            ' Restores both settings whatever the outcome.
            Sql("UPDATE ProgramPropertyValue SET PropertyValue='0' WHERE ProgramTypeID=3 AND PropertyID=21; UPDATE ipconnection SET DatabaseName='posinventoryhq' WHERE ShopID=1")
        End Try
    End Sub
End Class
