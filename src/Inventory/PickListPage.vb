Imports POSMySQL.POSControl

''' <summary>
''' What the pick-list windows and the print page of PurcahseRequest.aspx share: they need a signed-in
''' staff and a connection, and a choice hands its values back to the opener with the sign-in values of pms_url.
''' </summary>
Public Class Inventory_PickListPage
    Inherits System.Web.UI.Page
    Protected objDB As New CDBUtil
    Protected objCnn As New MySql.Data.MySqlClient.MySqlConnection
    Private objCnnHQ As MySql.Data.MySqlClient.MySqlConnection
    Protected WithEvents lbResult As Label

    Protected Sub PickList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated = False Then
            Response.Redirect("~/logout.aspx")
        End If
        objCnn = objDB.EstablishConnection()
    End Sub

    ''' <summary>
    ''' The database the request page keeps its documents in: in head-office mode (setting 99) the one named
    ''' in ipconnection for the document's shop, or the page's inventory when there is no document; else the local one.
    ''' </summary>
    Protected Function DocumentConnection() As MySql.Data.MySqlClient.MySqlConnection
        If ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn).CreateConnectionDatabasePODocument <> 99 Then Return objCnn
        Dim shopID As Integer = CInt(Val(Request.QueryString("DocumentShopID")))
        If shopID <= 0 Then shopID = CInt(Val(Request.QueryString("InvenID")))
        Dim resultText As String = ""
        Dim objIPConnection As ClsWebInventory.IPConnection_Data = ClsWebInventory.Shops.GetIPConnection(objDB, objCnn, shopID, resultText).Item(0)
        objCnnHQ = objDB.EstablishConnection(objIPConnection.IPConnection, objIPConnection.DatabaseName)
        Return objCnnHQ
    End Function

    Protected ReadOnly Property pms_url() As String
        Get
            Return "&LangID=" & Q("LangID") & "&StaffID=" & Q("StaffID") & "&StaffRoleID=" & Q("StaffRoleID") & "&InvenID=" & Q("InvenID")
        End Get
    End Property

    Function Q(ByVal name As String) As String
        Return HttpUtility.UrlEncode(Request.QueryString(name))
    End Function

    ''' <summary>A link to url that, in a window with an opener, sends the opener there and closes.</summary>
    Function ChooseLink(ByVal url As String, ByVal text As String) As String
        Return "<a href=""" & HttpUtility.HtmlAttributeEncode(url) & """ onclick=""if (window.opener) { window.opener.location='" &
            HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url)) & "'; window.close(); return false; }"">" &
            HttpUtility.HtmlEncode(text) & "</a>"
    End Function

    ''' <summary>Shows the rows in a table under the header cells, or a "No Data" row when there are none.</summary>
    Protected Sub ShowRows(ByVal rows As System.Text.StringBuilder, ByVal headerCells As String, ByVal columns As Integer)
        If rows.Length = 0 Then rows.Append("<tr><td colspan=""" & columns & """ style=""text-align:center;"">No Data</td></tr>")
        lbResult.Text = "<table border=""1"" cellpadding=""3"" cellspacing=""0"" width=""100%""><tr>" & headerCells & "</tr>" & rows.ToString() & "</table>"
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
        If objCnnHQ IsNot Nothing Then objCnnHQ.Close()
    End Sub
End Class
