<%@ Control AutoEventWireup="false" Inherits="UI.TrlBatch.UC.UCCashDtl2" %>
<input type="hidden" id="savescrollpos" runat="server" />
<asp:GridView ID="GV_cashDtl2" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateField HeaderText="Voucher">
      <ItemTemplate>
        <input type="hidden" id="ctl_CsmYear" runat="server" value='<%# Eval("csmYear") %>' />
        <input type="hidden" id="ctl_CsmNo" runat="server" value='<%# Eval("csmNo") %>' />
        <input type="hidden" id="ctl_CsmOrderFlag" runat="server" value='<%# Eval("csmOrderFlag") %>' />
        <input type="hidden" id="ctl_AcmWordNum" runat="server" value='<%# Eval("acmWordNum") %>' />
        <asp:HyperLink ID="HLdgAcmWordNum" runat="server" Visible="false" Text='<%# Eval("acmWordNum") %>' NavigateUrl='<%# Eval("acmWordNum", "?voucher={0}") %>' />
        <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />
      </ItemTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Amount">
      <ItemTemplate><asp:Label ID="ctl_AcvMoney" runat="server" Text='<%# Eval("acvMoney") %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Passed">
      <ItemTemplate><asp:CheckBox ID="ctl_CsmPassFlag" runat="server" Checked='<%# Eval("csmPassFlag").Equals("1") %>' /></ItemTemplate>
    </asp:TemplateField>
    <asp:TemplateField HeaderText="Rejected, cause">
      <ItemTemplate>
        <asp:CheckBox ID="ctl_CsmRejectFlag" runat="server" Checked='<%# Eval("csmRejectFlag").Equals("1") %>' />
        <asp:TextBox ID="ctl_CsmRejectCause" runat="server" Text='<%# Eval("csmRejectCause") %>' />
      </ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
