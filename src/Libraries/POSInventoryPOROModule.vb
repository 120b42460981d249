Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' Filled by LoadDoc; it stays 0 when the document type has no property row.
    ''' </summary>
    Public Class DocumentTypeProperty_Data
        Public NewDocumentOnlyFromTemplate As Integer
    End Class

    Public Class TemplateLockProperty_Data
        ''' <summary>
        ''' A value of 1 makes AddDocDetailForRODocument refuse new lines; it is 0 when the document
        ''' has no template.
        ''' </summary>
        Public LockAddNewDocDetail As Integer
    End Class

    Public Class DocSummary_Data
        ''' <summary>
        ''' Totals that LoadDoc builds over the lines; they are never read from the database.
        ''' </summary>
        Public SubTotal, Discount, NetPrice, TotalVAT As Decimal
    End Class

    Public Class DocDetail_Data
        Public DocDetailID, MaterialID, UnitID, MaterialVATType As Integer
        Public MaterialCode As String = "", MaterialName As String = "", UnitName As String = ""
        ''' <summary>
        ''' Amount through DiscountPercent are stored columns; MaterialDiscount, MaterialVAT and
        ''' MaterialNetPrice are worked out by LineFigures on each load.
        ''' </summary>
        Public Amount, PricePerUnit, DiscountAmount, DiscountPercent, MaterialDiscount, MaterialVAT, MaterialNetPrice As Decimal
    End Class

    Public Class Document_Data
        Public DocumentID, DocumentShopID, DocumentTypeID As Integer
        ''' <summary>
        ''' Stays -1 until LoadDoc fills it, which is a value outside the status codes 0 to 4 and
        ''' 99.
        ''' </summary>
        Public DocumentStatus As Integer = -1
        Public DocumentTypeName As String = "", DocumentNumber As String = "", InvoiceRef As String = "", DocumentNote As String = ""
        ''' <summary>
        ''' Nothing (Date.MinValue) stands for a NULL column.
        ''' </summary>
        Public DocumentDate, DueDate As Date
        ''' <summary>
        ''' VendorGroupShopID is read from and written to the VendorShopID column.
        ''' </summary>
        Public InventoryID, VendorGroupID, VendorGroupShopID, VendorID, TermOfPayment, CreditDay, InsertStaffID, UpdateStaffID,
               ApproveDocStaffID, CancelStaffID, TemplateID, TemplateShopID As Integer
        Public DocumentTypeProperty As New DocumentTypeProperty_Data
        Public TemplateLockProperty As New TemplateLockProperty_Data
        Public DocSummary As New DocSummary_Data
        ''' <summary>
        ''' Lines are kept in DocDetailID order, the order that positions in
        ''' UpdateDocDetailForRODocument refer to.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String = ""
    End Class

    Public Class ListVendorGroup_Data
        Public VendorGroupID As Integer
        Public VendorGroupName As String = ""
    End Class

    Public Class ListVendorDetail_Data
        Public VendorID As Integer
        Public VendorName As String = ""
    End Class

    Public Class ListMaterialDetail_Data
        Public MaterialID, MaterialTaxType As Integer
        Public MaterialCode As String = "", MaterialName As String = ""
        Public AddAmount As Decimal
    End Class

    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String = ""
        Public DefaultPrice As Decimal
        Public IsDefault As Boolean
    End Class

    ''' <summary>Purchase documents (header, lines, figures) kept in the database of the given connection.</summary>
    Public Class POSInventoryPOROModule
        Private ReadOnly db As CDBUtil
        Private ReadOnly cnn As MySqlConnection
        Private ReadOnly staffID As Integer
        ''' <summary>
        ''' A column list shared by three inserts; the VALUES or SELECT appended to it must give
        ''' these nine values in this order.
        ''' </summary>
        Private Const InsertDetail As String = "INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitLargeID, Amount, PricePerUnit, DiscountAmount, DiscountPercent, VATType) "

        ''' <summary>
        ''' Every query runs on cnn, and staffID is recorded as the acting staff and used for the
        ''' permission checks.
        ''' </summary>
        Public Sub New(db As CDBUtil, cnn As MySqlConnection, staffID As Integer, inventoryID As Integer, langID As Integer)
            Me.db = db
            Me.cnn = cnn
            Me.staffID = staffID
        End Sub

        Public ReadOnly Property StaffCanPODocument As Boolean
            Get
                ' True when the staff's role holds permission item 18; NewDocument requires it.
                Return HasPermission(18)
            End Get
        End Property

        Public ReadOnly Property StaffCanCancelDocument As Boolean
            Get
                ' Permission item 20; CancelDocument requires it only for documents in status 2, 3
                ' or 4.
                Return HasPermission(20)
            End Get
        End Property

#Region "Lists"
        Public Function ListInventoryName(staffRoleID As Integer, documentTypeID As Integer, ByRef list As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
            list = New List(Of ListInventory_Data)
            ' An unknown document type returns False and leaves the list empty.
            If db.List("SELECT DocumentTypeID FROM documenttype WHERE DocumentTypeID=@p0", cnn, documentTypeID).Rows.Count = 0 Then
                resultText = "Document type not found."
                Return False
            End If
            ' Only shops flagged IsInventory and linked to the role are listed; an empty list
            ' still returns True.
            For Each r As DataRow In db.List("SELECT s.ShopID, s.ShopName FROM shops s INNER JOIN staffroleinventory sr ON sr.ShopID=s.ShopID " &
                                             "WHERE sr.StaffRoleID=@p0 AND s.IsInventory=1 ORDER BY s.ShopID", cnn, staffRoleID).Rows
                list.Add(New ListInventory_Data With {.InventoryID = ToInt(r("ShopID")), .InventoryName = ToStr(r("ShopName"))})
            Next
            resultText = ""
            Return True
        End Function

        Public Function Vendor_ListVendorGroup(ByRef list As List(Of ListVendorGroup_Data), ByRef resultText As String) As Boolean
            list = New List(Of ListVendorGroup_Data)
            For Each r As DataRow In db.List("SELECT VendorGroupID, VendorGroupName FROM vendorgroup ORDER BY VendorGroupID", cnn).Rows
                list.Add(New ListVendorGroup_Data With {.VendorGroupID = ToInt(r("VendorGroupID")), .VendorGroupName = ToStr(r("VendorGroupName"))})
            Next
            resultText = ""
            Return True
        End Function

        Public Function Vendor_ListVendor(vendorGroupID As Integer, vendorShopID As Integer, ByRef list As List(Of ListVendorDetail_Data), ByRef resultText As String) As Boolean
            list = New List(Of ListVendorDetail_Data)
            ' A vendor must match both the group and the shop.
            For Each r As DataRow In db.List("SELECT VendorID, VendorName FROM vendors WHERE VendorGroupID=@p0 AND ShopID=@p1 ORDER BY VendorID", cnn, vendorGroupID, vendorShopID).Rows
                list.Add(New ListVendorDetail_Data With {.VendorID = ToInt(r("VendorID")), .VendorName = ToStr(r("VendorName"))})
            Next
            resultText = ""
            Return True
        End Function

        Public Function Material_GetMaterialByCode(materialCode As String, doc As Document_Data, ByRef list As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            list = New List(Of ListMaterialDetail_Data)
            ' Uses an exact code match, and a Nothing code is searched as an empty string. Zero or
            ' several rows may come back, and the function always returns True.
            For Each r As DataRow In db.List("SELECT MaterialID, MaterialCode, MaterialName, AddAmount, MaterialTaxType FROM materials WHERE MaterialCode=@p0", cnn, If(materialCode, "")).Rows
                list.Add(New ListMaterialDetail_Data With {.MaterialID = ToInt(r("MaterialID")), .MaterialCode = ToStr(r("MaterialCode")),
                    .MaterialName = ToStr(r("MaterialName")), .AddAmount = ToDec(r("AddAmount")), .MaterialTaxType = ToInt(r("MaterialTaxType"))})
            Next
            resultText = ""
            Return True
        End Function

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(doc As Document_Data, docDetailID As Integer, materialID As Integer, forEdit As Boolean, shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim list As New List(Of MaterialUnitForDocDetail_Data)
            ' Returns every unit of the material in UnitLargeID order; IsDefault is true for any
            ' nonzero stored value.
            For Each r As DataRow In db.List("SELECT UnitLargeID, UnitLargeName, DefaultPrice, IsDefault FROM materialunit WHERE MaterialID=@p0 ORDER BY UnitLargeID", cnn, materialID).Rows
                list.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = ToInt(r("UnitLargeID")), .UnitLargeName = ToStr(r("UnitLargeName")),
                    .DefaultPrice = ToDec(r("DefaultPrice")), .IsDefault = ToInt(r("IsDefault")) <> 0})
            Next
            Return list
        End Function
#End Region

#Region "Documents"
        Public Function NewPODirectRODocument(documentTypeID As Integer, inventoryID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Uses today's date and template 0 in shop 0, so NewDocument copies no lines.
            Return NewDocument(documentTypeID, inventoryID, Date.Today, 0, 0, doc, resultText)
        End Function

        Public Function NewPODirectRODocumentFromTemplate(documentTypeID As Integer, inventoryID As Integer, documentDate As Date, templateID As Integer, templateShopID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' The template must exist in templateShopID and belong to the same document type, or
            ' nothing is created.
            If db.List("SELECT TemplateID FROM documenttemplate WHERE TemplateID=@p0 AND ShopID=@p1 AND DocumentTypeID=@p2", cnn, templateID, templateShopID, documentTypeID).Rows.Count = 0 Then
                resultText = "Document template not found."
                Return False
            End If
            Return NewDocument(documentTypeID, inventoryID, documentDate, templateID, templateShopID, doc, resultText)
        End Function

        Public Function CloneDocument(documentID As Integer, shopID As Integer, newDocumentStatus As Integer, documentDate As Date, cloneAll As Boolean, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            Dim src As New Document_Data
            ' The source is loaded in full, so its vendor, terms, note, invoice ref and template
            ' carry over; only the status and the date are replaced.
            If Not LoadDoc(documentID, shopID, src, resultText) Then Return False
            src.DocumentStatus = newDocumentStatus
            src.DocumentDate = documentDate
            Dim newID As Integer
            ' InsertDocument gives the copy a new ID and number in the source's shop and records
            ' this staff as creator. It writes no due date and no approve or cancel staff.
            If Not InsertDocument(src, newID, resultText) Then Return False
            ' @p1 serves both as the new lines' ShopID and as the source filter, so the copy stays
            ' in shopID. Lines are copied in DocDetailID order with their stored values.
            db.sqlExecute(InsertDetail &
                          "SELECT @p0, @p1, MaterialID, UnitLargeID, Amount, PricePerUnit, DiscountAmount, DiscountPercent, VATType FROM docdetail " &
                          "WHERE DocumentID=@p2 AND ShopID=@p1 ORDER BY DocDetailID", cnn, newID, shopID, documentID)
            ' Returns the new document, not the source.
            Return LoadDoc(newID, shopID, doc, resultText)
        End Function

        Public Function SavePODocumentDataIntoDB(ByRef doc As Document_Data, inventoryID As Integer, documentDate As Date, termOfPayment As Integer, creditDay As Integer, dueDate As Date,
                                                 vendorID As Integer, vendorGroupID As Integer, vendorShopID As Integer, note As String, invoiceRef As String, ByRef resultText As String) As Boolean
            ' The fresh reload refuses a document that is no longer in status 0 or 1, even when
            ' the caller's copy is stale.
            If Not ReloadEditable(doc, resultText) Then Return False
            ' Writes status 1, so a temporary document becomes working on its first save, and
            ' approval requires that status.
            db.sqlExecute("UPDATE document SET InventoryID=@p0, DocumentDate=@p1, TermOfPayment=@p2, CreditDay=@p3, DueDate=@p4, VendorID=@p5, VendorGroupID=@p6, " &
                          "VendorShopID=@p7, DocumentNote=@p8, InvoiceRef=@p9, DocumentStatus=1, UpdateStaffID=@p10, UpdateDate=NOW() WHERE DocumentID=@p11 AND ShopID=@p12", cnn,
                          inventoryID, documentDate, termOfPayment, creditDay, If(dueDate = Nothing, CObj(DBNull.Value), CObj(dueDate)), vendorID, vendorGroupID,
                          vendorShopID, If(note, ""), If(invoiceRef, ""), staffID, doc.DocumentID, doc.DocumentShopID)
            ' Reloads, so doc carries the stored values and the recomputed figures.
            Return Reload(doc, resultText)
        End Function

        Public Function ApprovePODocumentData(ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Approves in the name of the module's own staff.
            Return ApprovePODocumentData(doc, staffID, resultText)
        End Function

        Public Function ApprovePODocumentData(ByRef doc As Document_Data, approveStaffID As Integer, ByRef resultText As String) As Boolean
            If Not Reload(doc, resultText) Then Return False
            ' Checked on the fresh copy, where only status 1 passes, so a temporary document must
            ' be saved before it can be approved.
            If doc.DocumentStatus <> 1 Then
                resultText = "Only a working document can be approved."
                Return False
            End If
            ' A document without lines cannot be approved.
            If doc.DocDetailList.Count = 0 Then
                resultText = "This document has no material lines."
                Return False
            End If
            db.sqlExecute("UPDATE document SET DocumentStatus=2, ApproveStaffID=@p0, ApproveDate=NOW() WHERE DocumentID=@p1 AND ShopID=@p2", cnn, approveStaffID, doc.DocumentID, doc.DocumentShopID)
            Return Reload(doc, resultText)
        End Function

        Public Function CancelDocument(ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            If Not Reload(doc, resultText) Then Return False
            Select Case doc.DocumentStatus
                ' Temporary and working documents are cancelled without a permission check.
                Case 0, 1
                Case 2, 3, 4
                    If Not StaffCanCancelDocument Then
                        resultText = "You have no permission to cancel this document."
                        Return False
                    End If
                ' Status 99 and any unknown code end up here.
                Case Else
                    resultText = "This document is already cancelled."
                    Return False
            End Select
            db.sqlExecute("UPDATE document SET DocumentStatus=99, CancelStaffID=@p0, CancelDate=NOW() WHERE DocumentID=@p1 AND ShopID=@p2", cnn, staffID, doc.DocumentID, doc.DocumentShopID)
            Return Reload(doc, resultText)
        End Function

        Public Function SearchWorkingDocumentForThisStaff(staffID As Integer, documentTypeID As Integer, ByRef foundDocument As Boolean, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Picks the newest document by insert time, with ties going to the higher DocumentID;
            ' staffID here is the parameter, not the module's field.
            Dim t As DataTable = db.List("SELECT DocumentID, ShopID FROM document WHERE InsertStaffID=@p0 AND DocumentTypeID=@p1 AND DocumentStatus IN (0,1) " &
                                        "ORDER BY InsertDate DESC, DocumentID DESC LIMIT 1", cnn, staffID, documentTypeID)
            foundDocument = t.Rows.Count > 0
            If Not foundDocument Then
                ' On a miss, doc is replaced by an empty object, so callers should test
                ' foundDocument or the result.
                doc = New Document_Data
                resultText = "No working document found."
                Return False
            End If
            Return LoadDoc(ToInt(t.Rows(0)("DocumentID")), ToInt(t.Rows(0)("ShopID")), doc, resultText)
        End Function

        Public Function LoadDocumentDetail(documentID As Integer, shopID As Integer, loadAll As Boolean, oldDocumentID As Integer, oldShopID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Loads by documentID and shopID alone.
            Return LoadDoc(documentID, shopID, doc, resultText)
        End Function
#End Region

#Region "Lines"
        Public Function AddDocDetailForRODocument(ByRef doc As Document_Data, materialID As Integer, amount As Decimal, unitID As Integer, price As Decimal,
                                                  discountAmount As Decimal, discountPercent As Decimal, vatType As Integer, ByRef resultText As String) As Boolean
            ' The checks run in order: editable status, template lock, then material and unit. The
            ' first failure returns with its message, and nothing is written.
            If Not ReloadEditable(doc, resultText) Then Return False
            If doc.TemplateLockProperty.LockAddNewDocDetail = 1 Then
                resultText = "The template of this document does not allow new material lines."
                Return False
            End If
            If Not CheckMaterialUnit(materialID, unitID, resultText) Then Return False
            ' Adding the same material twice gives two lines; nothing merges them.
            db.sqlExecute(InsertDetail &
                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", cnn,
                          doc.DocumentID, doc.DocumentShopID, materialID, unitID, amount, price, discountAmount, discountPercent, vatType)
            Return Reload(doc, resultText)
        End Function

        Public Function UpdateDocDetailForRODocument(ByRef doc As Document_Data, indexList As Integer, materialID As Integer, amount As Decimal, unitID As Integer, price As Decimal,
                                                     discountAmount As Decimal, discountPercent As Decimal, vatType As Integer, ByRef resultText As String) As Boolean
            If Not ReloadEditable(doc, resultText) Then Return False
            ' indexList is a position in the reloaded list, which is ordered by DocDetailID, and
            ' it is range-checked before use.
            If indexList < 0 OrElse indexList >= doc.DocDetailList.Count Then
                resultText = "Material line not found."
                Return False
            End If
            If Not CheckMaterialUnit(materialID, unitID, resultText) Then Return False
            ' DocumentID and ShopID in the WHERE clause keep the update inside this document.
            db.sqlExecute("UPDATE docdetail SET MaterialID=@p0, UnitLargeID=@p1, Amount=@p2, PricePerUnit=@p3, DiscountAmount=@p4, DiscountPercent=@p5, VATType=@p6 " &
                          "WHERE DocDetailID=@p7 AND DocumentID=@p8 AND ShopID=@p9", cnn, materialID, unitID, amount, price, discountAmount, discountPercent, vatType,
                          doc.DocDetailList(indexList).DocDetailID, doc.DocumentID, doc.DocumentShopID)
            Return Reload(doc, resultText)
        End Function

        Public Function DeleteDocDetail(docDetailIDs() As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            If Not ReloadEditable(doc, resultText) Then Return False
            For Each id As Integer In docDetailIDs
                ' An ID that is not in this document deletes nothing; an empty array only reloads.
                db.sqlExecute("DELETE FROM docdetail WHERE DocDetailID=@p0 AND DocumentID=@p1 AND ShopID=@p2", cnn, id, doc.DocumentID, doc.DocumentShopID)
            Next
            Return Reload(doc, resultText)
        End Function

        ''' <summary>Line total as the page shows it: net price, plus the VAT when it is added (type 2).</summary>
        Public Function CalculateMaterialTotalPrice(amount As Decimal, pricePerUnit As Decimal, discount As Decimal, isDiscountPercent As Boolean, vatType As Integer) As Decimal
            Dim lineDiscount, lineVAT As Decimal
            ' isDiscountPercent routes discount into one of the two slots and zeroes the other,
            ' and VATRate is read on each call. Example: amount 2 at price 50 with a 10 percent
            ' discount, type 2 and rate 7 gives gross 100, discount 10, net 90, VAT 6.30 and a
            ' result of 96.30.
            Dim net As Decimal = LineFigures(amount, pricePerUnit, If(isDiscountPercent, 0D, discount), If(isDiscountPercent, discount, 0D), vatType, VATRate(), lineDiscount, lineVAT)
            Return If(vatType = 2, net + lineVAT, net)
        End Function
#End Region

#Region "Private helpers"
        Private Function HasPermission(permissionItemID As Integer) As Boolean
            ' Permission is checked through the staff's role; any matching row grants it.
            Return db.List("SELECT s.StaffID FROM staffs s INNER JOIN staffpermission p ON p.StaffRoleID=s.StaffRoleID WHERE s.StaffID=@p0 AND p.PermissionItemID=@p1",
                           cnn, staffID, permissionItemID).Rows.Count > 0
        End Function

        Private Function VATRate() As Decimal
            Dim t As DataTable = db.List("SELECT PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=22 AND KeyID=1", cnn)
            ' No rate row means a rate of 0, so every line has VAT 0.
            If t.Rows.Count = 0 Then Return 0D
            ' Parsed with the invariant culture, so a value such as 7.5 reads the same on any
            ' server; a non-numeric value makes Decimal.Parse throw.
            Return Decimal.Parse(ToStr(t.Rows(0)("PropertyValue")), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Returns the net price of a line and gives its discount and VAT (both rounded to 2 decimals).</summary>
        Private Shared Function LineFigures(amount As Decimal, price As Decimal, discountAmount As Decimal, discountPercent As Decimal, vatType As Integer,
                                            rate As Decimal, ByRef lineDiscount As Decimal, ByRef lineVAT As Decimal) As Decimal
            Dim gross As Decimal = amount * price
            ' A positive percent wins over the amount. Rounding is half away from zero, so 12.345
            ' becomes 12.35.
            lineDiscount = Math.Round(If(discountPercent > 0, gross * discountPercent / 100D, discountAmount), 2, MidpointRounding.AwayFromZero)
            Dim net As Decimal = gross - lineDiscount
            Select Case vatType
                Case 1
                    ' Type 1: the VAT is the share already inside net, so net 107 at rate 7 gives
                    ' 107*7/107 = 7.00.
                    lineVAT = net * rate / (100D + rate)
                Case 2
                    ' Type 2: the VAT is added on top, so net 100 at rate 7 gives 7.00.
                    lineVAT = net * rate / 100D
                Case Else
                    ' Any other type, including 0, carries no VAT.
                    lineVAT = 0D
            End Select
            lineVAT = Math.Round(lineVAT, 2, MidpointRounding.AwayFromZero)
            ' net is the amount before any added VAT; for type 1 it still contains the included
            ' VAT.
            Return net
        End Function

        ''' <summary>Creates a temporary document (with the lines of the template, if any) and loads it into doc.</summary>
        Private Function NewDocument(documentTypeID As Integer, inventoryID As Integer, documentDate As Date, templateID As Integer, templateShopID As Integer,
                                     ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Permission is checked before anything is written.
            If Not StaffCanPODocument Then
                resultText = "You have no permission to create a purchase document."
                Return False
            End If
            ' The document is stored in the shop of its inventory, with status 0 (temporary).
            Dim h As New Document_Data With {.DocumentTypeID = documentTypeID, .DocumentShopID = inventoryID, .InventoryID = inventoryID, .DocumentStatus = 0,
                                             .DocumentDate = documentDate, .TemplateID = templateID, .TemplateShopID = templateShopID}
            Dim newID As Integer
            If Not InsertDocument(h, newID, resultText) Then Return False
            If templateID > 0 Then
                ' Template lines take the unit's default price (0 when that unit row is missing),
                ' no discount, and the material's tax type as VAT type (0 when the material is
                ' missing). They are stored in inventoryID's shop even when the template belongs
                ' to another shop.
                db.sqlExecute(InsertDetail &
                              "SELECT @p0, @p1, t.MaterialID, t.UnitLargeID, t.Amount, COALESCE(u.DefaultPrice,0), 0, 0, COALESCE(m.MaterialTaxType,0) FROM documenttemplatedetail t " &
                              "LEFT JOIN materialunit u ON u.MaterialID=t.MaterialID AND u.UnitLargeID=t.UnitLargeID LEFT JOIN materials m ON m.MaterialID=t.MaterialID " &
                              "WHERE t.TemplateID=@p2 AND t.ShopID=@p3", cnn, newID, inventoryID, templateID, templateShopID)
            End If
            ' Reads the document back together with its lines and figures.
            Return LoadDoc(newID, inventoryID, doc, resultText)
        End Function

        ''' <summary>Inserts a document row with the header values of h, a new ID and number in shop h.DocumentShopID.</summary>
        Private Function InsertDocument(h As Document_Data, ByRef newID As Integer, ByRef resultText As String) As Boolean
            ' One query gives the type's header, the next ID in the shop and the next run number
            ' for this type in the shop.
            Dim t As DataTable = db.List("SELECT (SELECT DocumentTypeHeader FROM documenttype WHERE DocumentTypeID=@p0) AS Header, " &
                                         "(SELECT COALESCE(MAX(DocumentID),0)+1 FROM document WHERE ShopID=@p1) AS NewID, " &
                                         "(SELECT COALESCE(MAX(DocumentRunNumber),0)+1 FROM document WHERE DocumentTypeID=@p0 AND ShopID=@p1) AS RunNumber",
                                         cnn, h.DocumentTypeID, h.DocumentShopID)
            ' A NULL header means the type does not exist, and no row is inserted.
            If IsDBNull(t.Rows(0)("Header")) Then
                resultText = "Document type not found."
                Return False
            End If
            ' IDs are counted per shop, so a document is unique only by DocumentID and ShopID
            ' together.
            newID = ToInt(t.Rows(0)("NewID"))
            Dim runNumber As Integer = ToInt(t.Rows(0)("RunNumber"))
            ' The number is the header, then yyMM of the document date, a dash, and the run number
            ' padded to four digits. Run 7 gives -0007, and a run above 9999 prints all its
            ' digits. The run number counts across all months for this type and shop.
            Dim number As String = ToStr(t.Rows(0)("Header")) & h.DocumentDate.ToString("yyMM", CultureInfo.InvariantCulture) & "-" & runNumber.ToString("0000")
            ' The due date and the approve and cancel fields are not written; InsertStaffID is
            ' this module's staff.
            db.sqlExecute("INSERT INTO document (DocumentID, ShopID, DocumentTypeID, DocumentRunNumber, DocumentNumber, DocumentStatus, DocumentDate, InventoryID, VendorID, VendorGroupID, " &
                          "VendorShopID, TermOfPayment, CreditDay, InvoiceRef, DocumentNote, TemplateID, TemplateShopID, InsertStaffID, InsertDate) " &
                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, NOW())", cnn,
                          newID, h.DocumentShopID, h.DocumentTypeID, runNumber, number, h.DocumentStatus, h.DocumentDate, h.InventoryID, h.VendorID, h.VendorGroupID,
                          h.VendorGroupShopID, h.TermOfPayment, h.CreditDay, h.InvoiceRef, h.DocumentNote, h.TemplateID, h.TemplateShopID, staffID)
            Return True
        End Function

        Private Function Reload(ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Reads by the doc's own ID and shop and replaces doc with the fresh object.
            Return LoadDoc(doc.DocumentID, doc.DocumentShopID, doc, resultText)
        End Function

        ''' <summary>Reloads doc from the database; True only when it is temporary (0) or working (1).</summary>
        Private Function ReloadEditable(ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            If Not Reload(doc, resultText) Then Return False
            ' Status 0 and 1 are the only editable states; when the change is refused, the caller
            ' still gets the reloaded doc.
            If doc.DocumentStatus <> 0 AndAlso doc.DocumentStatus <> 1 Then
                resultText = "Only a temporary or working document can be changed."
                Return False
            End If
            Return True
        End Function

        Private Function CheckMaterialUnit(materialID As Integer, unitID As Integer, ByRef resultText As String) As Boolean
            ' The LEFT JOIN returns the material row even without the unit, so a missing material
            ' and a unit that does not belong to it give different messages.
            Dim t As DataTable = db.List("SELECT m.MaterialID, u.UnitLargeID FROM materials m LEFT JOIN materialunit u ON u.MaterialID=m.MaterialID AND u.UnitLargeID=@p1 " &
                                         "WHERE m.MaterialID=@p0", cnn, materialID, unitID)
            If t.Rows.Count = 0 Then
                resultText = "Material not found."
                Return False
            End If
            If IsDBNull(t.Rows(0)("UnitLargeID")) Then
                resultText = "The unit is not a unit of this material."
                Return False
            End If
            Return True
        End Function

        ''' <summary>Fills doc (replacing it) from a document row, its lines and their figures; False when there is no such document.</summary>
        Private Function LoadDoc(documentID As Integer, shopID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' The LEFT JOINs keep the document when its type, type property or template row is
            ' gone; the type name then reads empty and the flags read 0.
            Dim t As DataTable = db.List("SELECT d.*, COALESCE(dt.DocumentTypeName,'') AS TypeName, COALESCE(p.NewDocumentOnlyFromTemplate,0) AS OnlyFromTemplate, " &
                                         "COALESCE(tp.LockAddNewDocDetail,0) AS LockAdd FROM document d " &
                                         "LEFT JOIN documenttype dt ON dt.DocumentTypeID=d.DocumentTypeID LEFT JOIN documenttypeproperty p ON p.DocumentTypeID=d.DocumentTypeID " &
                                         "LEFT JOIN documenttemplate tp ON tp.TemplateID=d.TemplateID AND tp.ShopID=d.TemplateShopID WHERE d.DocumentID=@p0 AND d.ShopID=@p1",
                                         cnn, documentID, shopID)
            ' doc is left untouched when the row is missing.
            If t.Rows.Count = 0 Then
                resultText = "Document not found."
                Return False
            End If
            Dim r As DataRow = t.Rows(0)
            ' A new object is built instead of updating doc, so no stale lines or totals survive.
            Dim d As New Document_Data With {
                .DocumentID = ToInt(r("DocumentID")), .DocumentShopID = ToInt(r("ShopID")), .DocumentTypeID = ToInt(r("DocumentTypeID")),
                .DocumentStatus = ToInt(r("DocumentStatus")), .DocumentTypeName = ToStr(r("TypeName")), .DocumentNumber = ToStr(r("DocumentNumber")),
                .InvoiceRef = ToStr(r("InvoiceRef")), .DocumentNote = ToStr(r("DocumentNote")), .DocumentDate = ToDate(r("DocumentDate")), .DueDate = ToDate(r("DueDate")),
                .InventoryID = ToInt(r("InventoryID")), .VendorGroupID = ToInt(r("VendorGroupID")), .VendorGroupShopID = ToInt(r("VendorShopID")),
                .VendorID = ToInt(r("VendorID")), .TermOfPayment = ToInt(r("TermOfPayment")), .CreditDay = ToInt(r("CreditDay")),
                .InsertStaffID = ToInt(r("InsertStaffID")), .UpdateStaffID = ToInt(r("UpdateStaffID")), .ApproveDocStaffID = ToInt(r("ApproveStaffID")),
                .CancelStaffID = ToInt(r("CancelStaffID")), .TemplateID = ToInt(r("TemplateID")), .TemplateShopID = ToInt(r("TemplateShopID"))}
            d.DocumentTypeProperty.NewDocumentOnlyFromTemplate = ToInt(r("OnlyFromTemplate"))
            d.TemplateLockProperty.LockAddNewDocDetail = ToInt(r("LockAdd"))

            ' The rate is read once and applied to every line of this load.
            Dim rate As Decimal = VATRate()
            ' Lines whose material or unit is gone still load, with an empty code, name or unit.
            For Each l As DataRow In db.List("SELECT dd.*, COALESCE(m.MaterialCode,'') AS MaterialCode, COALESCE(m.MaterialName,'') AS MaterialName, " &
                                             "COALESCE(u.UnitLargeName,'') AS UnitLargeName FROM docdetail dd LEFT JOIN materials m ON m.MaterialID=dd.MaterialID " &
                                             "LEFT JOIN materialunit u ON u.MaterialID=dd.MaterialID AND u.UnitLargeID=dd.UnitLargeID " &
                                             "WHERE dd.DocumentID=@p0 AND dd.ShopID=@p1 ORDER BY dd.DocDetailID", cnn, documentID, shopID).Rows
                Dim line As New DocDetail_Data With {
                    .DocDetailID = ToInt(l("DocDetailID")), .MaterialID = ToInt(l("MaterialID")), .UnitID = ToInt(l("UnitLargeID")), .MaterialVATType = ToInt(l("VATType")),
                    .MaterialCode = ToStr(l("MaterialCode")), .MaterialName = ToStr(l("MaterialName")), .UnitName = ToStr(l("UnitLargeName")),
                    .Amount = ToDec(l("Amount")), .PricePerUnit = ToDec(l("PricePerUnit")), .DiscountAmount = ToDec(l("DiscountAmount")), .DiscountPercent = ToDec(l("DiscountPercent"))}
                ' Discount, VAT and net are recomputed from the stored raw values on every load,
                ' using the current rate.
                line.MaterialNetPrice = LineFigures(line.Amount, line.PricePerUnit, line.DiscountAmount, line.DiscountPercent, line.MaterialVATType, rate, line.MaterialDiscount, line.MaterialVAT)
                d.DocDetailList.Add(line)
                ' SubTotal is the gross amount before discount.
                d.DocSummary.SubTotal += line.Amount * line.PricePerUnit
                d.DocSummary.Discount += line.MaterialDiscount
                ' NetPrice excludes VAT. A type 1 line with net 107 and VAT 7 adds 100, a type 2
                ' line with net 100 and VAT 7 also adds 100, and TotalVAT gets 7 from each.
                d.DocSummary.NetPrice += If(line.MaterialVATType = 1, line.MaterialNetPrice - line.MaterialVAT, line.MaterialNetPrice)
                d.DocSummary.TotalVAT += line.MaterialVAT
            Next
            doc = d
            resultText = ""
            Return True
        End Function

        Private Shared Function ToInt(o As Object) As Integer
            ' DBNull becomes 0; the other converters likewise turn DBNull into 0, an empty string
            ' or Nothing.
            Return If(IsDBNull(o), 0, CInt(o))
        End Function

        Private Shared Function ToDec(o As Object) As Decimal
            Return If(IsDBNull(o), 0D, CDec(o))
        End Function

        Private Shared Function ToStr(o As Object) As String
            Return If(IsDBNull(o), "", CStr(o))
        End Function

        Private Shared Function ToDate(o As Object) As Date
            Return If(IsDBNull(o), Nothing, CDate(o))
        End Function
#End Region

    End Class

End Namespace
