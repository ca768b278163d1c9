<%@ Page AutoEventWireup="false" Inherits="UI.TrlBatch.UC.DefaultPage" %>
<%@ Register TagPrefix="uc" TagName="CashMain2" Src="~/UC/UCCashMain2.ascx" %>
<%@ Register TagPrefix="uc" TagName="CashDtl2" Src="~/UC/UCCashDtl2.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Cash batch</title></head>
<body>
<form runat="server">
  <uc:CashMain2 ID="ucMain" runat="server" />
  <p>
    <asp:Button ID="btnAdd" runat="server" Text="Add" /> <asp:Button ID="btnEdit" runat="server" Text="Edit" />
    <asp:Button ID="btnSave" runat="server" Text="Save" /> <asp:Button ID="btnDelete" runat="server" Text="Delete" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
  </p>
  <p>
    Voucher <asp:TextBox ID="txtWordNum" runat="server" /> Amount <asp:TextBox ID="txtMoney" runat="server" />
    <asp:Button ID="btnAddLine" runat="server" Text="Add line" />
  </p>
  <uc:CashDtl2 ID="ucDtl" runat="server" />
  <asp:Label ID="lblMessage" runat="server" />
</form>
</body>
</html>
