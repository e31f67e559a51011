<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="ReportLetterViewer" %>
<%@ Register TagPrefix="rsweb" Namespace="Microsoft.Reporting.WebForms" Assembly="Microsoft.ReportViewer.WebForms" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<rsweb:ReportViewer ID="ReportViewer1" runat="server" />
<asp:ObjectDataSource ID="ObjectDataSource1" runat="server" TypeName="X9Wrapper" />
</asp:Content>
