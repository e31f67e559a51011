<%@ Control Language="C#" Inherits="PrintButton" %>
<asp:Button ID="btnPrint" runat="server" OnClick="btnPrint_Click" Text="Print" />
