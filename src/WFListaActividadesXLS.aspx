<%@ Page Language="C#" AutoEventWireup="false" Inherits="WFListaActividadesXLS" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Actividades</title></head>
<body>
    <form id="form1" runat="server">
        <div id="DivListaActividades" runat="server"></div>
    </form>
</body>
</html>
