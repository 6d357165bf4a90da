<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.RemoveMailingList" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Cancellazione dalla mailing list</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<div class="content">
<h2><asp:Label ID="Label1" runat="server">Cancellazione dalla mailing list</asp:Label></h2>
<p>Scrivi l'indirizzo e-mail iscritto: riceverai una mail con il link per confermare la cancellazione.</p>
<asp:TextBox ID="UsernameToDelete" runat="server" Columns="40" />
<asp:Button ID="Button1" runat="server" Text="Cancellami" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="UsernameToDelete" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi l'indirizzo e-mail" />
<asp:RegularExpressionValidator ID="RegularExpressionValidatorUsername" runat="server" ControlToValidate="UsernameToDelete" Display="Dynamic" CssClass="errore" ErrorMessage="Indirizzo e-mail non valido" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" />
<p><a href="default.aspx">Torna alla pagina iniziale</a></p>
</div>
</form>
</body>
</html>
