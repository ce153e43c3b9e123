<%@ Page Language="C#" AutoEventWireup="false" Inherits="WFCampoForm2Excel" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Excel</title></head>
<body>
    <form id="form1" runat="server">
        <div id="mydiv" runat="server"></div>
        <div id="divControlesocultos" runat="server">
            <input type="hidden" id="Nbf" runat="server" />
            <input type="hidden" id="DT" runat="server" />
        </div>
        <asp:Button ID="ButtonDisplayExcel" runat="server" Text="Excel" />
    </form>
</body>
</html>
