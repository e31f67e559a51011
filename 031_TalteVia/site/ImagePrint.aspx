<%@ Page Language="C#" Inherits="ImagePrint" %>
<!DOCTYPE html>
<html><head runat="server"><title></title></head><body>
<form id="form1" runat="server">
<asp:Image ID="ImageFront" runat="server" />
<asp:Image ID="ImageRear" runat="server" />
<asp:Label ID="LabelFileInfo" runat="server" />
</form>
</body></html>
