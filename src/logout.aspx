<%-- Stands in for the application's sign-in: signs out, then signs a staff member in and opens the purchase-request page. --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="Logout" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Sign in</title>
</head>
<body>
  <form id="form1" runat="server">
    <h2>Sign in</h2>
    <table>
      <tr>
        <td><label for="txtStaffCode">Staff code</label></td>
        <td><asp:TextBox ID="txtStaffCode" runat="server" /></td>
      </tr>
      <tr>
        <td><label for="txtPassword">Password</label></td>
        <td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td>
      </tr>
      <tr>
        <td></td>
        <td><asp:Button ID="btnSignIn" runat="server" Text="Sign in" /></td>
      </tr>
    </table>
    <p><asp:Label ID="lbMessage" runat="server" ForeColor="Red" /></p>
  </form>
</body>
</html>
