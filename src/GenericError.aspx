<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.GenericError" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Errore</title></head>
<body>
<form id="Form1" runat="server">
<h2>LorleNo</h2>
<asp:Label ID="LabelError" runat="server">Si &egrave; verificato un errore. Torna alla <a href="default.aspx">pagina iniziale</a> e riprova.</asp:Label>
</form>
</body>
</html>
