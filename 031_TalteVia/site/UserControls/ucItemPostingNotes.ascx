<%@ Control Language="C#" Inherits="ucItemPostingNotes" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Posting Notes</HeaderTemplate>
<ContentTemplate>
<div id="divNoPostingNotes" runat="server"></div>
<asp:Repeater ID="rptPostingNotes" runat="server"><ItemTemplate>
    <asp:TextBox ID="txtPostingNote" runat="server" Text='<%# Eval("Note") %>' />
    <asp:CustomValidator ID="cvPostingNote" runat="server" ControlToValidate="txtPostingNote" ValidationGroup="PostingNote" OnServerValidate="SqlSafeField_OnServerValidate" ErrorMessage="The note holds text that is not allowed" Display="Dynamic" />
</ItemTemplate></asp:Repeater>
<asp:Panel ID="pnlEditPostingNotesContainer" runat="server">
<asp:LinkButton ID="btnEditPostingNotes" runat="server" OnClick="btnEditPostingNotes_OnClick" Text="EditPostingNotes" Visible='<%# !IsEditing && HasEditablePostingNotes %>' />
<asp:Button ID="btnCancelEditPostingNotes" runat="server" OnClick="btnCancelEditPostingNotes_OnClick" Text="CancelEditPostingNotes" Visible='<%# IsEditing %>' />
<asp:Button ID="btnSavePostingNotes" runat="server" OnClick="btnSavePostingNotes_OnClick" Text="SavePostingNotes" Visible='<%# IsEditing %>' />
</asp:Panel>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
