<%@ Control Language="C#" Inherits="ucAjaxCollapsiblePanel" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:PlaceHolder ID="plcHeader" runat="server"></asp:PlaceHolder>
<asp:UpdatePanel ID="pnlHeaderUpdatePanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<asp:Button ID="btnShowContent" runat="server" OnClick="btnShowContent_OnClick" Text="ShowContent" />
<asp:Button ID="btnHideContent" runat="server" OnClick="btnHideContent_OnClick" Text="HideContent" />
<asp:Panel ID="pnlContentLoading" runat="server"></asp:Panel>
<asp:PlaceHolder ID="plcContent" runat="server"></asp:PlaceHolder>
<asp:Literal ID="ltlErrorMessage" runat="server" />
<asp:Panel ID="pnlErrorMessage" runat="server"></asp:Panel>
<asp:Panel ID="pnlContent" runat="server"></asp:Panel>
<asp:UpdatePanel ID="pnlContentUpdatePanel" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
<act:Accordion ID="accordion" runat="server"></act:Accordion>
