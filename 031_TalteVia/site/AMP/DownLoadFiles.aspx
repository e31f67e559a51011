<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA.DownLoadFiles" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:GridView ID="grdFiles" runat="server" OnPageIndexChanging="grdFiles_OnPageIndexChanged" OnRowCommand="grdFiles_OnRowCommand" AutoGenerateColumns="false" AllowPaging="true" PageSize="25" EmptyDataText="No files.">
  <Columns>
    <asp:TemplateField HeaderText="File"><ItemTemplate><asp:LinkButton ID="lnkDownload" runat="server" CommandName="Download" CommandArgument='<%# Eval("Name") %>' Text='<%# Eval("Name") %>' /></ItemTemplate></asp:TemplateField>
    <asp:BoundField HeaderText="Created (UTC)" DataField="CreatedTimestamp" />
    <asp:BoundField HeaderText="Modified (UTC)" DataField="ModifiedTimestamp" />
  </Columns>
</asp:GridView>
<asp:Panel ID="pnlFileDownload" runat="server" Visible="false">
  <a id="lnkFileDownload" runat="server"></a>
</asp:Panel>
</asp:Content>
