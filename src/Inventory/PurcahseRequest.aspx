<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_PurcahseRequest" %>
<%@ Register TagPrefix="uc" TagName="Menu" Src="~/UserControl/Menu.ascx" %>
<%@ Register TagPrefix="uc" TagName="Footer" Src="~/UserControl/Footer.ascx" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Purchase Request</title>
  <style>
    body { font-family: Arial, sans-serif; font-size: 13px; }
    table.header td { padding: 3px 6px; }
    table.lines { border-collapse: collapse; width: 100%; margin-top: 8px; }
    table.lines th, table.lines td { border: 1px solid #ccc; padding: 3px 5px; }
    table.lines th { background: #eee; }
    tr.row0 { background: #f7f7f7; }
    .toolbar { margin: 8px 0; }
    .toolbar button { margin-right: 4px; }
    .summary td { padding: 2px 8px; text-align: right; }
    .message { color: #c00; margin: 6px 0; }
  </style>
</head>
<body>
<form id="form1" runat="server">
  <uc:Menu ID="menu" runat="server" />
  <h2><asp:Label ID="lt" runat="server" Text="Purchase Request" /></h2>

  <asp:HiddenField ID="hdfDocumentID" runat="server" Value="0" />
  <asp:HiddenField ID="hdfDocumentShopID" runat="server" Value="0" />
  <asp:HiddenField ID="hdfIndexList" runat="server" Value="0" />

  <table class="header">
    <tr>
      <td colspan="4"><strong><asp:Label ID="lbDocumentName" runat="server" /></strong></td>
    </tr>
    <tr>
      <td><asp:Label ID="lb1" runat="server" Text="Status" /></td>
      <td><asp:Label ID="lbDocumentStatus" runat="server" Text="-" /></td>
      <td><asp:Label ID="lb2" runat="server" Text="Document number" /></td>
      <td><asp:Label ID="lbDocumentNumber" runat="server" /></td>
    </tr>
    <tr>
      <td><asp:Label ID="lb3" runat="server" Text="Inventory" /></td>
      <td>
        <asp:DropDownList ID="ddlInv" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="ddlInv"
          InitialValue="0" ErrorMessage="*" ForeColor="Red" Display="Dynamic" />
        <asp:DropDownList ID="ddlAccountData" runat="server" />
      </td>
      <td><asp:Label ID="lb7" runat="server" Text="Vendor group" /></td>
      <td>
        <asp:DropDownList ID="ddlVendorGroup" runat="server" AutoPostBack="true" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlVendorGroup"
          InitialValue="0" ErrorMessage="*" ForeColor="Red" Display="Dynamic" />
      </td>
    </tr>
    <tr>
      <td><asp:Label ID="lb4" runat="server" Text="Document date" /></td>
      <td>
        <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
        <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
        <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
      </td>
      <td><asp:Label ID="lb8" runat="server" Text="Vendor" /></td>
      <td>
        <asp:DropDownList ID="ddlVendor" runat="server" AutoPostBack="true" />
        <asp:Button ID="btnSearchVendor" runat="server" Text="..." CausesValidation="false" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlVendor"
          InitialValue="0" ErrorMessage="*" ForeColor="Red" Display="Dynamic" />
      </td>
    </tr>
    <tr>
      <td><asp:Label ID="lb5" runat="server" Text="Invoice ref" /></td>
      <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
      <td><asp:Label ID="lb9" runat="server" Text="Term of payment" /></td>
      <td>
        <asp:DropDownList ID="ddlTermOfPayment" runat="server">
          <asp:ListItem Value="0" Text="Cash" />
          <asp:ListItem Value="1" Text="Credit" />
          <asp:ListItem Value="2" Text="Cheque" />
          <asp:ListItem Value="3" Text="Transfer" />
        </asp:DropDownList>
        <asp:TextBox ID="txtDay" runat="server" Width="40px" />
        <asp:Label ID="lbDay" runat="server" Text="day(s)" />
      </td>
    </tr>
    <tr>
      <td><asp:Label ID="lb6" runat="server" Text="Note" /></td>
      <td><asp:TextBox ID="txtNote" runat="server" /></td>
      <td><asp:Label ID="lb10" runat="server" Text="Due date" /></td>
      <td>
        <asp:DropDownList ID="RdoDues_DdlDay" runat="server" />
        <asp:DropDownList ID="RdoDues_DdlMonth" runat="server" />
        <asp:DropDownList ID="RdoDues_DdlYear" runat="server" />
        <asp:DropDownList ID="ddlHourFromTime" runat="server">
          <asp:ListItem Value="0" Text="00" /><asp:ListItem Value="1" Text="01" /><asp:ListItem Value="2" Text="02" />
          <asp:ListItem Value="3" Text="03" /><asp:ListItem Value="4" Text="04" /><asp:ListItem Value="5" Text="05" />
          <asp:ListItem Value="6" Text="06" /><asp:ListItem Value="7" Text="07" /><asp:ListItem Value="8" Text="08" />
          <asp:ListItem Value="9" Text="09" /><asp:ListItem Value="10" Text="10" /><asp:ListItem Value="11" Text="11" />
          <asp:ListItem Value="12" Text="12" /><asp:ListItem Value="13" Text="13" /><asp:ListItem Value="14" Text="14" />
          <asp:ListItem Value="15" Text="15" /><asp:ListItem Value="16" Text="16" /><asp:ListItem Value="17" Text="17" />
          <asp:ListItem Value="18" Text="18" /><asp:ListItem Value="19" Text="19" /><asp:ListItem Value="20" Text="20" />
          <asp:ListItem Value="21" Text="21" /><asp:ListItem Value="22" Text="22" /><asp:ListItem Value="23" Text="23" />
        </asp:DropDownList> :
        <asp:DropDownList ID="ddlMinuteFromTime" runat="server">
          <asp:ListItem Value="0" Text="00" /><asp:ListItem Value="1" Text="01" /><asp:ListItem Value="2" Text="02" />
          <asp:ListItem Value="3" Text="03" /><asp:ListItem Value="4" Text="04" /><asp:ListItem Value="5" Text="05" />
          <asp:ListItem Value="6" Text="06" /><asp:ListItem Value="7" Text="07" /><asp:ListItem Value="8" Text="08" />
          <asp:ListItem Value="9" Text="09" /><asp:ListItem Value="10" Text="10" /><asp:ListItem Value="11" Text="11" />
          <asp:ListItem Value="12" Text="12" /><asp:ListItem Value="13" Text="13" /><asp:ListItem Value="14" Text="14" />
          <asp:ListItem Value="15" Text="15" /><asp:ListItem Value="16" Text="16" /><asp:ListItem Value="17" Text="17" />
          <asp:ListItem Value="18" Text="18" /><asp:ListItem Value="19" Text="19" /><asp:ListItem Value="20" Text="20" />
          <asp:ListItem Value="21" Text="21" /><asp:ListItem Value="22" Text="22" /><asp:ListItem Value="23" Text="23" />
          <asp:ListItem Value="24" Text="24" /><asp:ListItem Value="25" Text="25" /><asp:ListItem Value="26" Text="26" />
          <asp:ListItem Value="27" Text="27" /><asp:ListItem Value="28" Text="28" /><asp:ListItem Value="29" Text="29" />
          <asp:ListItem Value="30" Text="30" /><asp:ListItem Value="31" Text="31" /><asp:ListItem Value="32" Text="32" />
          <asp:ListItem Value="33" Text="33" /><asp:ListItem Value="34" Text="34" /><asp:ListItem Value="35" Text="35" />
          <asp:ListItem Value="36" Text="36" /><asp:ListItem Value="37" Text="37" /><asp:ListItem Value="38" Text="38" />
          <asp:ListItem Value="39" Text="39" /><asp:ListItem Value="40" Text="40" /><asp:ListItem Value="41" Text="41" />
          <asp:ListItem Value="42" Text="42" /><asp:ListItem Value="43" Text="43" /><asp:ListItem Value="44" Text="44" />
          <asp:ListItem Value="45" Text="45" /><asp:ListItem Value="46" Text="46" /><asp:ListItem Value="47" Text="47" />
          <asp:ListItem Value="48" Text="48" /><asp:ListItem Value="49" Text="49" /><asp:ListItem Value="50" Text="50" />
          <asp:ListItem Value="51" Text="51" /><asp:ListItem Value="52" Text="52" /><asp:ListItem Value="53" Text="53" />
          <asp:ListItem Value="54" Text="54" /><asp:ListItem Value="55" Text="55" /><asp:ListItem Value="56" Text="56" />
          <asp:ListItem Value="57" Text="57" /><asp:ListItem Value="58" Text="58" /><asp:ListItem Value="59" Text="59" />
        </asp:DropDownList>
      </td>
    </tr>
  </table>

  <div class="toolbar">
    <button id="btnCreateDocument" runat="server" causesvalidation="false">Create</button>
    <button id="btnCreateDocumentfromTemplate" runat="server" causesvalidation="false">Create from template</button>
    <button id="btnEditDocumentfromTemplate" runat="server" causesvalidation="false">Edit from template</button>
    <button id="btnSeachDocument" runat="server" causesvalidation="false">Search document</button>
    <button id="btnSave" runat="server">Save</button>
    <button id="btnTemplate" runat="server" causesvalidation="false" style="display:none">Template</button>
    <button id="btnAppove" runat="server" causesvalidation="false">Approve</button>
    <input type="text" name="txtApproveUser" placeholder="Approver code" size="10" />
    <input type="password" name="txtApprovePassword" placeholder="Password" size="10" />
    <button id="btnCancelDocment" runat="server" causesvalidation="false">Cancel document</button>
    <button id="btnPreview" runat="server" causesvalidation="false" style="display:none">Preview</button>
    <button id="btnPrint" runat="server" causesvalidation="false">Print</button>
    <button id="btnReload" runat="server" causesvalidation="false" onclick="window.location.reload(); return false;">Reload</button>
    <button id="btnSendPoToSPA" runat="server" causesvalidation="false">Send to vendor</button>
  </div>

  <table class="lines">
    <thead>
      <tr>
        <th>#</th>
        <th><span id="chk" runat="server"></span></th>
        <th><asp:Label ID="lh1" runat="server" Text="Code" /></th>
        <th><asp:Label ID="lhSupplierCode" runat="server" Text="Supplier code" /></th>
        <th><asp:Label ID="lh2" runat="server" Text="Material name" /></th>
        <th><asp:Label ID="lh3" runat="server" Text="Amount" /></th>
        <th><asp:Label ID="lh5" runat="server" Text="Unit" /></th>
        <th><asp:Label ID="lh4" runat="server" Text="Price/unit" /></th>
        <th><asp:Label ID="lh6" runat="server" Text="Discount" /></th>
        <th><asp:Label ID="lh7" runat="server" Text="VAT" /></th>
        <th><asp:Label ID="lh8" runat="server" Text="Total" /></th>
        <th></th>
      </tr>
    </thead>
    <tbody>
      <asp:Label ID="tr1" runat="server" />
      <tr id="trEdit" runat="server">
        <td runat="server" colspan="2">
          <button id="btnDelete" runat="server" causesvalidation="false">Delete</button>
          <button id="btnCancelMaterial" runat="server" causesvalidation="false">Cancel</button>
        </td>
        <td runat="server">
          <asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" Width="70px" />
          <button id="btnSearchMaterial" runat="server" causesvalidation="false">...</button>
        </td>
        <td runat="server"><asp:Label ID="lbMaterialSupplier" runat="server" /></td>
        <td runat="server"><asp:Label ID="lbMaterialName" runat="server" /></td>
        <td runat="server"><asp:TextBox ID="txtAmount" runat="server" AutoPostBack="true" Width="60px" /></td>
        <td runat="server"><asp:DropDownList ID="ddlUnit" runat="server" AutoPostBack="true" /></td>
        <td runat="server"><asp:TextBox ID="txtPricePerUnit" runat="server" AutoPostBack="true" Width="70px" /></td>
        <td runat="server">
          <asp:TextBox ID="txtDiscount" runat="server" AutoPostBack="true" Width="50px" />
          <asp:DropDownList ID="ddlDiscount" runat="server" AutoPostBack="true">
            <asp:ListItem Value="1" Text="Amount" />
            <asp:ListItem Value="2" Text="%" />
          </asp:DropDownList>
        </td>
        <td runat="server">
          <asp:DropDownList ID="ddlVAT" runat="server" AutoPostBack="true">
            <asp:ListItem Value="0" Text="N" />
            <asp:ListItem Value="1" Text="E" />
            <asp:ListItem Value="2" Text="V" />
          </asp:DropDownList>
        </td>
        <td runat="server"><asp:Label ID="lbTotal" runat="server" /></td>
        <td runat="server">
          <button id="btnSaveMaterial" runat="server" causesvalidation="false">Save material</button>
          <asp:HiddenField ID="hdfMaterialID" runat="server" Value="0" />
          <asp:HiddenField ID="hdfMaterialUnitID" runat="server" Value="0" />
          <asp:HiddenField ID="hdfDocDetailID" runat="server" Value="0" />
        </td>
      </tr>
      <asp:Label ID="tr2" runat="server" />
    </tbody>
    <asp:Label ID="ft" runat="server" />
  </table>

  <table class="summary">
    <tr><td><asp:Label ID="lf1" runat="server" Text="Sub total" /></td><td><asp:Label ID="lbSubTotal" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lf2" runat="server" Text="Discount" /></td><td><asp:Label ID="lbDiscount" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lf3" runat="server" Text="Net price" /></td><td><asp:Label ID="lbNetPrice" runat="server" /></td></tr>
    <tr><td><asp:Label ID="lf4" runat="server" Text="VAT" /></td><td><asp:Label ID="lbTotalVAT" runat="server" /></td></tr>
    <tr><td><strong><asp:Label ID="lf5" runat="server" Text="Grand total" /></strong></td><td><strong><asp:Label ID="lbGrandTotal" runat="server" /></strong></td></tr>
  </table>

  <div id="responseText" runat="server" class="message">
    <asp:Label ID="msgResponse" runat="server" />
  </div>
  <asp:HiddenField ID="hfd_action_button" runat="server" />

  <uc:Footer ID="Footer1" runat="server" />
</form>
<script>
  // The header checkbox (chks_11) checks or unchecks every line checkbox (chks_12).
  document.addEventListener('click', function (e) {
    if (e.target && e.target.id === 'chks_11') {
      var boxes = document.querySelectorAll('.chks_12');
      for (var i = 0; i < boxes.length; i++) { boxes[i].checked = e.target.checked; }
    }
  });
</script>
</body>
</html>
