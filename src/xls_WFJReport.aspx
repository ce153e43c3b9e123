<%@ Page Language="C#" AutoEventWireup="false" Inherits="xls_WFJReport" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Informe</title>
    <script type="text/javascript" src="/jasperserver-pro/client/visualize.js"></script>
</head>
<body id="Mybody" runat="server">
    <form id="form1" runat="server">
        <div id="container" runat="server"></div>
    </form>
</body>
</html>
