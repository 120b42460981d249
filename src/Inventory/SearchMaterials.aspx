<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_SearchMaterials" %>
<!DOCTYPE html>
<html>
<head><title>Search Material</title></head>
<body>
    <form id="form1" runat="server">
        <h3>Search Material</h3>
        <asp:TextBox ID="txtSearch" runat="server" />
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <br /><br />
        <asp:Label ID="lbResult" runat="server" EnableViewState="false" />
    </form>
</body>
</html>
