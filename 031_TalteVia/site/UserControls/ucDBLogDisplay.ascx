<%@ Control Language="C#" Inherits="ucDBLogDisplay" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<%@ Register TagPrefix="x9" Namespace="UtilityWeb" Assembly="X9Web" %>
<%@ Register TagPrefix="act" Namespace="AjaxControlToolkit" Assembly="AjaxControlToolkit" %>
<asp:Button ID="btnBack" runat="server" OnClick="btnBack_OnClick" Text="Back" />
<asp:CheckBoxList ID="chkLstFileTypes" runat="server" />
<asp:CheckBox ID="chkShowDetails" runat="server" />
<asp:CheckBox ID="chkShowErrors" runat="server" />
<asp:CheckBox ID="chkShowInformation" runat="server" />
<asp:CheckBox ID="chkShowItemAudit" runat="server" OnCheckedChanged="chkShowItemAudit_OnCheckedChanged" AutoPostBack="true" />
<asp:CheckBox ID="chkShowItemInfo" runat="server" />
<asp:CheckBox ID="chkShowTechy" runat="server" />
<asp:CheckBox ID="chkShowWarnings" runat="server" />
<asp:DropDownList ID="ddlPageSize" runat="server" OnSelectedIndexChanged="ddlPageSize_OnSelectedIndexChanged" AutoPostBack="true" />
<asp:DropDownList ID="ddlUsers" runat="server" />
<fieldset id="fieldSetAuditTypes" runat="server"></fieldset>
<x9:PagingGridView ID="gvwDBLog" runat="server" OnPageIndexChanging="gvwDBLog_OnPageIndexChanging" AllowPaging="true" AutoGenerateColumns="true"><Columns><asp:TemplateField><ItemTemplate>
    <asp:CheckBox ID="chkAuditType" runat="server" />
</ItemTemplate></asp:TemplateField></Columns></x9:PagingGridView>
<legend id="legendDIN" runat="server"></legend>
<asp:Panel ID="pnlDIN" runat="server"></asp:Panel>
<asp:Panel ID="pnlRRN" runat="server"></asp:Panel>
<asp:Repeater ID="rptAuditTypes" runat="server"><ItemTemplate></ItemTemplate></asp:Repeater>
<asp:TextBox ID="txtDinHigh" runat="server" />
<asp:TextBox ID="txtDinLow" runat="server" />
<asp:TextBox ID="txtRrnHigh" runat="server" />
<asp:TextBox ID="txtRrnLow" runat="server" />
<uc:ucDateRangeFilter ID="ucDateRangeFilter1" runat="server" />
<asp:Button ID="btnAuditTypesDefaultFile" runat="server" OnClick="btnAuditTypesDefaultFile_OnClick" Text="AuditTypesDefaultFile" />
<asp:Button ID="btnAuditTypesDefaultItem" runat="server" OnClick="btnAuditTypesDefaultItem_OnClick" Text="AuditTypesDefaultItem" />
<asp:Button ID="btnAuditTypesDeselectAll" runat="server" OnClick="btnAuditTypesDeselectAll_OnClick" Text="AuditTypesDeselectAll" />
<asp:Button ID="btnAuditTypesSelectAll" runat="server" OnClick="btnAuditTypesSelectAll_OnClick" Text="AuditTypesSelectAll" />
