<%@ Page Language="C#" AutoEventWireup="false" Inherits="WFReport" %>
<%@ Register Assembly="Microsoft.ReportViewer.WebForms" Namespace="Microsoft.Reporting.WebForms" TagPrefix="rsweb" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Informe</title></head>
<body id="Mybody" runat="server">
    <form id="form1" runat="server">
        <rsweb:ReportViewer ID="MiReportViewer" runat="server" />
    </form>
</body>
</html>
