<%@ Page Language="C#" AutoEventWireup="false" Inherits="samm_web.forms_imprimir" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Impresión</title></head>
<body onload="window.print();">
<form id="form1" runat="server">
<h3><asp:Label ID="lbl_titulo" runat="server" /></h3>
<asp:GridView ID="grd_registro" runat="server" ShowHeader="false" GridLines="None" CellPadding="3" />
</form>
</body>
</html>
