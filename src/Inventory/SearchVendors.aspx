<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_SearchVendors" %>
<!DOCTYPE html>
<html>
<head><title>Search Vendor</title></head>
<body>
    <h3>Search Vendor</h3>
    <asp:Label ID="lbResult" runat="server" EnableViewState="false" />
</body>
</html>
