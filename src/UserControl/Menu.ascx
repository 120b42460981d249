<%@ Control Language="C#" AutoEventWireup="false" Inherits="UserControl_Menu" %>
<div class="menu">
  <strong>Inventory</strong> &middot; Purchase Request
  | <a href="../logout.aspx">Sign out</a>
</div>
