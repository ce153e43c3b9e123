<%@ Page Language="C#" AutoEventWireup="false" Inherits="WFSGExcel" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Selector</title></head>
<body id="MyBody" runat="server">
    <form id="form1" runat="server"></form>
</body>
</html>
