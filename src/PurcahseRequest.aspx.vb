Imports System.Drawing
Imports System.Web.Security
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls

Imports POSMySQL.POSControl
Imports POSInventoryPOROModule
Imports POSInventoryPOROModule.POSInventoryPOROModule
Imports pRoMiSeLanguage
Imports ClsWebInventory

Partial Public Class Inventory_PurcahseRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs the page where an authenticated staff member creates, edits, saves, approves, cancels
    ''' and prints a purchase document and its material lines. Page_Load checks the identity passed
    ''' in the query string against the login. It reads program properties, chooses a local
    ''' connection or a per-shop remote one, builds the inventory module object and then branches on
    ''' the Action query value. Most handlers reload the document through LoadNewDocument into the
    ''' shared docData field, then call DisableButton and ShowReport to redraw buttons, header
    ''' fields and the detail table. The document identity travels between requests in the query
    ''' string and in the hidden fields hdfDocumentID and hdfDocumentShopID, and successful changes
    ''' redirect back with Action=1 or Action=2.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Opened by objDB.EstablishConnection at the start of every authenticated Page_Load and closed
    ''' in Page_Unload; the direct SQL queries on this page run through it.
    ''' </summary>
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection
    Private xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    ''' <summary>
    ''' Filled by xUtilsFunc.FormatParam in Page_Load; its MaterialQtyFormat and CurrencyFormat
    ''' strings are used for every quantity and money value written to the page.
    ''' </summary>
    Private formatObject As New FormatClass
    ''' <summary>
    ''' Used to write zero into the amount, discount and price boxes with the same format strings as
    ''' real values, so cleared fields look like filled ones.
    ''' </summary>
    Private Zero As Decimal = 0
    ''' <summary>
    ''' Working copy of the current document. LoadNewDocument, CheckDocument, CreateNewDocument and
    ''' CopyPODocument replace it, and ShowReport reads it directly in places even though it also
    ''' takes a document parameter, so every caller passes this same field.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.Document_Data
    ''' <summary>
    ''' Built in Page_Load against either the local or the remote connection; creating, loading,
    ''' saving, approving and cancelling documents and their lines all go through it.
    ''' </summary>
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Fixed to en-US so quantities and prices are always written with the same separators,
    ''' whatever the server culture.
    ''' </summary>
    Private InvC As System.Globalization.CultureInfo
    ''' <summary>
    ''' Replaced in Page_Load by the InvenID query value; ShowVendor receives it and ShopInfo falls
    ''' back to it when the module returns no inventories.
    ''' </summary>
    Dim InvId As Integer = 1
    Private langID As Integer = 1
    Private staffID As Integer = 2
    ''' <summary>
    ''' Page_Load overwrites LangID, StaffID and StaffRoleID from the query string and redirects to
    ''' logout when any of them is not numeric.
    ''' </summary>
    Private staffRoleID As Integer = 2
    ''' <summary>
    ''' Reused by SetLanguage for each language section in turn, so it only holds the last section
    ''' loaded.
    ''' </summary>
    Private ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' Query-string tail appended to every redirect and pop-up URL, so language, staff, role and
    ''' inventory ids follow the user from request to request.
    ''' </summary>
    Private pms_url As String = ""
    ''' <summary>
    ''' The confirm texts msgSave, msgCancel and msgDelete are placed by DisableButton into the
    ''' onclick handlers of the matching buttons; all six messages come from section 5 of the
    ''' language file.
    ''' </summary>
    Private msgSave As String = ""
    Private msgApprove As String = ""
    Private msgCancel As String = ""
    Private msgDelete As String = ""
    Private msgCheckMaterial As String = ""
    ''' <summary>
    ''' Property values read once per request. HasTemplateFeature = 0 hides the create-from-template
    ''' button, and CreateConnectionDatabasePODocument becomes POConnection.
    ''' </summary>
    Dim ReceiveSetting As New ClsWebInventory.PropertyValue_Data
    ''' <summary>
    ''' A value of 0 hides the reload button; 99 makes Page_Load open a remote connection for the
    ''' selected shop. Any other value uses the local connection.
    ''' </summary>
    Private POConnection As Integer = 0
    ''' <summary>
    ''' Starts True on each request and becomes False only when the remote ping or connection fails
    ''' in Page_Load. Every document action handler checks it first, so a failed remote connection
    ''' leaves the page view-only.
    ''' </summary>
    Private checkConHQ As Boolean = True
    Private msgCheckHQ As String = ""
    ''' <summary>
    ''' Remote database utility and connection, used only when POConnection is 99 and the ping
    ''' succeeds; Page_Unload closes the connection whether or not it was opened.
    ''' </summary>
    Private objDBHQ As New POSMySQL.POSControl.CDBUtil
    Private objCnnHQ As New MySql.Data.MySqlClient.MySqlConnection
    Private IPServer As String = ""
    Private DBName As String = ""
    ''' <summary>
    ''' Read from the first documenttypeproperty row for document type 1 in Page_Load. A missing
    ''' column leaves the value at 0.
    ''' </summary>
    Private propertyCanEditOnlyAmount As Integer
    ''' <summary>
    ''' DisableButton reads this field to hide the create button and lock the vendor selection.
    ''' ShowReport declares a local variable with the same name, which hides this field inside that
    ''' method.
    ''' </summary>
    Private propertyNewDocumentOnlyFromTemplate As Integer
    Private propertyDisplayLastOrderAmountInDocDetail As Integer
    ''' <summary>
    ''' Passed as the document type to the module's list, create and search calls and to the search,
    ''' template and print pop-ups.
    ''' </summary>
    Private PurcahseRequestID As Integer = 63

#Region "State Enum"
    ''' <summary>
    ''' Tells ShowReport, SetMaterialInControl and UnitName which editor input caused the postback.
    ''' That input decides whether the price is taken from the textbox or from the unit, and which
    ''' control gets focus next. Initail marks a first render with no editor input.
    ''' </summary>
    Public Enum FocusControl
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        [VAT] = 6
    End Enum
    ''' <summary>
    ''' These values are compared with staffpermission.permissionitemid in CheckPermisionDocument.
    ''' </summary>
    Public Enum PermissionID
        Approve = 19
        Cancel = 20
    End Enum
#End Region

#Region "init"
    ''' <summary>
    ''' Runs on every request before any control event handler, so each handler sees docData, objInv
    ''' and the dropdowns already set up by this method.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated = True Then
            ' Registered before the identity checks, so it applies on every authenticated request.
            ClsWebInventory.Documents.ClickOnceButton(Page, btnSaveMaterial)
            objCnn = objDB.EstablishConnection
            If IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            Else
                ' Response.Redirect with one argument ends the request, so none of the lines after
                ' a failed check run.
                Response.Redirect("../logout.aspx")
            End If

            If IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            Else
                Response.Redirect("../logout.aspx")
            End If
            ' Ties the numeric StaffID and StaffRoleID from the query string to the authenticated
            ' login name through StaffCode; if no staffs row matches all three, the user is sent
            ' to logout.
            If objDB.List("SELECT StaffID FROM staffs WHERE StaffID=@p0 AND StaffRoleID=@p1 AND StaffCode=@p2", objCnn, staffID, staffRoleID, User.Identity.Name).Rows.Count = 0 Then
                Response.Redirect("../logout.aspx")
            End If
            ' InvenID is copied into the suffix as received, so every later URL carries the same
            ' inventory id as this request.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")
            InvId = CInt(Request.QueryString("InvenID"))
            Dim resultText As String = ""
            Dim isNewDoc As Boolean = False
            Dim foundDocument As Boolean = False
            Dim isCopyDoc As Boolean = False
            Dim sGroup As New List(Of ClsWebInventory.Shop_Data)
            ' Runs on every request, postbacks included, before the inventory defaults and
            ' property values are read.
            ClsWebInventory.Shops.ClearCurrentStaffAccessDocument(objDB, objCnn, 0, 1)
            Call ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, sGroup, resultText)

            ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)
            If ReceiveSetting.HasTemplateFeature = 0 Then
                btnCreateDocumentfromTemplate.Style.Add("display", "none")
            End If
            POConnection = ReceiveSetting.CreateConnectionDatabasePODocument
            If POConnection = 0 Then
                btnReload.Style.Add("display", "none")
            End If

            docData = New Document_Data
            SetLanguage()
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)
            InvC = New Globalization.CultureInfo("en-US")
            Dim showAccountData As Integer = 0
            Dim tbShowAccountData As DataTable = New DataTable()
            ' When no ProgramPropertyValue row matches, showAccountData stays 0 and the account
            ' dropdown is hidden.
            tbShowAccountData = objDB.List("SELECT PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=16 AND KeyID=1", objCnn)
            If tbShowAccountData.Rows.Count > 0 Then
                showAccountData = CInt(tbShowAccountData.Rows(0)("PropertyValue"))
            End If
            If showAccountData = 0 Then
                ddlAccountData.Visible = False
            Else
                ddlAccountData.Visible = True
            End If

            Dim tbDocumentPermision As DataTable = New DataTable()
            ' Only the first row is used, and each column is tested with Columns.Contains before
            ' it is read, so a table without one of these columns still loads.
            tbDocumentPermision = objDB.List("SELECT * FROM documenttypeproperty WHERE documenttypeid=1", objCnn)
            If tbDocumentPermision.Rows.Count > 0 Then
                If tbDocumentPermision.Columns.Contains("CanEditOnlyAmount") Then
                    propertyCanEditOnlyAmount = CInt(tbDocumentPermision.Rows(0)("CanEditOnlyAmount"))
                End If
                If tbDocumentPermision.Columns.Contains("NewDocumentOnlyFromTemplate") Then
                    propertyNewDocumentOnlyFromTemplate = CInt(tbDocumentPermision.Rows(0)("NewDocumentOnlyFromTemplate"))
                End If
                If tbDocumentPermision.Columns.Contains("DisplayLastOrderAmountInDocDetail") Then
                    propertyDisplayLastOrderAmountInDocDetail = CInt(tbDocumentPermision.Rows(0)("DisplayLastOrderAmountInDocDetail"))
                End If
            End If

            ' Remote mode: the target database and server come from the IP connection row of the
            ' selected shop, and objInv is built on that connection when the server answers.
            If POConnection = 99 Then

                Dim objIPConnection As New List(Of ClsWebInventory.IPConnection_Data)
                ' With Action=2 the shop comes from DocumentShopID in the query. Otherwise it
                ' comes from ddlInv, or shop 1 when ddlInv has no selection yet, as on the first
                ' load before ShopInfo has filled it.
                If IsNumeric(Request.QueryString("Action")) And CDbl(Request.QueryString("Action")) = 2 Then
                    objIPConnection = ClsWebInventory.Shops.GetIPConnection(objDB, objCnn, CInt(Request.QueryString("DocumentShopID")), resultText)
                Else
                    If ddlInv.SelectedValue = "" Then
                        objIPConnection = ClsWebInventory.Shops.GetIPConnection(objDB, objCnn, 1, resultText)
                    Else
                        objIPConnection = ClsWebInventory.Shops.GetIPConnection(objDB, objCnn, CInt(ddlInv.SelectedValue), resultText)
                    End If
                End If

                DBName = objIPConnection.Item(0).DatabaseName
                IPServer = objIPConnection.Item(0).IPConnection
                If DBName <> "" And IPServer <> "" Then
                    Try
                        ' The ping comes before the connection attempt, so an unreachable server
                        ' falls into the Else branch instead of waiting on a connection error.
                        If ClsWebInventory.Shops.PingHost(IPServer) = True Then
                            objCnnHQ = objDBHQ.EstablishConnection(IPServer, DBName)
                            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDBHQ, objCnnHQ, staffID, InvId, langID)
                            checkConHQ = True
                        Else
                            ' Ping failed: objInv falls back to the local connection so the
                            ' dropdowns can still be filled on the first load. The page then shows
                            ' msgCheckHQ, clears checkConHQ and locks every header input and
                            ' action button.
                            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                            If (Not Page.IsPostBack) Then
                                Call ShowYear(0)
                                RdoDocs_DdlYear.SelectedValue = Now.Year
                                Call ShowDueYear()
                                RdoDues_DdlYear.SelectedValue = -1

                                Call ShowMonth(0)
                                RdoDocs_DdlMonth.SelectedValue = Now.Month
                                Call ShowDueMonth()
                                RdoDues_DdlMonth.SelectedValue = -1


                                Call ShowDay(0)
                                RdoDocs_DdlDay.SelectedValue = Now.Day
                                Call ShowDueDay()
                                RdoDues_DdlDay.SelectedValue = -1

                                Call ShopInfo(0)
                                ' On this fallback path the shop selection comes from
                                ' DocumentShopID in the query rather than from InvId as on the
                                ' normal path.
                                ddlInv.SelectedValue = Request.QueryString("DocumentShopID")
                                Call ShowVendorGroup()
                                Call ShowVendor(ddlVendorGroup.SelectedValue, InvId)
                                Call CompanyProfile()
                            End If
                            msgResponse.Text = msgCheckHQ
                            checkConHQ = False
                            btnCreateDocument.Disabled = True
                            btnSeachDocument.Disabled = True
                            btnSave.Disabled = True
                            btnAppove.Disabled = True
                            btnCancelDocment.Disabled = True
                            btnPrint.Disabled = True
                            btnCreateDocumentfromTemplate.Disabled = True
                            ddlInv.Enabled = False
                            RdoDocs_DdlDay.Enabled = False
                            RdoDocs_DdlMonth.Enabled = False
                            RdoDocs_DdlYear.Enabled = False
                            RdoDues_DdlDay.Enabled = False
                            RdoDues_DdlMonth.Enabled = False
                            RdoDues_DdlYear.Enabled = False
                            ddlVendorGroup.Enabled = False
                            ddlVendor.Enabled = False
                            ddlTermOfPayment.Enabled = False
                            txtDay.ReadOnly = True
                            txtInvoice.ReadOnly = True
                            txtNote.ReadOnly = True
                            ' Renders the empty document created earlier in Page_Load, so the
                            ' status shows "-" and the detail table is empty.
                            Call ShowReport(docData, FocusControl.Initail)
                        End If
                    Catch ex As Exception
                        ' Any exception while pinging, connecting or building objInv on the remote
                        ' server gets the same locked, view-only result as a failed ping.
                        objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                        If (Not Page.IsPostBack) Then
                            Call ShowYear(0)
                            RdoDocs_DdlYear.SelectedValue = Now.Year
                            Call ShowDueYear()
                            RdoDues_DdlYear.SelectedValue = -1

                            Call ShowMonth(0)
                            RdoDocs_DdlMonth.SelectedValue = Now.Month
                            Call ShowDueMonth()
                            RdoDues_DdlMonth.SelectedValue = -1


                            Call ShowDay(0)
                            RdoDocs_DdlDay.SelectedValue = Now.Day
                            Call ShowDueDay()
                            RdoDues_DdlDay.SelectedValue = -1

                            Call ShopInfo(0)
                            ddlInv.SelectedValue = Request.QueryString("DocumentShopID")
                            Call ShowVendorGroup()
                            Call ShowVendor(ddlVendorGroup.SelectedValue, InvId)
                            Call CompanyProfile()
                        End If
                        msgResponse.Text = msgCheckHQ
                        checkConHQ = False
                        btnCreateDocument.Disabled = True
                        btnSeachDocument.Disabled = True
                        btnSave.Disabled = True
                        btnAppove.Disabled = True
                        btnCancelDocment.Disabled = True
                        btnPrint.Disabled = True
                        btnCreateDocumentfromTemplate.Disabled = True
                        ddlInv.Enabled = False
                        RdoDocs_DdlDay.Enabled = False
                        RdoDocs_DdlMonth.Enabled = False
                        RdoDocs_DdlYear.Enabled = False
                        RdoDues_DdlDay.Enabled = False
                        RdoDues_DdlMonth.Enabled = False
                        RdoDues_DdlYear.Enabled = False
                        ddlVendorGroup.Enabled = False
                        ddlVendor.Enabled = False
                        ddlTermOfPayment.Enabled = False
                        txtDay.ReadOnly = True
                        txtInvoice.ReadOnly = True
                        txtNote.ReadOnly = True
                        Call ShowReport(docData, FocusControl.Initail)
                    End Try
                End If
            Else
                ' Any POConnection value other than 99 always works on the local connection.
                objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            End If

            ' The normal path. On postbacks only the setup above runs, and the event handler that
            ' follows reloads whatever document it needs.
            If checkConHQ = True Then
                If (Not Page.IsPostBack) Then
                    Call ShowYear(0)
                    RdoDocs_DdlYear.SelectedValue = Now.Year
                    Call ShowDueYear()
                    RdoDues_DdlYear.SelectedValue = -1

                    Call ShowMonth(0)
                    RdoDocs_DdlMonth.SelectedValue = Now.Month
                    Call ShowDueMonth()
                    RdoDues_DdlMonth.SelectedValue = -1


                    Call ShowDay(0)
                    RdoDocs_DdlDay.SelectedValue = Now.Day
                    Call ShowDueDay()
                    RdoDues_DdlDay.SelectedValue = -1

                    Call ShopInfo(0)
                    ' On this path the shop list is preselected from InvenID, unlike the
                    ' failed-remote path, which uses DocumentShopID.
                    ddlInv.SelectedValue = InvId
                    Call ShowVendorGroup()
                    Call ShowVendor(ddlVendorGroup.SelectedValue, InvId)
                    Call CompanyProfile()

                    ' Action values: 1 shows a saved document, 2 edits its lines, 3 edits one line
                    ' (only with ModeEdit), 5 creates a document from a template and 6 copies a
                    ' document. Both 5 and 6 redirect to Action=1 on success. Without Action, the
                    ' staff member's working document is looked up instead.
                    If (Not Request.QueryString("Action") Is Nothing) Then
                        If IsNumeric(Request.QueryString("Action")) Then
                            If CDbl(Request.QueryString("Action")) = 1 Then
                                ' Action=1 with no DocumentID, or with DocumentID 0, skips loading
                                ' and looks for the staff member's working document through
                                ' CheckDocument.
                                If CDbl(Request.QueryString("DocumentID")) > 0 Then
                                    ' A failed load has already alerted resultText inside
                                    ' LoadNewDocument; this branch then falls back to the staff
                                    ' member's working document so the page still shows something.
                                    If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
                                        Call DisableButton(docData)
                                        Call ShowReport(docData, FocusControl.Initail)
                                    Else
                                        Call CheckDocument(staffID, resultText, isNewDoc, docData)
                                        Call DisableButton(docData)
                                        Call ShowReport(docData, FocusControl.Initail)
                                    End If
                                Else
                                    Call CheckDocument(staffID, resultText, isNewDoc, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            ElseIf CDbl(Request.QueryString("Action")) = 2 Then
                                ' ModeEdit in the query puts focus on the amount box for an
                                ' existing line; otherwise focus goes to the material code box for
                                ' a new line.
                                If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                    If (Not Request.QueryString("ModeEdit") Is Nothing) Then
                                        txtAmount.Focus()
                                    Else
                                        txtCode.Focus()
                                    End If
                                Else
                                    msgResponse.Text = resultText
                                    Call CheckDocument(staffID, resultText, foundDocument, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                                ' Action=3 without ModeEdit renders nothing beyond the dropdowns
                                ' filled above.
                                If (Not Request.QueryString("ModeEdit") Is Nothing) Then
                                    If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), 0, 0, resultText) Then
                                        Call DisableButton(docData)
                                        Call ShowReport(docData, FocusControl.Initail)
                                        txtAmount.Focus()
                                    Else
                                        msgResponse.Text = resultText
                                        Call CheckDocument(staffID, resultText, foundDocument, docData)
                                        Call DisableButton(docData)
                                        Call ShowReport(docData, FocusControl.Initail)
                                    End If
                                End If
                            ElseIf CDbl(Request.QueryString("Action")) = 5 Then

                                ' For Action=5, DocumentID and DocumentShopID in the query
                                ' identify the template. CreateNewDocument writes the new
                                ' document's ids into the hidden fields, and the redirect reads
                                ' them from there.
                                If CreateNewDocument(CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("DocumentShopID")), resultText) Then
                                    Response.Redirect("PurcahseRequest.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                                Else
                                    msgResponse.Text = resultText
                                    Call CheckDocument(staffID, resultText, foundDocument, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            ElseIf CDbl(Request.QueryString("Action")) = 6 Then
                                ' The copy is made by CopyPODocument. On success the redirect uses
                                ' the new document's ids, taken from the hidden fields.
                                If CopyPODocument(CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentStatus")), resultText) Then
                                    Response.Redirect("PurcahseRequest.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                                Else
                                    msgResponse.Text = resultText
                                    Call CheckDocument(staffID, resultText, isCopyDoc, docData)
                                    Call DisableButton(docData)
                                    Call ShowReport(docData, FocusControl.Initail)
                                End If
                            End If
                        End If
                    Else
                        ' With no Action at all, the page shows whatever working document the
                        ' module finds for this staff member.
                        Call CheckDocument(staffID, resultText, isNewDoc, docData)
                        Call DisableButton(docData)
                        Call ShowReport(docData, FocusControl.Initail)
                    End If
                End If
            End If
        Else
            Response.Redirect("../logout.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Loads five sections of Resources\Language02.xml for form 10001 and assigns the entries by
    ''' position: buttons, then label groups, then confirm and status messages. Any exception,
    ''' including a section shorter than the indexes used, is swallowed, so the remaining captions
    ''' keep their markup text and the unset msg fields stay empty.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim name, path As String
            name = "Language02.xml"
            path = Request.PhysicalApplicationPath
            path = path & "\Resources\"
            path = path & name
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10001, 1, -1, langID, path)
            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnSave.InnerText = ListLangData(2).Lang
            btnAppove.InnerText = ListLangData(3).Lang
            btnCancelDocment.InnerText = ListLangData(4).Lang
            btnPrint.InnerText = ListLangData(5).Lang
            btnSaveMaterial.InnerText = ListLangData(6).Lang
            btnCancelMaterial.InnerText = ListLangData(7).Lang
            btnDelete.InnerText = ListLangData(8).Lang
            btnCreateDocumentfromTemplate.InnerText = ListLangData(9).Lang
            btnEditDocumentfromTemplate.InnerText = ListLangData(10).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10001, 2, -1, langID, path)
            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lb3.Text = ListLangData(2).Lang
            lb4.Text = ListLangData(3).Lang
            lb5.Text = ListLangData(4).Lang
            lb6.Text = ListLangData(5).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            lb9.Text = ListLangData(8).Lang
            lb10.Text = ListLangData(9).Lang
            lt.Text = ListLangData(11).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10001, 3, -1, langID, path)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            lh4.Text = ListLangData(3).Lang
            lh5.Text = ListLangData(4).Lang
            lh6.Text = ListLangData(5).Lang
            lh7.Text = ListLangData(6).Lang
            lh8.Text = ListLangData(7).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10001, 4, -1, langID, path)
            lf1.Text = ListLangData(0).Lang
            lf2.Text = ListLangData(1).Lang
            lf3.Text = ListLangData(2).Lang
            lf4.Text = ListLangData(3).Lang
            lf5.Text = ListLangData(4).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10001, 5, -1, langID, path)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            msgCheckHQ = ListLangData(4).Lang
            msgCheckMaterial = ListLangData(5).Lang
            ' This caption is a fixed string in the code, not an entry from the language file, so
            ' it does not change with langID.
            btnSendPoToSPA.InnerText = "ส่งเอกสารสั่งซื้อไปผู้จัดจำหน่าย"
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Lang"
    ''' <summary>
    ''' Renders a document: status label, header fields, the detail table split around the line
    ''' being edited, totals and audit footer. It also fills the material editor when a line is
    ''' being edited or a material was picked. It reads docData and the query string directly as
    ''' well as objDocData.
    ''' </summary>
    Sub ShowReport(ByVal objDocData As POSInventoryPOROModule.Document_Data, ByVal actionBy As FocusControl)
        Dim indexList As Integer = 0
        Dim searchTextName, searchCode As String
        Dim docDetailId As Integer = 0
        Dim IsSearchMasterial As Boolean = False
        searchTextName = ""
        searchCode = ""
        Dim resultText As String = ""
        Dim materialUnitID As Integer = 0
        Dim amount, discountAmount As Decimal
        amount = 0
        discountAmount = 0
        Dim materialVatType As Integer = 0
        Dim discountSelect As Integer = 0
        Dim isDiscountPercent As Boolean = False
        ' A discount dropdown value of 2 means a percentage and 1 an amount, matching how the
        ' editor sets it below and how btnSaveMaterial splits the discount.
        If (ddlDiscount.SelectedValue = 2) Then
            isDiscountPercent = True
        End If
        Dim pricePerUnit As Decimal = 0
        Dim totalPrice As Decimal = 0
        Dim propertyNewDocumentOnlyFromTemplate As Integer = 0
        Dim propertyLockAddNewDocDetail As Integer = 0
        ' Template-related flags are read only for loaded documents. An exception, such as a
        ' document with no template lock data, leaves both at 0, which allows line editing.
        If objDocData.DocumentStatus >= 0 Then
            Try
                propertyNewDocumentOnlyFromTemplate = objDocData.DocumentTypeProperty.NewDocumentOnlyFromTemplate
                propertyLockAddNewDocDetail = objDocData.TemplateLockProperty.LockAddNewDocDetail
            Catch ex As Exception

            End Try
        End If
        ' Status -1 is how this page treats "no document"; any other status is shown with the text
        ' that ClsWebInventory.Documents.Status returns for that value.
        If objDocData.DocumentStatus = -1 Then
            lbDocumentStatus.Text = "-"
        Else
            Dim listData As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If listData.Count > 0 Then
                For i = 0 To listData.Count - 1
                    If listData.Item(i).Value = objDocData.DocumentStatus Then
                        lbDocumentStatus.Text = listData.Item(i).Text
                        Exit For
                    End If
                Next
            End If
        End If

        ' For a saved document, the year, month and day lists are rebuilt to contain only the
        ' document's own date, so the date can no longer be changed from the dropdowns.
        If objDocData.DocumentStatus > 0 Then
            Call ShopInfo(objDocData.DocumentShopID)
            Call ShowYear(objDocData.DocumentDate.Year)
            Call ShowMonth(objDocData.DocumentDate.Month)
            Call ShowDay(objDocData.DocumentDate.Day)
            ddlInv.SelectedValue = objDocData.DocumentShopID
            ' vendorGroupID in the query takes priority over the stored vendor group, here and in
            ' the vendor block below.
            If (Not Request.QueryString("vendorGroupID") Is Nothing) Then
                ddlAccountData.SelectedValue = Request.QueryString("vendorGroupID")
            Else
                ddlAccountData.SelectedValue = objDocData.VendorGroupShopID
            End If
        End If

        If (Not Request.QueryString("vendorGroupID") Is Nothing) Then
            ddlVendorGroup.SelectedValue = Request.QueryString("vendorGroupID")
            Call ShowVendor(CInt(Request.QueryString("vendorGroupID")), InvId)
            ' ShowVendorInfo selects the vendor's own payment term and credit day, but the two
            ' lines after it replace both with the creditterm and creditday query values.
            ' creditterm is applied as an index, not as a value.
            ddlVendor.SelectedValue = Request.QueryString("vendorID")
            'auto select term of payment an create credit day
            Call ShowVendorInfo(CInt(Request.QueryString("vendorID")))

            ddlTermOfPayment.SelectedIndex = Request.QueryString("creditterm")
            txtDay.Text = Request.QueryString("creditday")
        Else
            If objDocData.VendorGroupID > 0 Then
                ddlVendorGroup.SelectedValue = objDocData.VendorGroupID
                Call ShowVendor(objDocData.VendorGroupID, InvId)
                ddlVendor.SelectedValue = objDocData.VendorID
            End If
            ' TermOfPayment is applied as the list index, so the order of the ddlTermOfPayment
            ' items has to match the stored numbers.
            ddlTermOfPayment.SelectedIndex = objDocData.TermOfPayment
            txtDay.Text = objDocData.CreditDay
        End If

        lbDocumentName.Text = objDocData.DocumentTypeName
        lbDocumentNumber.Text = objDocData.DocumentNumber
        ' A DocumentDate equal to Nothing (Date.MinValue) is treated as unset and replaced by
        ' today's date in the dropdowns.
        If objDocData.DocumentDate = Nothing Then
            RdoDocs_DdlDay.SelectedValue = Now.Day
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            RdoDocs_DdlYear.SelectedValue = Now.Year
        Else
            RdoDocs_DdlDay.SelectedValue = objDocData.DocumentDate.Day
            RdoDocs_DdlMonth.SelectedValue = objDocData.DocumentDate.Month
            RdoDocs_DdlYear.SelectedValue = objDocData.DocumentDate.Year
        End If
        txtInvoice.Text = objDocData.InvoiceRef
        txtNote.Text = objDocData.DocumentNote
        ' With no due date, the three due-date lists select their -1 entries and the time resets
        ' to 00:00. btnSave relies on the same -1 values to leave the due date empty.
        If objDocData.DueDate = Nothing Then
            RdoDues_DdlDay.SelectedValue = -1
            RdoDues_DdlMonth.SelectedValue = -1
            RdoDues_DdlYear.SelectedValue = -1
            ddlHourFromTime.SelectedValue = 0
            ddlMinuteFromTime.SelectedValue = 0
        Else
            RdoDues_DdlDay.SelectedValue = objDocData.DueDate.Day
            RdoDues_DdlMonth.SelectedValue = objDocData.DueDate.Month
            RdoDues_DdlYear.SelectedValue = objDocData.DueDate.Year
            ddlHourFromTime.SelectedValue = objDocData.DueDate.Hour
            ddlMinuteFromTime.SelectedValue = objDocData.DueDate.Minute
        End If

        ' The editor buttons depend on Action: 3 (editing one line) shows Cancel instead of
        ' Delete, and any other Action shows Save and Delete. With no Action the markup defaults
        ' apply.
        If (Not Request.QueryString("Action") Is Nothing) Then
            If CDbl(Request.QueryString("Action")) = 2 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = False
                btnCancelMaterial.Visible = True
            Else
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            End If
        End If

        chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"
        Dim strTBodyApprove As New System.Text.StringBuilder
        Dim strTBodyPrepare As New System.Text.StringBuilder
        Dim strTFoot As New System.Text.StringBuilder

        ' Lines whose Amount is zero or negative are still emitted but hidden with this style, so
        ' they keep their place in the numbering.
        Dim displayRow As String = "style=""display:none;"""
        If objDocData.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If
        If objDocData.DocDetailList.Count > 0 Then
            Dim tbList As DataTable = New DataTable()
            Dim filterSQL As String = ""
            Try
                ' The supplier material code mapping is loaded once per render and searched per
                ' line with DataTable.Select; a failed query leaves an empty table and blank
                ' supplier cells.
                tbList = objDB.List("SELECT * FROM mappingsuppliermaterialcode", objCnn)
            Catch ex As Exception

            End Try

            If (Not Request.QueryString("selMaterial") Is Nothing) Then
                If actionBy = FocusControl.Initail Then
                    docDetailId = -1
                ElseIf (Not Request.QueryString("ModeEdit") Is Nothing) Then
                    docDetailId = CInt(Request.QueryString("DocDetailID"))
                End If
            ElseIf (Not Request.QueryString("ModeEdit") Is Nothing) Then
                docDetailId = CInt(Request.QueryString("DocDetailID"))
            End If
            Dim rowToggle As Integer = 0
            Dim count As Integer = 1
            ' The line whose DocDetailID equals docDetailId fills the editor and is left out of
            ' the table. The other lines are rendered into one of two builders, depending on
            ' whether they come before or after it.
            For i As Integer = 0 To objDocData.DocDetailList.Count - 1
                If docDetailId = objDocData.DocDetailList(i).DocDetailID Then
                    IsSearchMasterial = True
                    searchCode = objDocData.DocDetailList(i).MaterialCode
                    materialUnitID = objDocData.DocDetailList(i).UnitID
                    materialVatType = objDocData.DocDetailList(i).MaterialVATType
                    amount = objDocData.DocDetailList(i).Amount
                    pricePerUnit = objDocData.DocDetailList(i).PricePerUnit
                    ' A stored discount amount takes priority over a stored percentage, and the
                    ' discount-type dropdown is set to match: 1 for amount, 2 for percent.
                    If objDocData.DocDetailList(i).DiscountAmount > 0 Then
                        discountAmount = objDocData.DocDetailList(i).DiscountAmount
                        ddlDiscount.SelectedValue = 1
                    ElseIf objDocData.DocDetailList(i).DiscountPercent > 0 Then
                        discountAmount = objDocData.DocDetailList(i).DiscountPercent
                        ddlDiscount.SelectedValue = 2
                    End If
                    totalPrice = objDocData.DocDetailList(i).MaterialNetPrice
                    ' On an editor postback the values the user typed replace the stored ones, so
                    ' a recalculation uses the new amount, discount, VAT type and unit.
                    If actionBy <> FocusControl.Initail Then
                        amount = CDec(txtAmount.Text)
                        discountAmount = CDec(txtDiscount.Text)
                        materialVatType = CInt(ddlVAT.SelectedValue)
                        materialUnitID = CInt(ddlUnit.SelectedValue)
                    Else
                        isDiscountPercent = (ddlDiscount.SelectedValue = 2)
                    End If
                    ' Remembered because the other lines reset ddlDiscount to 1 as the loop goes
                    ' on; the value is restored after the loop.
                    discountSelect = IIf(isDiscountPercent, 2, 1)
                    ' From here on indexList is -1, so every later line goes to strTBodyPrepare.
                    ' Example: lines A, B, C while editing B puts A in strTBodyApprove and C in
                    ' strTBodyPrepare. When no line matches, all lines go to strTBodyApprove.
                    indexList = -1
                    ' The position in DocDetailList, not the DocDetailID, is kept for
                    ' btnSaveMaterial, which passes it to UpdateDocDetailForRODocument.
                    hdfIndexList.Value = i

                    filterSQL = "materialcode='" + docData.DocDetailList(i).MaterialCode + "'"
                    Dim rowSearch() = tbList.Select(filterSQL)
                    If rowSearch.GetUpperBound(0) >= 0 Then
                        ' The supplier code of the edited line is shown beside the editor instead
                        ' of in a table cell.
                        lbMaterialSupplier.Text = rowSearch(0).Item("SupplierMaterialCode")
                    Else
                        lbMaterialSupplier.Text = ""
                    End If
                Else
                    ddlDiscount.SelectedValue = 1

                    If indexList > -1 Then
                        ' rowToggle alternates the row1 and row0 classes for the rendered lines
                        ' only, so the edited line does not break the striping.
                        If (rowToggle = 0) Then
                            If objDocData.DocDetailList(i).Amount <= 0 Then
                                strTBodyApprove.Append("<tr class=""row1""" & searchTextName & " " & displayRow & ">")
                            Else
                                strTBodyApprove.Append("<tr class=""row1""" & searchTextName & ">")
                            End If

                            rowToggle = 1
                        Else
                            If objDocData.DocDetailList(i).Amount <= 0 Then
                                strTBodyApprove.Append("<tr class=""row0""" & searchTextName & " " & displayRow & ">")
                            Else
                                strTBodyApprove.Append("<tr class=""row0""" & searchTextName & ">")
                            End If

                            rowToggle = 0
                        End If
                        strTBodyApprove.Append("<td style=""text-align:center;"">" & count & "</td>")
                        ' The selection checkbox and the edit link appear only when the status is
                        ' 1 and the template does not lock lines. The checkbox value is the
                        ' DocDetailID that btnDelete reads back from the posted "chk" field.
                        If objDocData.DocumentStatus = 1 And propertyLockAddNewDocDetail = 0 Then
                            strTBodyApprove.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")
                            ' The edit link reopens this page with Action=3 and ModeEdit, which
                            ' makes this method move that line into the editor.
                            strTBodyApprove.Append("<td style=""text-align:left;""><a href=""PurcahseRequest.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & objDocData.DocDetailList(i).MaterialCode & "</a></td>")
                        Else
                            strTBodyApprove.Append("<td style=""text-align:center;""></td>")
                            strTBodyApprove.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialCode & "</td>")
                        End If

                        filterSQL = "materialcode='" + docData.DocDetailList(i).MaterialCode + "'"
                        Dim rowSearch() = tbList.Select(filterSQL)
                        If rowSearch.GetUpperBound(0) >= 0 Then
                            strTBodyApprove.Append("<td style=""text-align:left;"">" & rowSearch(0).Item("SupplierMaterialCode") & "</td>")
                        Else
                            strTBodyApprove.Append("<td style=""text-align:left;""></td>")
                        End If

                        strTBodyApprove.Append(" <td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialName & "</td>")
                        strTBodyApprove.Append("<td style=""text-align:center;"">" & objDocData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        strTBodyApprove.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        strTBodyApprove.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).PricePerUnit.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        strTBodyApprove.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialDiscount.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        ' The VAT type is shown as the letter N, E or V for 0, 1 and 2. Any other
                        ' value leaves the cell out, which shifts the rest of the row.
                        Select Case objDocData.DocDetailList(i).MaterialVATType
                            Case 0
                                strTBodyApprove.Append("<td style=""text-align:center;"">N</td>")
                            Case 1
                                strTBodyApprove.Append("<td style=""text-align:center;"">E</td>")
                            Case 2
                                strTBodyApprove.Append("<td style=""text-align:center;"">V</td>")
                        End Select
                        ' For VAT type 2 the displayed total adds MaterialVAT to MaterialNetPrice;
                        ' the other types show MaterialNetPrice alone.
                        If objDocData.DocDetailList(i).MaterialVATType = 2 Then
                            strTBodyApprove.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialVAT + objDocData.DocDetailList(i).MaterialNetPrice).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Else
                            strTBodyApprove.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialNetPrice.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        End If
                        strTBodyApprove.Append("<td>")
                        strTBodyApprove.Append("</td>")
                        strTBodyApprove.Append("</tr>")
                    Else
                        ddlDiscount.SelectedValue = 1
                        If (rowToggle = 0) Then
                            If objDocData.DocDetailList(i).Amount <= 0 Then
                                strTBodyPrepare.Append("<tr class=""row1""" & searchTextName & " " & displayRow & ">")
                            Else
                                strTBodyPrepare.Append("<tr class=""row1""" & searchTextName & ">")
                            End If
                            rowToggle = 1
                        Else
                            If objDocData.DocDetailList(i).Amount <= 0 Then
                                strTBodyPrepare.Append("<tr class=""row0""" & searchTextName & " " & displayRow & ">")
                            Else
                                strTBodyPrepare.Append("<tr class=""row0""" & searchTextName & ">")
                            End If
                            rowToggle = 0
                        End If
                        strTBodyPrepare.Append("<td style=""text-align:center;"">" & count & "</td>")
                        If objDocData.DocumentStatus = 1 And propertyLockAddNewDocDetail = 0 Then
                            strTBodyPrepare.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")
                            strTBodyPrepare.Append("<td style=""text-align:left;""><a href=""PurcahseRequest.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & objDocData.DocDetailList(i).MaterialCode & "</a></td>")
                        Else
                            strTBodyPrepare.Append("<td style=""text-align:center;""></td>")
                            strTBodyPrepare.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialCode & "</td>")
                        End If
                        filterSQL = "materialcode='" + docData.DocDetailList(i).MaterialCode + "'"
                        Dim rowSearch() = tbList.Select(filterSQL)
                        If rowSearch.GetUpperBound(0) >= 0 Then
                            strTBodyPrepare.Append("<td style=""text-align:left;"">" & rowSearch(0).Item("SupplierMaterialCode") & "</td>")
                        Else
                            strTBodyPrepare.Append("<td style=""text-align:left;""></td>")
                        End If

                        strTBodyPrepare.Append(" <td style=""text-align:left;"">" & objDocData.DocDetailList(i).MaterialName & "</td>")
                        strTBodyPrepare.Append("<td style=""text-align:center;"">" & objDocData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        strTBodyPrepare.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        strTBodyPrepare.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).PricePerUnit.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        strTBodyPrepare.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialDiscount.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Select Case objDocData.DocDetailList(i).MaterialVATType
                            Case 0
                                strTBodyPrepare.Append("<td style=""text-align:center;"">N</td>")
                            Case 1
                                strTBodyPrepare.Append("<td style=""text-align:center;"">E</td>")
                            Case 2
                                strTBodyPrepare.Append("<td style=""text-align:center;"">V</td>")
                        End Select
                        If objDocData.DocDetailList(i).MaterialVATType = 2 Then
                            strTBodyPrepare.Append("<td style=""text-align:right;"">" & (objDocData.DocDetailList(i).MaterialVAT + objDocData.DocDetailList(i).MaterialNetPrice).ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        Else
                            strTBodyPrepare.Append("<td style=""text-align:right;"">" & objDocData.DocDetailList(i).MaterialNetPrice.ToString(formatObject.CurrencyFormat, InvC) & "</td>")
                        End If
                        strTBodyPrepare.Append("<td>")
                        strTBodyPrepare.Append("</td>")
                        strTBodyPrepare.Append("</tr>")
                    End If
                End If
                count = count + 1
            Next
            If discountSelect > 0 Then ddlDiscount.SelectedValue = discountSelect
        End If

        ' Totals are written only for saved documents. The grand total adds NetPrice and TotalVAT
        ' after each has been formatted and parsed back, so it equals the sum of the two displayed
        ' figures rather than of the unrounded values.
        If objDocData.DocumentStatus >= 1 Then
            lbSubTotal.Text = objDocData.DocSummary.SubTotal.ToString(formatObject.CurrencyFormat, InvC)
            lbDiscount.Text = objDocData.DocSummary.Discount.ToString(formatObject.CurrencyFormat, InvC)
            lbNetPrice.Text = objDocData.DocSummary.NetPrice.ToString(formatObject.CurrencyFormat, InvC)
            lbTotalVAT.Text = objDocData.DocSummary.TotalVAT.ToString(formatObject.CurrencyFormat, InvC)
            Dim nettotal As Decimal = CDec(objDocData.DocSummary.NetPrice.ToString(formatObject.CurrencyFormat, InvC))
            Dim vatTotal As Decimal = CDec(objDocData.DocSummary.TotalVAT.ToString(formatObject.CurrencyFormat, InvC))
            Dim grandTotal As Decimal = nettotal + vatTotal
            lbGrandTotal.Text = grandTotal.ToString(formatObject.CurrencyFormat, InvC)
        End If

        strTFoot.Append("<tfoot>")
        strTFoot.Append("<tr style=""height:25px;"">")
        strTFoot.Append("<td colspan=""12"">")
        strTFoot.Append("<div class=""pagination"">")
        ' Each non-zero staff id costs one StaffInfo lookup; a failed lookup prints an empty name
        ' after the label.
        If objDocData.InsertStaffID > 0 Then
            strTFoot.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.UpdateStaffID > 0 Then
            strTFoot.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.ApproveDocStaffID > 0 Then
            strTFoot.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.CancelStaffID > 0 Then
            strTFoot.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If
        strTFoot.Append("</div>")
        strTFoot.Append("</td>")
        strTFoot.Append("</tr>")
        strTFoot.Append("</tfoot>")

        ' The line editor row uses the same condition as the checkboxes and edit links, so lines
        ' can be changed only on a status 1 document without a line lock.
        If (docData.DocumentStatus = 1 And propertyLockAddNewDocDetail = 0) Then
            trEdit.Style.Add("display", "")
        Else
            trEdit.Style.Add("display", "none")
        End If
        ' The two builders are written out as raw markup, the earlier lines first and the later
        ' lines second, so the edited line's editor can appear between them.
        tr1.Text = strTBodyApprove.ToString()
        tr2.Text = strTBodyPrepare.ToString()
        ft.Text = strTFoot.ToString()

        ' Fills the editor for the edited line. The material is looked up again by code, so a code
        ' no longer found leaves the editor untouched.
        If IsSearchMasterial = True Then
            Dim data = SearchMaterialByCodeAndName(docData, searchCode, resultText)
            If data.Count > 0 Then
                btnSaveMaterial.Disabled = False
                txtCode.Text = searchCode
                txtAmount.Text = amount.ToString(formatObject.MaterialQtyFormat, InvC)
                lbMaterialName.Text = data.Item(0).MaterialName
                lbMaterialName.ForeColor = Color.Black
                txtDiscount.Text = discountAmount.ToString(formatObject.CurrencyFormat, InvC)
                ' UnitName is passed FocusControl.Price, so it selects the stored unit without
                ' replacing the price; only Code or Unit would overwrite txtPricePerUnit.
                Call UnitName(docData, FocusControl.Price, docDetailId, data.Item(0).MaterialID, materialUnitID, Request.QueryString("DocumentShopID"))
                txtDiscount.Text = discountAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                ddlVAT.SelectedValue = materialVatType
                Select Case actionBy
                    ' When the user changed the amount, price, discount or VAT, the price comes
                    ' from the textbox. Otherwise the stored unit price is written into the box.
                    ' Both cases recompute the line total through the module.
                    Case FocusControl.Amount, FocusControl.Price, FocusControl.Discount, FocusControl.VAT
                        pricePerUnit = CDec(txtPricePerUnit.Text)
                        totalPrice = objInv.CalculateMaterialTotalPrice(amount, pricePerUnit, discountAmount, isDiscountPercent, materialVatType)
                    Case Else
                        txtPricePerUnit.Text = pricePerUnit
                        totalPrice = objInv.CalculateMaterialTotalPrice(amount, pricePerUnit, discountAmount, isDiscountPercent, materialVatType)
                End Select
                lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)
            End If
            ' Moves focus to the next field after the one that posted: amount to price, price to
            ' discount, discount to discount type, discount type to VAT, unit to discount. VAT
            ' goes to the save button when Action is 2 or 3.
            Select Case actionBy
                Case FocusControl.Amount
                    txtPricePerUnit.Focus()
                Case FocusControl.Price
                    txtDiscount.Focus()
                Case FocusControl.Discount
                    ddlDiscount.Focus()
                Case FocusControl.isDiscount
                    ddlVAT.Focus()
                Case FocusControl.VAT
                    If Not Request.QueryString("Action") Is Nothing Then
                        If CDbl(Request.QueryString("Action")) = 2 Then
                            btnSaveMaterial.Focus()
                        ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                            btnSaveMaterial.Focus()
                        End If
                    End If
                Case FocusControl.Unit
                    txtDiscount.Focus()
            End Select
        ElseIf Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
            Dim data = SearchMaterialByCodeAndName(docData, Request.QueryString("MaterialCode"), resultText)
            If data.Count > 0 Then
                btnSaveMaterial.Disabled = False
                txtCode.Text = Request.QueryString("MaterialCode")
                lbMaterialName.Text = data.Item(0).MaterialName
                lbMaterialName.ForeColor = Color.Black
                txtAmount.Text = data.Item(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                txtAmount.Focus()
                txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                ddlVAT.SelectedValue = data.Item(0).MaterialTaxType
                Call UnitName(docData, FocusControl.Code, docDetailId, data.Item(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                If IsNumeric(txtAmount.Text) Then
                    amount = CDec(txtAmount.Text)
                End If
                If IsNumeric(txtPricePerUnit.Text) Then
                    pricePerUnit = CDec(txtPricePerUnit.Text)
                End If
                If IsNumeric(txtDiscount.Text) Then
                    discountAmount = CDec(txtDiscount.Text)
                End If
                totalPrice = objInv.CalculateMaterialTotalPrice(amount, pricePerUnit, discountAmount, isDiscountPercent, CInt(ddlVAT.SelectedValue))
                lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)
            Else
                ' An unknown code disables saving, shows "No Data" in red, zeroes the inputs and
                ' returns focus to the code box.
                btnSaveMaterial.Disabled = True
                lbMaterialName.Text = "No Data"
                lbMaterialName.ForeColor = Color.Red
                txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                txtCode.Focus()
                txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                lbTotal.Text = ""
                txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
            End If
        Else
            Select Case actionBy
                Case FocusControl.Amount
                    txtPricePerUnit.Focus()
                Case FocusControl.Price
                    txtDiscount.Focus()
                Case FocusControl.Discount
                    ddlDiscount.Focus()
                Case FocusControl.isDiscount
                    ddlVAT.Focus()
                Case FocusControl.[VAT]
                    If Not Request.QueryString("Action") Is Nothing Then
                        If CDbl(Request.QueryString("Action")) = 2 Then
                            btnSaveMaterial.Focus()
                        ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                            btnSaveMaterial.Focus()
                        End If
                    End If
                Case FocusControl.Unit
                    txtDiscount.Focus()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' With 0 every year from the helper is listed. With a year, only that year is added, and the
    ''' list stays empty if the helper does not return it.
    ''' </summary>
    Sub ShowYear(ByVal selYear As Integer)
        Dim listItem As ListItem
        RdoDocs_DdlYear.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If listDate.Count > 0 Then
            If selYear = 0 Then
                For r = 0 To listDate.Count - 1
                    listItem = New ListItem
                    listItem.Text = listDate.Item(r).Text
                    listItem.Value = listDate.Item(r).Value
                    RdoDocs_DdlYear.Items.Add(listItem)
                Next
            Else
                For r = 0 To listDate.Count - 1
                    If selYear = listDate.Item(r).Value Then
                        listItem = New ListItem
                        listItem.Text = listDate.Item(r).Text
                        listItem.Value = listDate.Item(r).Value
                        RdoDocs_DdlYear.Items.Add(listItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Always lists every year, unlike ShowYear, because the due date can be changed on saved
    ''' documents.
    ''' </summary>
    Sub ShowDueYear()
        Dim listItem As ListItem
        RdoDues_DdlYear.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If listDate.Count > 0 Then
            For r = 0 To listDate.Count - 1
                listItem = New ListItem
                listItem.Text = listDate.Item(r).Text
                listItem.Value = listDate.Item(r).Value
                RdoDues_DdlYear.Items.Add(listItem)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Follows the same rule as ShowYear: 0 lists every month, and any other value lists only the
    ''' matching month.
    ''' </summary>
    Sub ShowMonth(ByVal selMonth As Integer)
        Dim listItem As ListItem
        RdoDocs_DdlMonth.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If listDate.Count > 0 Then
            If selMonth = 0 Then
                For t = 0 To listDate.Count - 1
                    listItem = New ListItem
                    listItem.Text = listDate.Item(t).Text
                    listItem.Value = listDate.Item(t).Value
                    RdoDocs_DdlMonth.Items.Add(listItem)
                Next
            Else
                For t = 0 To listDate.Count - 1
                    If selMonth = listDate.Item(t).Value Then
                        listItem = New ListItem
                        listItem.Text = listDate.Item(t).Text
                        listItem.Value = listDate.Item(t).Value
                        RdoDocs_DdlMonth.Items.Add(listItem)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    Sub ShowDueMonth()
        Dim listItem As ListItem
        RdoDues_DdlMonth.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If listDate.Count > 0 Then
            For t = 0 To listDate.Count - 1
                listItem = New ListItem
                listItem.Text = listDate.Item(t).Text
                listItem.Value = listDate.Item(t).Value
                RdoDues_DdlMonth.Items.Add(listItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Follows the same rule as ShowYear for days of the month.
    ''' </summary>
    Sub ShowDay(ByVal selDay As Integer)
        Dim listItem As ListItem
        RdoDocs_DdlDay.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If listDate.Count > 0 Then
            If selDay = 0 Then
                For d = 0 To listDate.Count - 1
                    listItem = New ListItem
                    listItem.Text = listDate.Item(d).Text
                    listItem.Value = listDate.Item(d).Value
                    RdoDocs_DdlDay.Items.Add(listItem)
                Next
            Else
                For d = 0 To listDate.Count - 1
                    If selDay = listDate.Item(d).Value Then
                        listItem = New ListItem
                        listItem.Text = listDate.Item(d).Text
                        listItem.Value = listDate.Item(d).Value
                        RdoDocs_DdlDay.Items.Add(listItem)
                        Exit For
                    End If
                Next
            End If

        End If
    End Sub
    Sub ShowDueDay()
        Dim listItem As ListItem
        RdoDues_DdlDay.Items.Clear()
        Dim listDate As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If listDate.Count > 0 Then
            For d = 0 To listDate.Count - 1
                listItem = New ListItem
                listItem.Text = listDate.Item(d).Text
                listItem.Value = listDate.Item(d).Value
                RdoDues_DdlDay.Items.Add(listItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills ddlInv from the module's inventory list for this staff role and document type. When
    ''' that list is empty, it falls back to ClsWebInventory.Shops.GetInventoryView for InvId and
    ''' the role. Either way the list is cleared first.
    ''' </summary>
    Sub ShopInfo(ByVal selShop As Integer)
        Dim tbData As New List(Of ClsWebInventory.Shop_Data)
        Dim invData As New List(Of POSInventoryPOROModule.ListInventory_Data)
        Dim resultText As String = ""
        objInv.ListInventoryName(staffRoleID, PurcahseRequestID, invData, resultText)
        If invData.Count > 0 Then
            Dim i As Integer
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For i = 0 To invData.Count - 1
                    ' Each item is inserted at its index and then given the inventory id as its
                    ' value, so the text and value pairs stay aligned.
                    ddlInv.Items.Insert(i, invData.Item(i).InventoryName)
                    ddlInv.Items(i).Value = invData.Item(i).InventoryID
                Next
            End If

        Else
            tbData = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            Dim i As Integer
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For i = 0 To tbData.Count - 1
                    ddlInv.Items.Insert(i, tbData.Item(i).ProductLevelName)
                    ddlInv.Items(i).Value = tbData.Item(i).ProductLevelID
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists every companyprofile row with a "Select:" entry of value 0 placed first. btnSave
    ''' treats 0 as "use the selected inventory instead".
    ''' </summary>
    Sub CompanyProfile()
        Dim rs As DataTable = New DataTable()
        rs = objDB.List("SELECT * FROM companyprofile", objCnn)
        ddlAccountData.Items.Clear()
        If rs.Rows.Count > 0 Then
            Dim i As Integer
            For i = 0 To rs.Rows.Count - 1
                ' A null CompanyName becomes an empty item, so the inserted positions still line
                ' up with CompanyID values.
                If Not IsDBNull(rs.Rows(i)("CompanyName")) Then
                    ddlAccountData.Items.Insert(i, rs.Rows(i)("CompanyName"))
                Else
                    ddlAccountData.Items.Insert(i, "")
                End If
                ddlAccountData.Items(i).Value = rs.Rows(i)("CompanyID")
            Next
        End If
        ddlAccountData.Items.Insert(0, "Select:")
        ddlAccountData.Items(0).Value = 0
    End Sub

    ''' <summary>
    ''' Adds the module's vendor groups to the end of the list and then puts "-- Select --" with
    ''' value "0" first. The list is not cleared here, so it is filled once, on the first load.
    ''' </summary>
    Sub ShowVendorGroup()
        Dim li As ListItem
        Dim vendorGroupData As List(Of ListVendorGroup_Data) = New List(Of ListVendorGroup_Data)
        Dim resultText As String = ""
        Dim suc As Boolean = objInv.Vendor_ListVendorGroup(vendorGroupData, resultText)
        If suc Then
            If vendorGroupData.Count > 0 Then
                Dim i As Integer
                For i = 0 To vendorGroupData.Count - 1
                    li = New ListItem
                    li.Text = vendorGroupData.Item(i).VendorGroupName
                    li.Value = vendorGroupData.Item(i).VendorGroupID
                    ddlVendorGroup.Items.Add(li)
                Next
            End If
        End If
        ddlVendorGroup.Items.Insert(0, "-- Select --")
        ddlVendorGroup.Items(0).Value = "0"
    End Sub

    ''' <summary>
    ''' vendorShop is replaced by the shopid of the vendorgroup row, or by 1 when no row matches, as
    ''' for the placeholder group 0. The InvId that callers pass is never used.
    ''' </summary>
    Sub ShowVendor(ByVal vendorGroupID As Integer, ByVal vendorShop As Integer)
        Dim li As ListItem
        Dim vendorData As List(Of ListVendorDetail_Data) = New List(Of ListVendorDetail_Data)
        Dim resultText As String = ""
        ddlVendor.Items.Clear()
        Dim tbData As DataTable = New DataTable
        tbData = objDB.List("select * from vendorgroup where vendorgroupid=" & vendorGroupID, objCnn)
        If tbData.Rows.Count > 0 Then
            vendorShop = tbData.Rows(0)("shopid")
        Else
            vendorShop = 1
        End If
        ' A module failure or an empty result still leaves the list with just the "-- Select --"
        ' entry of value "0".
        Dim suc As Boolean = objInv.Vendor_ListVendor(vendorGroupID, vendorShop, vendorData, resultText)
        If suc Then
            If vendorData.Count > 0 Then
                Dim i As Integer
                For i = 0 To vendorData.Count - 1
                    li = New ListItem
                    li.Text = vendorData.Item(i).VendorName
                    li.Value = vendorData.Item(i).VendorID
                    ddlVendor.Items.Add(li)
                Next
            End If
        End If
        ddlVendor.Items.Insert(0, "-- Select --")
        ddlVendor.Items(0).Value = "0"
    End Sub

    ''' <summary>
    ''' Fills the payment term (by value) and credit day from the vendor record. The local
    ''' msgResponse here is a string, not the page's message label.
    ''' </summary>
    Public Sub ShowVendorInfo(ByVal vendorID As Integer)
        Dim vendData As Vendor_Data = New Vendor_Data
        Dim msgResponse As String = ""
        Dim res As Boolean = ClsWebInventory.Vendors.VendorInfo(objDB, objCnn, vendorID, 2, vendData, msgResponse)
        If res = True Then
            'auto select mode of paymant and credit day
            ddlTermOfPayment.SelectedValue = vendData.VendorTermOfPayment
            txtDay.Text = vendData.VendorCreditDay
        End If
    End Sub

    ''' <summary>
    ''' Sets the confirm prompts and then enables, hides and locks controls by document status. It
    ''' runs after each load, so the controls always follow the current docData.
    ''' </summary>
    Sub DisableButton(ByVal docData As POSInventoryPOROModule.Document_Data)
        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"
        btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        Dim displayMsg As String = ""
        ' Status 0 leaves only Save and Cancel; the other document buttons are disabled and
        ' hidden.
        Select Case docData.DocumentStatus
            Case 0
                btnCreateDocument.Disabled = True
                btnSeachDocument.Disabled = True
                btnSave.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = True
                btnEditDocumentfromTemplate.Disabled = True
                btnCreateDocument.Style.Add("display", "none")
                btnSeachDocument.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")
                btnCreateDocumentfromTemplate.Style.Add("display", "none")
                btnEditDocumentfromTemplate.Style.Add("display", "none")
                btnSearchVendor.Style.Add("display", "")


            ' Status -1 (no document) allows only create, search and template actions and locks
            ' every header input. Whether create is enabled depends on objInv.StaffCanPODocument.
            Case -1
                If objInv.StaffCanPODocument Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If

                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnPrint.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = False
                btnEditDocumentfromTemplate.Disabled = False
                btnSave.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnCancelDocment.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")
                btnSearchVendor.Style.Add("display", "")
                ddlInv.Enabled = False
                RdoDocs_DdlDay.Enabled = False
                RdoDocs_DdlMonth.Enabled = False
                RdoDocs_DdlYear.Enabled = False
                RdoDues_DdlDay.Enabled = False
                RdoDues_DdlMonth.Enabled = False
                RdoDues_DdlYear.Enabled = False
                ddlVendorGroup.Enabled = False
                ddlVendor.Enabled = False
                ddlTermOfPayment.Enabled = False
                txtDay.ReadOnly = True
                txtInvoice.ReadOnly = True
                txtNote.ReadOnly = True
                ddlAccountData.Enabled = False
                btnSearchVendor.Style.Add("display", "none")
                btnEditDocumentfromTemplate.Style.Add("display", "none")
            ' Status 1 leaves the document editable; only the inventory and account selections are
            ' locked.
            Case 1
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = False
                btnCreateDocumentfromTemplate.Disabled = False
                btnEditDocumentfromTemplate.Disabled = False
                btnPrint.Disabled = False
                btnPrint.Style.Add("display", "")
                ddlInv.Enabled = False
                ddlAccountData.Enabled = False
                btnSearchVendor.Style.Add("display", "")
            ' These statuses are read-only: Save and Approve are hidden, and Cancel is enabled
            ' only when objInv.StaffCanCancelDocument is True.
            Case 2, 3, 4, 99
                ddlInv.Enabled = False
                ddlVendor.Enabled = False
                ddlVendorGroup.Enabled = False
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = False
                btnCreateDocumentfromTemplate.Disabled = False
                btnEditDocumentfromTemplate.Disabled = False
                ddlAccountData.Enabled = False
                btnSave.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                If objInv.StaffCanCancelDocument = True Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If
                btnSearchVendor.Style.Add("display", "none")
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
        End Select

        ' Applied after the status switch, so a template-only setting hides the create button and
        ' locks the vendor fields whatever the status.
        If propertyNewDocumentOnlyFromTemplate = 0 Then
            btnCreateDocument.Style.Add("display", "")
        Else
            btnCreateDocument.Style.Add("display", "none")
            ddlVendorGroup.Enabled = False
            ddlVendor.Enabled = False
            btnSearchVendor.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Fills ddlUnit with the units the module allows for the material on this document and line.
    ''' It picks the unit and its default price, and writes the material, unit and line ids to
    ''' hidden fields for btnSaveMaterial and ddlUnit_SelectedIndexChanged.
    ''' </summary>
    Sub UnitName(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)

        Dim li As ListItem
        Dim data As List(Of MaterialUnitForDocDetail_Data) = New List(Of MaterialUnitForDocDetail_Data)
        ddlUnit.Items.Clear()
        Dim i As Integer
        Dim defaultUnit As Integer = 0
        Dim defaultPrice As Decimal = 0

        data = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, editDocDetailID, materialID, False, ShopID)
        If data.Count > 0 Then
            For i = 0 To data.Count - 1
                li = New ListItem
                li.Text = data(i).UnitLargeName
                li.Value = data(i).UnitLargeID
                ddlUnit.Items.Add(li)
                ' selUnitID above -1 picks the unit with that id; otherwise the unit flagged
                ' IsDefault is picked. Example: units 5 (default, price 120) and 7 (price 10):
                ' selUnitID -1 gives unit 5 and 120, and selUnitID 7 gives unit 7 and 10.
                If selUnitID > -1 Then
                    If data(i).UnitLargeID = selUnitID Then
                        defaultUnit = data(i).UnitLargeID
                        defaultPrice = data(i).DefaultPrice
                    End If
                Else
                    If data(i).IsDefault = True Then
                        defaultUnit = data(i).UnitLargeID
                        defaultPrice = data(i).DefaultPrice
                    End If
                End If
            Next
        Else
            ' With no units, a single "--" item with value -1 is shown and defaultUnit stays 0.
            ddlUnit.Items.Insert(0, "--")
            ddlUnit.Items(0).Value = -1
        End If

        ' With no matching unit, the first item stays selected in the list while hdfMaterialUnitID
        ' gets 0.
        If defaultUnit > 0 Then
            ddlUnit.SelectedValue = defaultUnit
            ' Only a code entry writes the unit price here. For Unit the price is written below,
            ' and only when it is above zero, so a zero default price keeps what the user typed.
            If actionby = FocusControl.Code Then txtPricePerUnit.Text = defaultPrice.ToString(formatObject.CurrencyFormat, InvC)
        End If

        Select Case actionby
            Case FocusControl.Unit
                If defaultPrice > 0 Then
                    txtPricePerUnit.Text = defaultPrice.ToString(formatObject.CurrencyFormat, InvC)
                End If
        End Select

        hdfMaterialID.Value = materialID
        hdfMaterialUnitID.Value = defaultUnit
        hdfDocDetailID.Value = editDocDetailID
    End Sub
#End Region

    ''' <summary>
    ''' Handles a typed material code. It reloads the document from the query ids, looks up the code
    ''' and fills the editor with that material's default amount, unit, price and VAT type, then
    ''' computes the line total. The only caller passes Code, so the ModeEdit branch is never taken
    ''' from it.
    ''' </summary>
    Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        Dim resultText As String = ""

        Dim pricePerUnit As Decimal = 0
        Dim totalPrice As Decimal = 0
        Dim isDiscountPercent As Boolean = False
        Dim amount As Decimal = 0
        Dim discountAmount As Decimal = 0
        If (ddlDiscount.SelectedValue = 2) Then
            isDiscountPercent = True
        End If
        Dim foundDocument As Boolean = False
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
            Call DisableButton(docData)
            If Not Request.QueryString("ModeEdit") Is Nothing And actionBy = FocusControl.Initail Then
                Call ShowReport(docData, FocusControl.Initail)
                txtAmount.Focus()
            Else
                Dim data = SearchMaterialByCodeAndName(docData, txtCode.Text, resultText)
                If data.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = data.Item(0).MaterialName
                    lbMaterialName.ForeColor = Color.Black
                    txtAmount.Text = data.Item(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtAmount.Focus()
                    txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    ' Code makes UnitName write the default unit's price, which is then read back
                    ' from txtPricePerUnit for the total.
                    Call UnitName(docData, FocusControl.Code, -1, data.Item(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    If IsNumeric(txtAmount.Text) Then
                        amount = CDec(txtAmount.Text)
                    End If
                    If IsNumeric(txtPricePerUnit.Text) Then
                        pricePerUnit = CDec(txtPricePerUnit.Text)
                    End If
                    If IsNumeric(txtDiscount.Text) Then
                        discountAmount = CDec(txtDiscount.Text)
                    End If
                    ddlVAT.SelectedValue = data.Item(0).MaterialTaxType
                    totalPrice = objInv.CalculateMaterialTotalPrice(amount, pricePerUnit, discountAmount, isDiscountPercent, CInt(ddlVAT.SelectedValue))
                    lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Color.Red
                    txtAmount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    txtCode.Focus()
                    txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Call UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                    lbTotal.Text = ""
                    txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                End If
            End If
        Else
            msgResponse.Text = resultText
            Call CheckDocument(staffID, resultText, foundDocument, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to amount, price, discount, discount type and VAT. The editor values are
    ''' captured before the reload, and the total is recomputed with the unit currently selected. In
    ''' edit mode the work goes to ShowReport with the same focus value instead.
    ''' </summary>
    Sub SetMaterialInControl(ByVal focusControls As FocusControl, ByVal materialCode As String, ByVal updateRows As Boolean)
        Dim foundDocument As Boolean = False
        Dim resultText As String = ""
        Dim searchCode As String = ""
        Dim amount As Decimal = 0
        Dim discountAmount As Decimal = 0
        Dim pricePerUnit As Decimal = 0
        Dim totalPrice As Decimal = 0
        Dim isDiscountPercent As Boolean = False
        If (ddlDiscount.SelectedValue = 2) Then
            isDiscountPercent = True
        End If
        ' All shown callers pass False, so the code is taken from txtCode.
        If updateRows = False Then
            searchCode = txtCode.Text
        Else
            searchCode = materialCode
        End If
        ' Read before LoadNewDocument because the reload does not change these boxes, and they are
        ' written back in the same formats after the unit refresh.
        amount = CDec(txtAmount.Text)
        discountAmount = CDec(txtDiscount.Text)
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
            Call DisableButton(docData)
            If Not Request.QueryString("ModeEdit") Is Nothing Then
                Call ShowReport(docData, focusControls)
            Else
                Dim data = SearchMaterialByCodeAndName(docData, searchCode, resultText)
                If data.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = data.Item(0).MaterialName
                    lbMaterialName.ForeColor = Color.Black
                    txtAmount.Text = amount.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtDiscount.Text = discountAmount.ToString(formatObject.CurrencyFormat, InvC)
                    ' The unit chosen in ddlUnit is passed back in, so a recalculation keeps the
                    ' user's unit. Only FocusControl.Unit would replace the price.
                    Call UnitName(docData, focusControls, -1, data.Item(0).MaterialID, CInt(ddlUnit.SelectedValue), CInt(Request.QueryString("DocumentShopID")))
                    If IsNumeric(txtAmount.Text) Then
                        amount = CDec(txtAmount.Text)
                    End If
                    If IsNumeric(txtPricePerUnit.Text) Then
                        pricePerUnit = CDec(txtPricePerUnit.Text)
                    End If
                    If IsNumeric(txtDiscount.Text) Then
                        discountAmount = CDec(txtDiscount.Text)
                    End If
                    totalPrice = objInv.CalculateMaterialTotalPrice(amount, pricePerUnit, discountAmount, isDiscountPercent, CInt(ddlVAT.SelectedValue))
                    lbTotal.Text = totalPrice.ToString(formatObject.CurrencyFormat, InvC)
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Color.Red
                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtAmount.Focus()
                    txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    Call UnitName(docData, focusControls, -1, 0, CInt(ddlUnit.SelectedValue), CInt(Request.QueryString("DocumentShopID")))
                    txtDiscount.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                    txtPricePerUnit.Text = Zero.ToString(formatObject.CurrencyFormat, InvC)
                End If
                Select Case focusControls
                    Case FocusControl.Amount
                        txtPricePerUnit.Focus()
                    Case FocusControl.Price
                        txtDiscount.Focus()
                    Case FocusControl.Discount
                        ddlDiscount.Focus()
                    Case FocusControl.isDiscount
                        ddlVAT.Focus()
                    Case FocusControl.[VAT]
                        If Not Request.QueryString("Action") Is Nothing Then
                            If CDbl(Request.QueryString("Action")) = 2 Then
                                btnSaveMaterial.Focus()
                            ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                                btnSaveMaterial.Focus()
                            End If
                        End If
                    Case FocusControl.Unit
                        txtDiscount.Focus()
                End Select
            End If
        Else
            msgResponse.Text = resultText
            Call CheckDocument(staffID, resultText, foundDocument, docData)
            Call DisableButton(docData)
            Call ShowReport(docData, FocusControl.Initail)
        End If
    End Sub

    ''' <summary>
    ''' Returns the module's matches for the code, or an empty list when nothing matches; callers
    ''' use the first item only.
    ''' </summary>
    Function SearchMaterialByCodeAndName(ByVal docData As POSInventoryPOROModule.Document_Data, ByVal searchCode As String, ByRef resultText As String) As List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        Dim listMaterialDetail As List(Of POSInventoryPOROModule.ListMaterialDetail_Data) = New List(Of POSInventoryPOROModule.ListMaterialDetail_Data)
        objInv.Material_GetMaterialByCode(searchCode, docData, listMaterialDetail, resultText)
        Return listMaterialDetail
    End Function
    ''' <summary>
    ''' Returns first name, two spaces and last name, or an empty string when
    ''' ClsWebInventory.Staffs.StaffInfo reports failure.
    ''' </summary>
    Function StaffInfo(ByVal staffId As Integer) As String
        Dim resultText As String = ""
        Dim staffData As Staff_Data
        Dim res As Boolean = ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, staffData, resultText)
        Dim staffName As String = ""
        If res = True Then
            staffName = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            staffName = ""
        End If
        Return staffName
    End Function

#Region "Document"
    ''' <summary>
    ''' Creates an empty document for the selected inventory. The hidden fields are updated on
    ''' failure too, so they follow whatever docData holds.
    ''' </summary>
    Function CreateNewDocument(ByRef resultText As String) As Boolean

        If objInv.NewPODirectRODocument(PurcahseRequestID, ddlInv.SelectedValue, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID

            Return False
        End If

    End Function
    ''' <summary>
    ''' Creates a document from the template id and shop, dated today with no time part, for the
    ''' selected inventory.
    ''' </summary>
    Function CreateNewDocument(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean
        If objInv.NewPODirectRODocumentFromTemplate(PurcahseRequestID, ddlInv.SelectedValue, Now.Date, templateID, templateShopID, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID

            Return False
        End If
    End Function

    ''' <summary>
    ''' Clones the referenced document into docData, dated now, and stores the new ids in the hidden
    ''' fields.
    ''' </summary>
    Function CopyPODocument(ByVal refDocumentID As Integer, ByVal refDocumentShopID As Integer, ByVal refDocumentStatus As Integer, ByRef resultText As String) As Boolean
        If objInv.CloneDocument(refDocumentID, refDocumentShopID, 1, Date.Now, False, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If

    End Function

    ''' <summary>
    ''' Saves the header through the module. On success the document row's DocumentHeader is then
    ''' set to 1 with a direct UPDATE on objCnn, using the integer ids from docData.
    ''' </summary>
    Function SaveDocument(ByVal inventoryID As Integer, ByVal DocumentDate As Date, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal note As String, ByVal invoiceNo As String, ByVal termOfPayment As Integer, ByVal creditDay As Integer, ByVal DueDate As Date, ByRef resultText As String) As Boolean
        If objInv.SavePODocumentDataIntoDB(docData, inventoryID, DocumentDate, termOfPayment, creditDay, DueDate, vendorID, vendorGroupID, vendorShopID, note, invoiceNo, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            objDB.sqlExecute("UPDATE document SET DocumentHeader=1 WHERE documentid=" & docData.DocumentID & " AND shopid=" & docData.DocumentShopID, objCnn)
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If

    End Function

    ''' <summary>
    ''' Passes docData by reference so the module's changes to it reach the caller.
    ''' </summary>
    Function CancelDocment(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean
        If objInv.CancelDocument(docData, resultText) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' This overload approves as the module's own staff. The overload below takes the staff id
    ''' checked by CheckPermisionDocument.
    ''' </summary>
    Function ApproveDocument(ByRef docData As POSInventoryPOROModule.Document_Data, ByRef resultText As String) As Boolean
        If objInv.ApprovePODocumentData(docData, resultText) Then
            Return True
        Else
            Return False
        End If
    End Function

    Function ApproveDocument(ByRef docData As POSInventoryPOROModule.Document_Data, ByVal staffId As Integer, ByRef resultText As String) As Boolean
        If objInv.ApprovePODocumentData(docData, staffId, resultText) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Asks the module for the working document of this staff member and document type. A found
    ''' document with status 0 is cancelled at once and rendered. On success the hidden fields are
    ''' set to its ids; on failure the caller's docData is left as it was.
    ''' </summary>
    Function CheckDocument(ByVal StaffID As Integer, ByRef resultText As String, ByRef foundDocument As Boolean, ByRef docData As POSInventoryPOROModule.Document_Data) As Boolean


        If objInv.SearchWorkingDocumentForThisStaff(StaffID, PurcahseRequestID, foundDocument, docData, resultText) Then
            If docData.DocumentStatus = 0 Then
                objInv.CancelDocument(docData, resultText)
                Call ShowReport(docData, FocusControl.Initail)
            End If
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function

#Region "Function follow DLL"
    ''' <summary>
    ''' Reloads the document from the query ids first, so the line is added to the current stored
    ''' state rather than to an older copy.
    ''' </summary>
    Function AddMaterialInDocDetial(ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
            If objInv.AddDocDetailForRODocument(docData, materialId, Amount, UnitId, price, discountAmount, discountPercent, vatType, resultText) = False Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' indexList is a position in DocDetailList taken from hdfIndexList. It only points at the same
    ''' line while the reloaded list keeps the order ShowReport rendered.
    ''' </summary>
    Function UpdateMaterialInDocDetial(ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByVal price As Decimal, ByVal discountAmount As Decimal, ByVal discountPercent As Decimal, ByVal vatType As Integer, ByRef resultText As String) As Boolean

        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
            If objInv.UpdateDocDetailForRODocument(docData, indexList, materialId, Amount, UnitId, price, discountAmount, discountPercent, vatType, resultText) = False Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes every DocDetailID in the array from the reloaded document in one module call.
    ''' </summary>
    Function DeleteMaterialInDocDetail(ByVal docDetailId() As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), CInt(Request.QueryString("OldDocumentShopID")), CInt(Request.QueryString("OldDocumentID")), resultText) Then
            If objInv.DeleteDocDetail(docDetailId, docData, resultText) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

#Region "Search and LoadNewDocument"
    ''' <summary>
    ''' Takes the shop id first and the document id second, while the module call takes the document
    ''' id first. On failure the hidden fields fall back to the old ids and resultText is shown in a
    ''' browser alert. Absent Old ids in the query convert to 0.
    ''' </summary>
    Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = oldDocID
            hdfDocumentShopID.Value = oldShopID
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & resultText & "');", True)
            Return False
        End If

    End Function
#End Region

#Region "Panel Button"
    ''' <summary>
    ''' Both connections are closed at the end of every request; the remote one may never have been
    ''' opened.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
        objCnnHQ.Close()
    End Sub

    ''' <summary>
    ''' Creates a new document for the selected inventory and redirects to Action=1. On failure it
    ''' shows the message and falls back to the staff member's working document.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateDocument.ServerClick
        If checkConHQ = True Then
            Dim resultText As String = ""
            If CreateNewDocument(resultText) Then
                Response.Redirect("PurcahseRequest.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            Else
                msgResponse.Text = resultText
                Dim foundDocument As Boolean = False
                Call CheckDocument(staffID, resultText, foundDocument, docData)
                Call DisableButton(docData)
                Call ShowReport(docData, FocusControl.Initail)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the header. The document date must be a real date: year 2024, month 2, day 30 makes
    ''' the DateTime constructor throw, which shows an alert and stops. On success it redirects to
    ''' Action=2 for line editing.
    ''' </summary>
    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.ServerClick
        If checkConHQ = True Then
            Dim resultText As String = ""

            Dim DocumentDate As New DateTime

            Try
                DocumentDate = New DateTime(CInt(RdoDocs_DdlYear.SelectedValue), CInt(RdoDocs_DdlMonth.SelectedValue), CInt(RdoDocs_DdlDay.SelectedValue))

            Catch ex As Exception
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "AlertDocDate", "alert('! ตรวจสอบการเลือกวันที่เอกสารใหม่อีกครั้ง');", True)
                RdoDocs_DdlDay.Focus()
                Exit Sub

            End Try

            Dim shopId As Integer = 0
            Dim docId As Integer = 0
            ' Without Action, or with Action=1, the document ids come from the hidden fields;
            ' other Actions use the DocumentID and DocumentShopID query values.
            If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then
                Dim DueDate As New DateTime
                ' A due date is built only when day, month and year all have a selection other
                ' than -1. The chosen hour and minute are added, and an impossible date stops the
                ' save with an alert.
                If CDbl(RdoDues_DdlDay.SelectedValue) > -1 And CDbl(RdoDues_DdlMonth.SelectedValue) > -1 And CDbl(RdoDues_DdlYear.SelectedValue) > -1 Then
                    Try
                        DueDate = New DateTime(CInt(RdoDues_DdlYear.SelectedValue), CInt(RdoDues_DdlMonth.SelectedValue), CInt(RdoDues_DdlDay.SelectedValue), CInt(ddlHourFromTime.SelectedValue), CInt(ddlMinuteFromTime.SelectedValue), 0)
                    Catch ex As Exception
                        Page.ClientScript.RegisterStartupScript(Me.GetType(), "AlertDueDate", "alert('! ตรวจสอบการเลือกวันที่ครบกำหนดใหม่อีกครั้ง');", True)
                        RdoDues_DdlDay.Focus()
                        Exit Sub
                    End Try
                Else
                    DueDate = Nothing
                End If
                ' Account id 0 ("Select:") or an empty account list makes the selected inventory
                ' id stand in as the vendor shop id passed to the save.
                Dim Accountdata As Integer = 0
                If ddlAccountData.Items.Count > 0 Then
                    If CDbl(ddlAccountData.SelectedValue) = 0 Then
                        Accountdata = ddlInv.SelectedValue
                    Else
                        Accountdata = ddlAccountData.SelectedValue
                    End If
                Else
                    Accountdata = ddlInv.SelectedValue
                End If
                If LoadNewDocument(CInt(hdfDocumentShopID.Value), CInt(hdfDocumentID.Value), 0, 0, resultText) Then
                    Dim note As String = ""
                    Dim invoiceNo As String = ""
                    Dim creditDay As Integer = 0
                    If IsNumeric(txtDay.Text) Then
                        creditDay = CInt(txtDay.Text)
                    Else
                        creditDay = 0
                    End If
                    ' Single quotes and equals signs are removed from the note and invoice text
                    ' before they are saved.
                    note = (txtNote.Text.Replace("'", "")).Replace("=", "")
                    invoiceNo = (txtInvoice.Text.Replace("'", "")).Replace("=", "")
                    docId = docData.DocumentID
                    shopId = docData.DocumentShopID

                    ' On this path the selected inventory is saved as the document's inventory;
                    ' the other path below saves the shop id from the query instead.
                    If SaveDocument(ddlInv.SelectedValue, DocumentDate, ddlVendor.SelectedValue, ddlVendorGroup.SelectedValue, Accountdata, note, invoiceNo, ddlTermOfPayment.SelectedValue, creditDay, DueDate, resultText) = False Then
                        msgResponse.Text = resultText
                        Dim foundDocument As Boolean = False
                        Call CheckDocument(staffID, resultText, foundDocument, docData)
                        Call DisableButton(docData)
                        Call ShowReport(docData, FocusControl.Initail)
                    Else
                        Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                    End If

                End If
            Else
                If (Not Request.QueryString("DocumentID") Is Nothing) Then
                    docId = CInt(Request.QueryString("DocumentID"))
                End If
                If Not Request.QueryString("DocumentShopID") Is Nothing Then
                    shopId = CInt(Request.QueryString("DocumentShopID"))
                End If
                If LoadNewDocument(shopId, docId, 0, 0, resultText) Then
                    Dim DueDate As New DateTime
                    Dim creditDay As Integer = 0
                    If IsNumeric(txtDay.Text) Then
                        creditDay = CInt(txtDay.Text)
                    End If
                    If CDbl(RdoDues_DdlDay.SelectedValue) > -1 And CDbl(RdoDues_DdlMonth.SelectedValue) > -1 And CDbl(RdoDues_DdlYear.SelectedValue) > -1 Then
                        Try

                            DueDate = New DateTime(CInt(RdoDues_DdlYear.SelectedValue), CInt(RdoDues_DdlMonth.SelectedValue), CInt(RdoDues_DdlDay.SelectedValue), CInt(ddlHourFromTime.SelectedValue), CInt(ddlMinuteFromTime.SelectedValue), 0)

                        Catch ex As Exception
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "AlertDueDate", "alert('! ตรวจสอบการเลือกวันที่ครบกำหนดใหม่อีกครั้ง');", True)
                            RdoDues_DdlDay.Focus()
                            Exit Sub
                        End Try
                    Else
                        DueDate = Nothing
                    End If
                    Dim Accountdata As Integer = 0
                    If ddlAccountData.Items.Count > 0 Then
                        If CDbl(ddlAccountData.SelectedValue) = 0 Then
                            Accountdata = ddlInv.SelectedValue
                        Else
                            Accountdata = ddlAccountData.SelectedValue
                        End If
                    Else
                        Accountdata = ddlInv.SelectedValue
                    End If

                    If SaveDocument(shopId, DocumentDate, ddlVendor.SelectedValue, ddlVendorGroup.SelectedValue, Accountdata, (txtNote.Text.Replace("'", "")).Replace("=", ""), (txtInvoice.Text.Replace("'", "")).Replace("=", ""), ddlTermOfPayment.SelectedValue, creditDay, DueDate, resultText) = False Then
                        msgResponse.Text = resultText
                        Dim foundDocument As Boolean = False
                        Call CheckDocument(staffID, resultText, foundDocument, docData)
                        Call DisableButton(docData)
                        Call ShowReport(docData, FocusControl.Initail)
                    Else

                        Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)

                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the vendor list for the new group, so the previous vendor selection is lost.
    ''' </summary>
    Protected Sub ddlVendorGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlVendorGroup.SelectedIndexChanged

        Call ShowVendor(ddlVendorGroup.SelectedValue, InvId)
    End Sub

    Protected Sub ddlVendor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlVendor.SelectedIndexChanged
        'auto select term of payment an create credit day
        Call ShowVendorInfo(ddlVendor.SelectedValue)
    End Sub

    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSeachDocument.ServerClick
        If checkConHQ = True Then
            Dim displayMsg As String = ""
            ' The pop-up gets the current document ids so the search page can identify where it
            ' was opened from.
            displayMsg = "window.open('SearchDocument.aspx?RequestFormID=PurcahseRequest&documenttypeid=" & PurcahseRequestID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "','_blank','width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1')"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
        End If
    End Sub

#End Region

#Region "Panel Material"


    ''' <summary>
    ''' These text-change handlers only pass on which input changed; the shared methods reload the
    ''' document and redo the calculation.
    ''' </summary>
    Protected Sub txtCode_TextChanged(sender As Object, e As EventArgs) Handles txtCode.TextChanged
        Call InitailMaterialInControl(FocusControl.Code)
    End Sub

    Protected Sub txtAmount_TextChanged(sender As Object, e As EventArgs) Handles txtAmount.TextChanged
        Call SetMaterialInControl(FocusControl.Amount, txtCode.Text, False)
    End Sub

    Protected Sub txtPricePerUnit_TextChanged(sender As Object, e As EventArgs) Handles txtPricePerUnit.TextChanged
        Call SetMaterialInControl(FocusControl.Price, txtCode.Text, False)
    End Sub

    Protected Sub txtDiscount_TextChanged(sender As Object, e As EventArgs) Handles txtDiscount.TextChanged
        Call SetMaterialInControl(FocusControl.Discount, txtCode.Text, False)
    End Sub

    Protected Sub ddlDiscount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlDiscount.SelectedIndexChanged
        Call SetMaterialInControl(FocusControl.isDiscount, txtCode.Text, False)
    End Sub

    Protected Sub ddlVAT_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlVAT.SelectedIndexChanged
        Call SetMaterialInControl(FocusControl.VAT, txtCode.Text, False)
    End Sub

    ''' <summary>
    ''' Saves the editor line. The discount box is treated as a percent when ddlDiscount is 2 and as
    ''' an amount otherwise, and non-numeric boxes count as 0. Action=2 adds a line and Action=3
    ''' updates the line at hdfIndexList, then the page redirects to Action=2 so the editor is empty
    ''' again.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(sender As Object, e As EventArgs) Handles btnSaveMaterial.ServerClick
        Try
            If checkConHQ = True Then
                Dim resultText As String = ""
                Dim amount As Decimal = 0
                Dim price As Decimal = 0
                Dim discountAmount As Decimal = 0
                Dim discountPercent As Decimal = 0
                If IsNumeric(txtAmount.Text) Then
                    amount = CDec(txtAmount.Text)
                End If
                If IsNumeric(txtPricePerUnit.Text) Then
                    price = CDec(txtPricePerUnit.Text)
                End If
                If ddlDiscount.SelectedValue = 2 Then
                    If IsNumeric(txtDiscount.Text) Then
                        discountPercent = CDec(txtDiscount.Text)
                    End If
                Else
                    If IsNumeric(txtDiscount.Text) Then
                        discountAmount = CDec(txtDiscount.Text)
                    End If
                End If

                If CDbl(Request.QueryString("Action")) = 2 Then
                    If AddMaterialInDocDetial(CInt(hdfMaterialID.Value), amount, CInt(ddlUnit.SelectedValue), price, discountAmount, discountPercent, CInt(ddlVAT.SelectedValue), resultText) Then
                        Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        msgResponse.Text = resultText
                        Dim foundDocument As Boolean = False
                        Call CheckDocument(staffID, resultText, foundDocument, docData)
                        Call DisableButton(docData)
                        Call ShowReport(docData, FocusControl.Initail)
                    End If
                ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                    If UpdateMaterialInDocDetial(CInt(hdfIndexList.Value), CInt(hdfMaterialID.Value), amount, CInt(ddlUnit.SelectedValue), price, discountAmount, discountPercent, CInt(ddlVAT.SelectedValue), resultText) Then
                        Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        msgResponse.Text = resultText
                        Dim foundDocument As Boolean = False
                        Call CheckDocument(staffID, resultText, foundDocument, docData)
                        Call DisableButton(docData)
                        Call ShowReport(docData, FocusControl.Initail)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception from parsing or saving is shown as its raw message in the page label.
            msgResponse.Text = ex.Message
        End Try
    End Sub
    Protected Sub btnCancelMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelMaterial.ServerClick
        If checkConHQ = True Then
            Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
        End If

    End Sub
    ''' <summary>
    ''' Deletes the ticked lines. The browser posts every checked "chk" box under one name, so the
    ''' form value is a comma-separated id list. Example: "12,15" becomes {12, 15}. With nothing
    ''' ticked the page just redirects back.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.ServerClick
        If checkConHQ = True Then
            Dim chklist As String = ""
            Dim resultText As String = ""
            chklist = Request.Form("chk")
            Dim documentDetailIdStr As String = ""
            If chklist <> "" Then
                documentDetailIdStr = chklist
                Dim multidocumentDetailId() As String
                Dim documentDetailId() As Integer

                If documentDetailIdStr.IndexOf(",") >= 0 Then
                    multidocumentDetailId = documentDetailIdStr.Split(",")
                    documentDetailId = New Integer() {}
                    For i As Integer = 0 To multidocumentDetailId.Length - 1
                        ' Grows the array by one slot for each id before storing it at the end, so
                        ' the ids keep the order in which they were posted.
                        ReDim Preserve documentDetailId(documentDetailId.Length)
                        documentDetailId(documentDetailId.Length - 1) = CInt(multidocumentDetailId(i))
                    Next
                Else
                    documentDetailId = New Integer() {}
                    ReDim Preserve documentDetailId(documentDetailId.Length)
                    documentDetailId(documentDetailId.Length - 1) = CInt(documentDetailIdStr)
                End If
                If documentDetailId.Count > 0 Then
                    If CDbl(Request.QueryString("Action")) = 2 Then
                        If DeleteMaterialInDocDetail(documentDetailId, resultText) Then
                            Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                        Else
                            msgResponse.Text = resultText
                            Dim foundDocument As Boolean = False
                            Call CheckDocument(staffID, resultText, foundDocument, docData)
                            Call DisableButton(docData)
                            Call ShowReport(docData, FocusControl.Initail)
                        End If
                    ElseIf CDbl(Request.QueryString("Action")) = 3 Then
                        If DeleteMaterialInDocDetail(documentDetailId, resultText) Then
                            Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                        Else
                            msgResponse.Text = resultText
                            Dim foundDocument As Boolean = False
                            Call CheckDocument(staffID, resultText, foundDocument, docData)
                            Call DisableButton(docData)
                            Call ShowReport(docData, FocusControl.Initail)
                        End If
                    End If
                End If
            Else
                Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            End If

        End If
    End Sub

    Protected Sub btnCreateDocumentfromTemplate_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateDocumentfromTemplate.ServerClick
        If checkConHQ = True Then
            Dim displayMsg As String = ""
            ' The URL carries Action=5, the value Page_Load handles by creating a document from a
            ' template, plus the selected inventory as selInvID.
            displayMsg = "window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=PurcahseRequest&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&documenttypeid=" & PurcahseRequestID & pms_url & "','_blank','width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1')"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
        End If
    End Sub
    Protected Sub btnPrint_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.ServerClick
        If checkConHQ = True Then
            Dim displayMsg As String = ""
            ' Opens the purchase report for the current document ids in a new window.
            displayMsg = "window.open('Report/CRReportPurchase.aspx?DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&documenttypeid=" & PurcahseRequestID & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
        End If
    End Sub

    Protected Sub btnSearchMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchMaterial.ServerClick
        If checkConHQ = True Then
            Dim displayMsg As String = ""
            ' The Action value from the query is JavaScript-string-encoded before it is placed
            ' inside the quoted URL.
            displayMsg = "window.open('SearchMaterials.aspx?Action=" & HttpUtility.JavaScriptStringEncode(Request.QueryString("Action")) & "&RequestFormID=PurcahseRequest&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
        End If
    End Sub

    Protected Sub btnSearchVendor_Click(sender As Object, e As EventArgs) Handles btnSearchVendor.Click
        Dim displayMsg As String = ""
        Dim Action As Integer
        ' With no Action in the query the vendor search pop-up receives Action=1.
        If Not Request.QueryString("Action") Is Nothing Then
            Action = CInt(Request.QueryString("Action"))
        Else
            Action = 1
        End If
        displayMsg = "window.open('SearchVendors.aspx?Action=" & Action & "&RequestFormID=PurcahseRequest&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
    End Sub
#End Region

#Region "Permission Document"
    ''' <summary>
    ''' Accepts the user name and password when a staffs row with that code and the SHA1 hash of the
    ''' password has a role granted the permission item. On success approveStaffId is set to that
    ''' row's staffid.
    ''' </summary>
    Function CheckPermisionDocument(ByVal permissionId As PermissionID, ByVal userName As String, ByVal password As String, ByRef approveStaffId As Integer) As Boolean
        Dim sSQL As String = ""
        Dim staffTable As DataTable = New DataTable()
        Dim newPassword As String = FormsAuthentication.HashPasswordForStoringInConfigFile(password, "SHA1")
        ' The user name has its quotes removed and is escaped with MySqlHelper.EscapeString before
        ' it goes into the SQL text.
        sSQL = "SELECT * FROM staffpermission AS sp INNER JOIN staffs AS s ON sp.staffroleid=s.staffroleid  WHERE sp.permissionitemid=" & permissionId & " AND staffcode='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(userName.Replace("'", "")) & "' AND staffpassword='" & newPassword & "'"
        staffTable = objDB.List(sSQL, objCnn)
        If staffTable.Rows.Count > 0 Then
            approveStaffId = staffTable.Rows(0)("staffid")
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Checks the approver's credentials, reloads the current document and approves it in that
    ''' staff member's name. The result is returned as a JSON ResultsData string, and btnAppove
    ''' deserializes it again.
    ''' </summary>
    <WebMethod()> _
    Public Function ApproveDocumentByStaff(ByVal txtUser As String, ByVal txtPass As String) As String
        Dim msgResponse As String = ""
        Dim response As ResultsData = New ResultsData
        Dim js As JavaScriptSerializer = New JavaScriptSerializer()
        Dim approveStaffId As Integer = 0
        Try
            If CheckPermisionDocument(PermissionID.Approve, txtUser, txtPass, approveStaffId) = True Then
                Dim documentId As Integer = 0
                Dim shopId As Integer = 0
                ' Without Action, or with Action=1, the ids come from the hidden fields; otherwise
                ' they come from the query, as in btnSave.
                If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then
                    documentId = CInt(hdfDocumentID.Value)
                    shopId = CInt(hdfDocumentShopID.Value)
                Else
                    If (Not Request.QueryString("DocumentID") Is Nothing) Then
                        documentId = CInt(Request.QueryString("DocumentID"))
                    End If
                    If Not Request.QueryString("DocumentShopID") Is Nothing Then
                        shopId = CInt(Request.QueryString("DocumentShopID"))
                    End If
                End If
                If LoadNewDocument(shopId, documentId, 0, 0, msgResponse) Then
                    ' A document with no lines is refused. The message is whatever the successful
                    ' load left in msgResponse.
                    If docData.DocDetailList.Count > 0 Then
                        If ApproveDocument(docData, approveStaffId, msgResponse) Then
                            response.Status = True
                            response.ResultText = ""
                        Else
                            response.Status = False
                            response.ResultText = msgResponse
                        End If
                    Else
                        response.Status = False
                        response.ResultText = msgResponse
                    End If
                End If
            Else
                response.Status = False
                response.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
            End If
        Catch ex As Exception
            response.Status = False
            response.ResultText = "ตรวจสอบสิทธิที่ใช้งานการอนุมัติเอกสารใหม่อีกครั้ง."
        End Try
        Return js.Serialize(response)
    End Function
#End Region

    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnAppove.ServerClick
        If checkConHQ = True Then
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            ' The approver's credentials are read from the posted txtApproveUser and
            ' txtApprovePassword form fields, not from server controls.
            Dim result As ResultsData = js.Deserialize(Of ResultsData)(ApproveDocumentByStaff(Request.Form("txtApproveUser"), Request.Form("txtApprovePassword")))
            If result.Status = True Then
                Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            Else
                msgResponse.Text = result.ResultText
            End If
        End If
    End Sub

    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelDocment.ServerClick
        If checkConHQ = True Then
            Dim resultText As String = ""
            ' AndAlso stops the cancel from running when the reload fails; resultText then holds
            ' the load error.
            If LoadNewDocument(CInt(hdfDocumentShopID.Value), CInt(hdfDocumentID.Value), 0, 0, resultText) AndAlso CancelDocment(docData, resultText) Then
                Response.Redirect("PurcahseRequest.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            Else
                msgResponse.Text = resultText
            End If
        End If
    End Sub

    Protected Sub btnEditDocumentfromTemplate_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnEditDocumentfromTemplate.ServerClick
        Dim displayMsg As String = ""
        ' Action=6 in this URL is the value Page_Load handles by copying a document through
        ' CopyPODocument.
        displayMsg = "window.open('DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=PurcahseRequest&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&documenttypeid=" & PurcahseRequestID & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
    End Sub

    Protected Sub btnSendPoToSPA_ServerClick(sender As Object, e As EventArgs) Handles btnSendPoToSPA.ServerClick
        Dim displayMsg As String = ""
        ' Opens the EDI page with the same identity suffix as the rest of the page.
        displayMsg = "window.open('EDI.aspx?a=0" + pms_url + "&ROPOAction=1','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", displayMsg, True)
    End Sub

    ''' <summary>
    ''' Reloads the document and rebuilds the unit list with FocusControl.Unit. The price box then
    ''' takes the chosen unit's default price when that price is above zero; the line total is not
    ''' recomputed here. Example: switching to unit 7 with default price 10 writes 10 in the
    ''' currency format.
    ''' </summary>
    Protected Sub ddlUnit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlUnit.SelectedIndexChanged
        Dim resultText As String = ""
        Dim docId As Integer = 0
        Dim shopId As Integer = 0
        If Request.QueryString("Action") Is Nothing Or CDbl(Request.QueryString("Action")) = 1 Then
            docId = CInt(hdfDocumentID.Value)
            shopId = CInt(hdfDocumentShopID.Value)
        Else
            If (Not Request.QueryString("DocumentID") Is Nothing) Then
                docId = CInt(Request.QueryString("DocumentID"))
            End If
            If Not Request.QueryString("DocumentShopID") Is Nothing Then
                shopId = CInt(Request.QueryString("DocumentShopID"))
            End If
        End If
        If LoadNewDocument(shopId, docId, 0, 0, resultText) Then
            ' hdfDocDetailID and hdfMaterialID come from the last UnitName call, so the unit list
            ' is built for the same material and line as before the postback.
            Call UnitName(docData, FocusControl.Unit, CInt(hdfDocDetailID.Value), CInt(hdfMaterialID.Value), CInt(ddlUnit.SelectedValue), CInt(Request.QueryString("DocumentShopID")))
        End If

    End Sub

End Class
