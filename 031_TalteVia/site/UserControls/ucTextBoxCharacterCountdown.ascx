<%@ Control Language="C#" Inherits="ucTextBoxCharacterCountdown" %>
<span id="ltlInformationNoteCharactersRemaining" runat="server"></span>
<asp:Panel ID="pnlInformationNoteCharacters" runat="server"></asp:Panel>
