<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="BELTALIA_X9UsageReport" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<rsweb:ReportViewer ID="ReportViewer1" runat="server">
  <LocalReport ReportPath="~/bin/ReportTemplates/UsageReport.rdlc">
    <DataSources>
      <rsweb:ReportDataSource DataSourceId="ObjectDataSource1" Name="UsageDataset" />
    </DataSources>
  </LocalReport>
</rsweb:ReportViewer>
<asp:ObjectDataSource ID="ObjectDataSource1" runat="server" TypeName="X9Wrapper" SelectMethod="UsageByQuarter" OnSelecting="ObjectDataSource1_Selecting" />
</asp:Content>
