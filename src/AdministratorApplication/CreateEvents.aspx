<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateEvents" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Fissa un Evento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Fissa un Evento</h2>
  <p><asp:Label ID="LabelEvento" runat="server" Text="Titolo dell'Evento" /><br />
  <asp:TextBox ID="TextBoxEvento" runat="server" Columns="60" MaxLength="200" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBoxEvento" ErrorMessage="Inserisci il titolo" CssClass="errore" /></p>
  <p><asp:Label ID="LabelDescrizioneEvento" runat="server" Text="Descrizione" /><br />
  <asp:TextBox ID="TextBoxDescrizioneEvento" runat="server" TextMode="MultiLine" Rows="4" Columns="60" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBoxDescrizioneEvento" ErrorMessage="Inserisci la descrizione" CssClass="errore" /></p>
  <p><asp:CheckBox ID="CheckBoxEventoPubblico" runat="server" AutoPostBack="True" Text="Evento pubblico" /></p>
  <p><asp:Label ID="Label1" runat="server" Text="Stanza" />
  <asp:DropDownList ID="DropDownListStanze" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="DropDownListStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" /></p>
  <p><asp:Label ID="LabelDataEvento" runat="server" Text="Data dell'Evento" /></p>
  <asp:Calendar ID="CalendarioInserimentoData" runat="server" />
  <p><asp:Label ID="LabelInformazioneCalendario" runat="server" Text="Scegli il giorno sul calendario." />
  <asp:Label ID="PanelError" runat="server" /></p>
  <p><asp:Label ID="LabelOraInizioEvento" runat="server" Text="Inizio" />
  <asp:DropDownList ID="DropDownListOraEvento" runat="server">
    <asp:ListItem>08</asp:ListItem><asp:ListItem>09</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem>
    <asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem>
    <asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem>
  </asp:DropDownList>
  <asp:DropDownList ID="DropdownlistMinutiEvento" runat="server">
    <asp:ListItem>00</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>45</asp:ListItem>
  </asp:DropDownList>
  <asp:Label ID="LabelOraFineEvento" runat="server" Text="Fine" />
  <asp:DropDownList ID="DropDownListOraFineEvento" runat="server">
    <asp:ListItem>08</asp:ListItem><asp:ListItem>09</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem>
    <asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem>
    <asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem>
  </asp:DropDownList>
  <asp:DropDownList ID="DropDownListMinutiFineEvento" runat="server">
    <asp:ListItem>00</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>30</asp:ListItem><asp:ListItem>45</asp:ListItem>
  </asp:DropDownList></p>
  <p><asp:CheckBox ID="CheckBox1" runat="server" AutoPostBack="True" Text="Tutto il giorno (dalle 09 alle 18)" /></p>
  <p><asp:Label ID="Label2" runat="server" Text="Gli orari sono in ore e minuti." /></p>
  <asp:Button ID="ButtonEvento" runat="server" Text="Fissa l'Evento" />
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
