Imports System.Net.NetworkInformation
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory

    ''' <summary>
    ''' One option of a status list: Value is the stored code and Text is its label in the chosen
    ''' language.
    ''' </summary>
    Public Class ListItem_Data
        Public Property Value As Integer
        Public Property Text As String = ""
    End Class

    ''' <summary>
    ''' Holds a shop's ShopID and ShopName; ReadShops puts them into these two properties.
    ''' </summary>
    Public Class Shop_Data
        Public Property ProductLevelID As Integer
        Public Property ProductLevelName As String = ""
    End Class

    ''' <summary>
    ''' Both properties stay 0 when their settings row is missing; a value of 99 in the second one
    ''' switches the pick-list pages to the head-office database.
    ''' </summary>
    Public Class PropertyValue_Data
        Public Property HasTemplateFeature As Integer
        Public Property CreateConnectionDatabasePODocument As Integer
    End Class

    ''' <summary>
    ''' A server address and database name, passed to CDBUtil.EstablishConnection to reach a shop's
    ''' documents.
    ''' </summary>
    Public Class IPConnection_Data
        Public Property IPConnection As String = ""
        Public Property DatabaseName As String = ""
    End Class

    ''' <summary>
    ''' A drop-down entry: Value -1 is the not-set placeholder, and any other Value is the number
    ''' itself.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Property Text As String = ""
        Public Property Value As Integer
    End Class

    ''' <summary>
    ''' Filled only by VendorInfo, and only when both the vendor and its type match.
    ''' </summary>
    Public Class Vendor_Data
        Public Property VendorID As Integer
        Public Property VendorName As String = ""
        Public Property VendorTermOfPayment As Integer
        Public Property VendorCreditDay As Integer
    End Class

    Public Class Staff_Data
        Public Property StaffFirstName As String = ""
        Public Property StaffLastName As String = ""
    End Class

    Public Class Documents
        ''' <summary>A second click while the post-back runs does nothing.</summary>
        Public Shared Sub ClickOnceButton(ByVal page As Page, ByVal button As HtmlButton)
            ' The flag lives on the button element, so it resets when the post-back loads a new
            ' page. The first click sets it and lets the post-back go; later clicks return false.
            button.Attributes("onclick") = "if (this.clicked) return false; this.clicked = true;"
        End Sub

        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' values and texts are parallel arrays, where entry i pairs values(i) with texts(i),
            ' so both must keep the same length and order.
            Dim values() As Integer = {0, 1, 2, 3, 4, 99}
            Dim texts() As String
            ' langID 2 gets the second set of labels; any other language ID, including 0, gets the
            ' English ones.
            If langID = 2 Then
                texts = {"ชั่วคราว", "กำลังดำเนินการ", "อนุมัติแล้ว", "สั่งซื้อแล้ว", "รับสินค้าแล้ว", "ยกเลิก"}
            Else
                texts = {"Temporary", "Working", "Approved", "Ordered", "Received", "Cancelled"}
            End If
            Dim list As New List(Of ListItem_Data)
            For i As Integer = 0 To values.Length - 1
                list.Add(New ListItem_Data With {.Value = values(i), .Text = texts(i)})
            Next
            Return list
        End Function
    End Class

    Public Class Shops
        Public Shared Sub ClearCurrentStaffAccessDocument(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal documentID As Integer, ByVal shopID As Integer)
            ' Removes every access row for that document and shop; having no such rows is not an
            ' error.
            db.sqlExecute("DELETE FROM currentstaffaccessdocument WHERE DocumentID=@p0 AND ShopID=@p1", cnn, documentID, shopID)
        End Sub

        Public Shared Function InventoryDefault(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef shops As List(Of Shop_Data), ByRef resultText As String) As Boolean
            Try
                ' shops is replaced by the role's default inventories. An empty result returns
                ' False with a message, and a database error returns False with the exception
                ' text.
                shops = ReadShops(db.List("SELECT s.ShopID, s.ShopName FROM staffroleinventory r INNER JOIN shops s ON s.ShopID=r.ShopID " &
                                          "WHERE r.StaffRoleID=@p0 AND r.IsDefault=1 ORDER BY s.ShopID", cnn, staffRoleID))
                If shops.Count = 0 Then
                    resultText = "No default inventory for this staff role."
                    Return False
                End If
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function GetInventoryView(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Falls back to the single shop invID when the role has no inventories; if that shop
            ' is unknown too, the list is empty.
            Dim list As List(Of Shop_Data) = ReadShops(db.List("SELECT s.ShopID, s.ShopName FROM staffroleinventory r INNER JOIN shops s ON s.ShopID=r.ShopID " &
                                                              "WHERE r.StaffRoleID=@p0 ORDER BY s.ShopID", cnn, staffRoleID))
            If list.Count = 0 Then
                list = ReadShops(db.List("SELECT ShopID, ShopName FROM shops WHERE ShopID=@p0", cnn, invID))
            End If
            Return list
        End Function

        Private Shared Function ReadShops(ByVal table As DataTable) As List(Of Shop_Data)
            Dim list As New List(Of Shop_Data)
            For Each row As DataRow In table.Rows
                ' ShopID and ShopName are stored in the ProductLevel properties of Shop_Data.
                list.Add(New Shop_Data With {.ProductLevelID = CInt(row("ShopID")), .ProductLevelName = CStr(row("ShopName"))})
            Next
            Return list
        End Function

        Public Shared Function GetPropertyValue(ByVal db As CDBUtil, ByVal cnn As MySqlConnection) As PropertyValue_Data
            Dim data As New PropertyValue_Data
            ' Only rows 20 and 21 can come back, so the Else branch handles 21. Val turns a
            ' non-numeric value into 0.
            Dim table As DataTable = db.List("SELECT PropertyID, PropertyValue FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID IN (20, 21) AND KeyID=1", cnn)
            For Each row As DataRow In table.Rows
                If CInt(row("PropertyID")) = 20 Then
                    data.HasTemplateFeature = CInt(Val(row("PropertyValue")))
                Else
                    data.CreateConnectionDatabasePODocument = CInt(Val(row("PropertyValue")))
                End If
            Next
            Return data
        End Function

        Public Shared Function GetIPConnection(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal shopID As Integer, ByRef resultText As String) As List(Of IPConnection_Data)
            Dim list As New List(Of IPConnection_Data)
            Try
                ' Any database error is caught and reported through resultText, so the caller gets
                ' an empty list instead of an exception.
                Dim table As DataTable = db.List("SELECT IPConnection, DatabaseName FROM ipconnection WHERE ShopID=@p0", cnn, shopID)
                For Each row As DataRow In table.Rows
                    list.Add(New IPConnection_Data With {.IPConnection = CStr(row("IPConnection")), .DatabaseName = CStr(row("DatabaseName"))})
                Next
                ' An empty list always comes with resultText set, from either branch.
                If list.Count = 0 Then resultText = "No head-office connection for this inventory."
            Catch ex As Exception
                resultText = ex.Message
            End Try
            Return list
        End Function

        Public Shared Function PingHost(ByVal address As String) As Boolean
            Try
                Using p As New Ping
                    ' Waits at most 1000 ms; a timeout, an unreachable host or an exception for a
                    ' bad address all give False.
                    Return p.Send(address, 1000).Status = IPStatus.Success
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Class DropDownListDate
            Private Shared ReadOnly MonthEN() As String = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}
            Private Shared ReadOnly MonthTH() As String = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"}

            Private Shared Function NotSet() As List(Of DropDownListDate_Data)
                Dim list As New List(Of DropDownListDate_Data)
                ' Every list starts with this "--" entry of value -1, so an unselected drop-down
                ' can be told apart from a real year, month or day.
                list.Add(New DropDownListDate_Data With {.Text = "--", .Value = -1})
                Return list
            End Function

            Public Shared Function Year(ByVal langID As Integer, ByVal n As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = NotSet()
                ' Lists 2n+1 years centred on the current year, after the placeholder. n=2 gives 6
                ' entries, and a negative n gives only the placeholder.
                For y As Integer = Now.Year - n To Now.Year + n
                    ' For langID 2 the text is the year plus 543, while Value stays the plain
                    ' year, so the selected value is the same in both languages.
                    list.Add(New DropDownListDate_Data With {.Text = If(langID = 2, y + 543, y).ToString(), .Value = y})
                Next
                Return list
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = NotSet()
                For m As Integer = 1 To 12
                    ' Month m uses index m-1 of the name arrays and has a Value from 1 to 12.
                    list.Add(New DropDownListDate_Data With {.Text = If(langID = 2, MonthTH(m - 1), MonthEN(m - 1)), .Value = m})
                Next
                Return list
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list As List(Of DropDownListDate_Data) = NotSet()
                ' Always lists 31 days, whatever month is chosen.
                For d As Integer = 1 To 31
                    list.Add(New DropDownListDate_Data With {.Text = d.ToString(), .Value = d})
                Next
                Return list
            End Function
        End Class
    End Class

    Public Class Vendors
        Public Shared Function VendorInfo(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal vendorID As Integer, ByVal vendorTypeID As Integer, ByRef vendor As Vendor_Data, ByRef resultText As String) As Boolean
            Try
                ' Matches on both ID and type, so a vendor of another type is reported as not
                ' found.
                Dim table As DataTable = db.List("SELECT VendorID, VendorName, VendorTermOfPayment, VendorCreditDay FROM vendors WHERE VendorID=@p0 AND VendorTypeID=@p1", cnn, vendorID, vendorTypeID)
                If table.Rows.Count = 0 Then
                    resultText = "Vendor not found."
                    Return False
                End If
                Dim row As DataRow = table.Rows(0)
                ' vendor is replaced only on success; on any failure it keeps what the caller
                ' passed in.
                vendor = New Vendor_Data With {.VendorID = CInt(row("VendorID")), .VendorName = CStr(row("VendorName")),
                    .VendorTermOfPayment = CInt(row("VendorTermOfPayment")), .VendorCreditDay = CInt(row("VendorCreditDay"))}
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer, ByRef staff As Staff_Data, ByRef resultText As String) As Boolean
            Try
                ' Follows the same pattern as VendorInfo: a missing row or an error returns False
                ' with a message and leaves staff unchanged.
                Dim table As DataTable = db.List("SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID=@p0", cnn, staffID)
                If table.Rows.Count = 0 Then
                    resultText = "Staff not found."
                    Return False
                End If
                staff = New Staff_Data With {.StaffFirstName = CStr(table.Rows(0)("StaffFirstName")), .StaffLastName = CStr(table.Rows(0)("StaffLastName"))}
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function
    End Class

End Namespace
