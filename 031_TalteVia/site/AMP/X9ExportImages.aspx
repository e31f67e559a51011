<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA_X9ExportImages" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:GridView ID="gvFileList" runat="server" OnRowCommand="gvFileList_RowCommand" AutoGenerateColumns="false" EmptyDataText="No exported cash letters.">
  <Columns>
    <asp:TemplateField><ItemTemplate>
      <asp:Button ID="btnGenerate" runat="server" CommandName="Generate" CommandArgument='<%# Eval("CashLetterDate") %>' Text="Export Images" Enabled='<%# !(bool)Eval("IsProcessing") %>' />
    </ItemTemplate></asp:TemplateField>
    <asp:BoundField HeaderText="Cash Letter Date" DataField="CashLetterDate" DataFormatString="{0:MM/dd/yyyy}" />
    <asp:BoundField HeaderText="Files" DataField="FileListing" />
    <asp:BoundField HeaderText="Status" DataField="IsProcessingListing" />
  </Columns>
</asp:GridView>
<asp:Button ID="btnShowExported" runat="server" OnClick="btnShowExported_Click" Text="Refresh" />
</asp:Content>
