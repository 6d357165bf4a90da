<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ContrattoInserimentoUtente" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Consenso al trattamento dei dati</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="Label1" runat="server"><h2>Informativa sul trattamento dei dati personali</h2></asp:Label>
<div id="Div1" runat="server">
<p>I dati che inserisci (nome, cognome, indirizzo e-mail, azienda) sono usati soltanto per gestire la tua iscrizione
a LorleNo e alle sue mailing list, e per inviarti le comunicazioni che hai chiesto.</p>
<p>I dati non sono ceduti a terzi. Puoi cancellare in ogni momento la tua iscrizione alla mailing list dalla pagina
<a href="RemoveMailingList.aspx">Cancellazione dalla mailing list</a>.</p>
<p>Spuntando la casella di consenso dichiari di aver letto questa informativa e di accettarla.</p>
</div>
</form>
</body>
</html>
