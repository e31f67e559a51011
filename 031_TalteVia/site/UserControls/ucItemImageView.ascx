<%@ Control Language="C#" Inherits="ucItemImageView" %>
<asp:Panel ID="pnlFrontImage" runat="server"></asp:Panel>
<asp:ImageButton ID="imgFront" runat="server" OnClick="imgFront_OnClick" />
<asp:Label ID="lblNoFrontImage" runat="server" />
<asp:Panel ID="pnlRearImage" runat="server"></asp:Panel>
<asp:ImageButton ID="imgRear" runat="server" OnClick="imgRear_OnClick" />
<asp:Label ID="lblNoRearImage" runat="server" />
<asp:ImageButton ID="btnInvert" runat="server" OnClick="btnInvert_OnClick" />
<asp:ImageButton ID="btnRotateCounterClockwise" runat="server" OnClick="btnRotateCounterClockwise_OnClick" />
<asp:ImageButton ID="btnRotateClockwise" runat="server" OnClick="btnRotateClockwise_OnClick" />
<asp:ImageButton ID="btnZoomOut" runat="server" OnClick="btnZoomOut_OnClick" />
<asp:ImageButton ID="btnZoomIn" runat="server" OnClick="btnZoomIn_OnClick" />
<asp:ImageButton ID="btnResetImage" runat="server" OnClick="btnResetImage_OnClick" />
