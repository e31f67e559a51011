<%@ Control Language="C#" Inherits="ucItemPostingNotes" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<div id="divNoPostingNotes" runat="server"></div>
<asp:Repeater ID="rptPostingNotes" runat="server"><ItemTemplate>
    <asp:TextBox ID="txtPostingNote" runat="server" />
</ItemTemplate></asp:Repeater>
<asp:LinkButton ID="btnEditPostingNotes" runat="server" OnClick="btnEditPostingNotes_OnClick" Text="EditPostingNotes" />
<asp:Panel ID="pnlEditPostingNotesContainer" runat="server"></asp:Panel>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent" />
<asp:Button ID="btnCancelEditPostingNotes" runat="server" OnClick="btnCancelEditPostingNotes_OnClick" Text="CancelEditPostingNotes" />
<asp:Button ID="btnSavePostingNotes" runat="server" OnClick="btnSavePostingNotes_OnClick" Text="SavePostingNotes" />
