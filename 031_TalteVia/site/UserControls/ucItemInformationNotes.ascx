<%@ Control Language="C#" Inherits="ucItemInformationNotes" %>
<%@ Register TagPrefix="uc" TagName="ucAjaxCollapsiblePanel" Src="~/UserControls/ucAjaxCollapsiblePanel.ascx" %>
<asp:Panel ID="panelInfoNotesText" runat="server">
<uc:ucAjaxCollapsiblePanel ID="ucAjaxCollapsiblePanel" runat="server" OnLoadContent="ucAjaxCollapsiblePanel_OnLoadContent">
<HeaderTemplate>Information Notes</HeaderTemplate>
<ContentTemplate>
<asp:Label ID="lblInformationNoteCount" runat="server" />
<div id="divNoInformationNotes" runat="server"></div>
<asp:Repeater ID="rptInformationNotes" runat="server"><ItemTemplate><div><%# Server.HtmlEncode(Container.DataItem as string) %></div></ItemTemplate></asp:Repeater>
<asp:Panel ID="pnlAddInformationNoteContainer" runat="server">
<asp:LinkButton ID="btnShowAddInformationNote" runat="server" OnClick="btnShowAddInformationNote_OnClick" Text="ShowAddInformationNote" />
<asp:Panel ID="pnlAddInformationNote" runat="server">
<asp:TextBox ID="txtInformationNote" runat="server" TextMode="MultiLine" />
<asp:RequiredFieldValidator ID="rfvInformationNote" runat="server" ControlToValidate="txtInformationNote" ValidationGroup="InformationNote" ErrorMessage="Enter a note" Display="Dynamic" />
<asp:CustomValidator ID="cvInformationNote" runat="server" ControlToValidate="txtInformationNote" ValidationGroup="InformationNote" OnServerValidate="SqlSafeField_OnServerValidate" ErrorMessage="The note holds text that is not allowed" Display="Dynamic" />
<asp:Button ID="btnAddInformationNote" runat="server" OnClick="btnAddInformationNote_OnClick" Text="Add Note" ValidationGroup="InformationNote" />
<asp:Button ID="btnCancelAddInformationNote" runat="server" OnClick="btnCancelAddInformationNote_OnClick" Text="Cancel" CausesValidation="false" />
</asp:Panel>
</asp:Panel>
</ContentTemplate>
</uc:ucAjaxCollapsiblePanel>
</asp:Panel>
