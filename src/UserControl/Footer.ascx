<%@ Control Language="C#" AutoEventWireup="false" Inherits="UserControl_Footer" %>
<div class="footer">Inventory &middot; Purchase Request</div>
