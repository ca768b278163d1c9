<%@ Control AutoEventWireup="false" Inherits="UI.TrlBatch.UC.UCCashMain2" %>
<input type="hidden" id="ctl_CsmNo" runat="server" /><input type="hidden" id="ctl_CsmKind" runat="server" />
Year <asp:TextBox ID="ctl_CsmYear" runat="server" Enabled="false" />
Count <asp:TextBox ID="ctl_CsmCnt" runat="server" Enabled="false" />
Amount <asp:TextBox ID="ctl_CsmMoney" runat="server" Enabled="false" />
Start <asp:TextBox ID="ctl_CsmSDate" runat="server" />
End <asp:TextBox ID="ctl_CsmEDate" runat="server" />
Batch number <asp:TextBox ID="ctl_CsmBatchNo" runat="server" Enabled="false" />
Memo <asp:TextBox ID="ctl_CsmMemo" runat="server" />
