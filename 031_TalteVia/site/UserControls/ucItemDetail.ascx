<%@ Control Language="C#" Inherits="ucItemDetail" %>
<%@ Register TagPrefix="uc" TagName="ucItemImageView" Src="~/UserControls/ucItemImageView.ascx" %>
<uc:ucItemImageView ID="ucItemImageView" runat="server" OnControlErrorHandler="ucItemImageView_OnControlErrorHandler" />
<asp:Panel ID="pnlReturnInfo" runat="server"></asp:Panel>
<input type="button" id="btnStatus" runat="server" />
<asp:DropDownList ID="ddlReturnReason" runat="server" />
<asp:Image ID="imgReasonError" runat="server" />
<input type="text" id="txtRouting" runat="server" />
<asp:Image ID="imgRoutingError" runat="server" />
<input type="hidden" id="hdnStatus" runat="server" />
<asp:Panel ID="pnlDetailView" runat="server"></asp:Panel>
<asp:FormView ID="frmDetailView" runat="server"><ItemTemplate>
    <asp:Button ID="btnPrint" runat="server" Text="Print" />
</ItemTemplate></asp:FormView>
<asp:Panel ID="pnlEndorsements" runat="server"></asp:Panel>
<asp:Label ID="lblAddendumA" runat="server" />
<asp:GridView ID="gvwRecordA" runat="server" AutoGenerateColumns="true"></asp:GridView>
<asp:Label ID="lblAddendumCD" runat="server" />
<asp:GridView ID="gvwRecordCD" runat="server" AutoGenerateColumns="true"></asp:GridView>
