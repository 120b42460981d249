<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_SearchDocumentTemplate" %>
<!DOCTYPE html>
<html>
<head><title>Document Template</title></head>
<body>
    <h3>Document Template</h3>
    <asp:Label ID="lbResult" runat="server" EnableViewState="false" />
</body>
</html>
