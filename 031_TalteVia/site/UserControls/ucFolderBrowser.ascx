<%@ Control Language="C#" Inherits="ucFolderBrowser" %>
<asp:GridView ID="grdFiles" runat="server" OnPageIndexChanging="grdFiles_OnPageIndexChanging" OnRowCommand="grdFiles_OnRowCommand" OnRowDataBound="grdFiles_OnRowDataBound" OnSorting="grdFiles_OnSorting"
    AutoGenerateColumns="false" AllowPaging="true" PageSize="20" AllowSorting="true" EmptyDataText="No files found.">
  <Columns>
    <asp:TemplateField HeaderText="File" SortExpression="FileName"><ItemTemplate>
      <asp:LinkButton ID="lnkSelectFile" runat="server" CommandName="SelectFile" CommandArgument='<%# Eval("FullPath") %>' Text='<%# Eval("FileName") %>' />
    </ItemTemplate></asp:TemplateField>
    <asp:BoundField HeaderText="Created" DataField="Created" SortExpression="Created" />
    <asp:BoundField HeaderText="Last Written" DataField="LastWrite" SortExpression="LastWrite" />
    <asp:BoundField HeaderText="Size" DataField="FileSize" SortExpression="FileSize" />
  </Columns>
</asp:GridView>
