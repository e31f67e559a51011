<%@ Control Language="C#" Inherits="ucImageRegionSelector" %>
<div>Drag a rectangle around the check.</div>
<img src="<%= ImageWwwPath %>" data-target="<%= hdnSelectedRegion.ClientID %>" style="max-width:100%;cursor:crosshair" alt="" />
<asp:HiddenField ID="hdnSelectedRegion" runat="server" />
