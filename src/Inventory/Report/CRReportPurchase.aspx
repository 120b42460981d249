<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_Report_CRReportPurchase" %>
<%-- Plain stand-in for the application's report renderer: prints the purchase document as HTML. --%>
<!DOCTYPE html>
<html>
<head>
    <title>Purchase Document</title>
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 13px; }
        table.lines { border-collapse: collapse; width: 100%; }
        table.lines th, table.lines td { border: 1px solid #999; padding: 3px; }
        @media print { .noprint { display: none; } }
    </style>
</head>
<body>
    <div class="noprint"><a href="#" onclick="window.print(); return false;">Print</a></div>
    <asp:Label ID="lbReport" runat="server" EnableViewState="false" />
</body>
</html>
