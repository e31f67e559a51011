<%@ Control Language="C#" Inherits="ucFolderNav" %>
<asp:Image ID="ImageFileIcon" runat="server" />
<asp:Table ID="TableMain" runat="server"></asp:Table>
