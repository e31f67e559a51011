<%@ Control Language="C#" Inherits="UserControls_ucBreadCrumb" %>
<asp:Panel ID="pnlFile" runat="server"></asp:Panel>
<asp:LinkButton ID="hylBCFile" runat="server" Text="hylBCFile" />
<asp:Panel ID="pnlCashLetter" runat="server"></asp:Panel>
<asp:LinkButton ID="hylBCCashLetter" runat="server" Text="hylBCCashLetter" />
<asp:Panel ID="pnlBundle" runat="server"></asp:Panel>
<asp:LinkButton ID="hylBCBundle" runat="server" Text="hylBCBundle" />
<asp:Panel ID="pnlItem" runat="server"></asp:Panel>
<asp:LinkButton ID="hylBCItem" runat="server" Text="hylBCItem" />
<asp:LinkButton ID="hylBCDay" runat="server" Text="hylBCDay" />
<asp:Panel ID="pnlDay" runat="server"></asp:Panel>
