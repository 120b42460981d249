<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_SearchDocument" %>
<!DOCTYPE html>
<html>
<head><title>Search Document</title></head>
<body>
    <h3>Search Document</h3>
    <asp:Label ID="lbResult" runat="server" EnableViewState="false" />
</body>
</html>
