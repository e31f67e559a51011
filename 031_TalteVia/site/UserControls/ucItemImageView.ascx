<%@ Control Language="C#" Inherits="ucItemImageView" %>
<div class="imageTools">
  <asp:ImageButton ID="btnZoomIn" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Zoom in" OnClick="btnZoomIn_OnClick" />
  <asp:ImageButton ID="btnZoomOut" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Zoom out" OnClick="btnZoomOut_OnClick" />
  <asp:ImageButton ID="btnRotateCounterClockwise" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Rotate left" OnClick="btnRotateCounterClockwise_OnClick" />
  <asp:ImageButton ID="btnRotateClockwise" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Rotate right" OnClick="btnRotateClockwise_OnClick" />
  <asp:ImageButton ID="btnInvert" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Invert" OnClick="btnInvert_OnClick" />
  <asp:ImageButton ID="btnResetImage" runat="server" ImageUrl="~/Images/transparent1.gif" AlternateText="Reset" OnClick="btnResetImage_OnClick" />
</div>
<asp:Panel ID="pnlFrontImage" runat="server">
  <asp:ImageButton ID="imgFront" runat="server" AlternateText="Front" OnClick="imgFront_OnClick" />
  <asp:Label ID="lblNoFrontImage" runat="server" Text="No front image" Visible="false" />
</asp:Panel>
<asp:Panel ID="pnlRearImage" runat="server">
  <asp:ImageButton ID="imgRear" runat="server" AlternateText="Rear" OnClick="imgRear_OnClick" />
  <asp:Label ID="lblNoRearImage" runat="server" Text="No rear image" Visible="false" />
</asp:Panel>
