<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateEventsUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Fissa un Evento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Fissa un Evento</h2>
  <p><asp:Label ID="PanelError" runat="server" /></p>
  <table>
    <tr><td><asp:Label ID="LabelEvento" runat="server" Text="Titolo dell'Evento" /></td>
      <td><asp:TextBox ID="TextBoxEvento" runat="server" MaxLength="200" Columns="50" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBoxEvento" ErrorMessage="Inserisci il titolo" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelDescrizioneEvento" runat="server" Text="Descrizione" /></td>
      <td><asp:TextBox ID="TextBoxDescrizioneEvento" runat="server" TextMode="MultiLine" Rows="4" Columns="50" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBoxDescrizioneEvento" ErrorMessage="Inserisci la descrizione" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="Label2" runat="server" Text="Tipo" /></td>
      <td><asp:CheckBox ID="CheckBoxEventoPubblico" runat="server" AutoPostBack="True" Text="Evento pubblico (visibile a tutte le Stanze)" /></td></tr>
    <tr><td><asp:Label ID="Label1" runat="server" Text="Stanza" /></td>
      <td><asp:DropDownList ID="DropDownListStanze" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="DropDownListStanze" ErrorMessage="Manca la Stanza" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelDataEvento" runat="server" Text="Data" /></td>
      <td><asp:Label ID="LabelInformazioneCalendario" runat="server" Text="Scegli il giorno dell'Evento" />
      <asp:Calendar ID="CalendarioInserimentoData" runat="server" /></td></tr>
    <tr><td><asp:Label ID="LabelOraInizioEvento" runat="server" Text="Inizio (ore minuti)" /></td>
      <td><asp:DropDownList ID="DropDownListOraEvento" runat="server"><asp:ListItem>00</asp:ListItem> <asp:ListItem>01</asp:ListItem> <asp:ListItem>02</asp:ListItem> <asp:ListItem>03</asp:ListItem> <asp:ListItem>04</asp:ListItem> <asp:ListItem>05</asp:ListItem> <asp:ListItem>06</asp:ListItem> <asp:ListItem>07</asp:ListItem> <asp:ListItem>08</asp:ListItem> <asp:ListItem>09</asp:ListItem> <asp:ListItem>10</asp:ListItem> <asp:ListItem>11</asp:ListItem> <asp:ListItem>12</asp:ListItem> <asp:ListItem>13</asp:ListItem> <asp:ListItem>14</asp:ListItem> <asp:ListItem>15</asp:ListItem> <asp:ListItem>16</asp:ListItem> <asp:ListItem>17</asp:ListItem> <asp:ListItem>18</asp:ListItem> <asp:ListItem>19</asp:ListItem> <asp:ListItem>20</asp:ListItem> <asp:ListItem>21</asp:ListItem> <asp:ListItem>22</asp:ListItem> <asp:ListItem>23</asp:ListItem></asp:DropDownList>
      <asp:DropDownList ID="DropdownlistMinutiEvento" runat="server"><asp:ListItem>00</asp:ListItem> <asp:ListItem>15</asp:ListItem> <asp:ListItem>30</asp:ListItem> <asp:ListItem>45</asp:ListItem></asp:DropDownList>
      <asp:CheckBox ID="CheckBox1" runat="server" AutoPostBack="True" Text="Tutto il giorno" /></td></tr>
    <tr><td><asp:Label ID="LabelOraFineEvento" runat="server" Text="Fine (ore minuti)" /></td>
      <td><asp:DropDownList ID="DropDownListOraFineEvento" runat="server"><asp:ListItem>00</asp:ListItem> <asp:ListItem>01</asp:ListItem> <asp:ListItem>02</asp:ListItem> <asp:ListItem>03</asp:ListItem> <asp:ListItem>04</asp:ListItem> <asp:ListItem>05</asp:ListItem> <asp:ListItem>06</asp:ListItem> <asp:ListItem>07</asp:ListItem> <asp:ListItem>08</asp:ListItem> <asp:ListItem>09</asp:ListItem> <asp:ListItem>10</asp:ListItem> <asp:ListItem>11</asp:ListItem> <asp:ListItem>12</asp:ListItem> <asp:ListItem>13</asp:ListItem> <asp:ListItem>14</asp:ListItem> <asp:ListItem>15</asp:ListItem> <asp:ListItem>16</asp:ListItem> <asp:ListItem>17</asp:ListItem> <asp:ListItem>18</asp:ListItem> <asp:ListItem>19</asp:ListItem> <asp:ListItem>20</asp:ListItem> <asp:ListItem>21</asp:ListItem> <asp:ListItem>22</asp:ListItem> <asp:ListItem>23</asp:ListItem></asp:DropDownList>
      <asp:DropDownList ID="DropDownListMinutiFineEvento" runat="server"><asp:ListItem>00</asp:ListItem> <asp:ListItem>15</asp:ListItem> <asp:ListItem>30</asp:ListItem> <asp:ListItem>45</asp:ListItem></asp:DropDownList></td></tr>
  </table>
  <p><asp:Button ID="ButtonEvento" runat="server" Text="Fissa l'Evento" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
