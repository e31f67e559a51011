<%@ Control Language="C#" Inherits="ExportButton" %>
<asp:ImageButton ID="btnExport" runat="server" OnClick="btnExport_Click" />
