<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="AMP_X9VendorReport" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<uc:ucDateRangeFilter ID="ucDateRangeFilter1" runat="server" />
<rsweb:ReportViewer ID="ReportViewer1" runat="server">
  <LocalReport ReportPath="~/AMP/VendorReport.rdlc">
    <DataSources>
      <rsweb:ReportDataSource DataSourceId="ObjectDataSource3" Name="VendorSummary" />
    </DataSources>
  </LocalReport>
</rsweb:ReportViewer>
<asp:ObjectDataSource ID="ObjectDataSource2" runat="server" OnSelecting="ObjectDataSource2_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="ObjectDataSource3" runat="server" OnSelecting="ObjectDataSource3_Selecting" TypeName="X9Wrapper" SelectMethod="SummaryByVendor" />
<asp:ObjectDataSource ID="ObjectDataSource5" runat="server" OnSelecting="ObjectDataSource5_Selecting" TypeName="X9Wrapper" />
<asp:ObjectDataSource ID="ObjectDataSource4" runat="server" OnSelecting="ObjectDataSource4_Selecting" TypeName="X9Wrapper" />
</asp:Content>
