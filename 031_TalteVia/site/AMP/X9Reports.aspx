<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA_X9Reports" %>
<%@ Register TagPrefix="uc" TagName="ucDateRangeFilter" Src="~/UserControls/ucDateRangeFilter.ascx" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<uc:ucDateRangeFilter ID="ucDateRangeFilter1" runat="server" />
<rsweb:ReportViewer ID="ReportViewer1" runat="server">
  <LocalReport ReportPath="~/AMP/X9Reports.rdlc">
    <DataSources>
      <rsweb:ReportDataSource DataSourceId="ObjectDataSource1" Name="FileSummary" />
    </DataSources>
  </LocalReport>
</rsweb:ReportViewer>
<asp:ObjectDataSource ID="ObjectDataSource1" runat="server" TypeName="X9Wrapper" SelectMethod="SummaryByFile" OnSelecting="ObjectDataSource1_Selecting" />
</asp:Content>
