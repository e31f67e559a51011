<%@ Control Language="C#" Inherits="ucFileUpload" %>
<asp:FileUpload ID="FileUploadMain" runat="server" />
