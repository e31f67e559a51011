<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="X9ExportMICR" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<asp:Button ID="btnShowExported" runat="server" OnClick="btnShowExported_Click" Text="Show Exported Files" />
<asp:Button ID="btnHideExported" runat="server" OnClick="btnHideExported_Click" Text="Hide Exported Files" />
<asp:GridView ID="gvFileList" runat="server" OnRowCommand="gvFileList_RowCommand" OnRowDataBound="gvFileList_RowDataBound" OnSelectedIndexChanged="gvFileList_SelectedIndexChanged"
    AutoGenerateColumns="false" DataKeyNames="FileID" EmptyDataText="No files to export.">
  <Columns>
    <asp:TemplateField><ItemTemplate>
      <asp:Button ID="btnGenerate" runat="server" CommandName="Generate" CommandArgument='<%# Eval("FileID") %>' Text="Generate" />
    </ItemTemplate></asp:TemplateField>
    <asp:BoundField HeaderText="File" DataField="FileName" />
    <asp:BoundField HeaderText="Received" DataField="RecordedDateTime" />
    <asp:CheckBoxField HeaderText="Exported" DataField="FileExported" />
    <asp:CheckBoxField HeaderText="Processing" DataField="IsProcessing" />
    <asp:CheckBoxField HeaderText="Loaded" DataField="FileLoadIsComplete" />
    <asp:BoundField HeaderText="Items" DataField="NumItems" />
    <asp:BoundField HeaderText="Amount" DataField="TotalItemAmount" DataFormatString="{0:C}" />
  </Columns>
</asp:GridView>
</asp:Content>
