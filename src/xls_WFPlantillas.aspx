<%@ Page Language="C#" AutoEventWireup="false" Inherits="xls_WFPlantilla" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Plantilla</title></head>
<body>
    <form id="form1" runat="server">
        <div id="mensaje" runat="server"></div>
    </form>
</body>
</html>
