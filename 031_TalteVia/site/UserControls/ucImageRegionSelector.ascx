<%@ Control Language="C#" Inherits="ucImageRegionSelector" %>
<asp:HiddenField ID="hdnSelectedRegion" runat="server" />
