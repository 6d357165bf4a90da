Option Strict On
Option Explicit On

Partial Public Class MainMenuUserRoom

    '''<summary>
    '''Controllo LinkGestioneNews.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkGestioneNews As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo LinkArchivioDocumenti.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkArchivioDocumenti As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo LinkModificaPassword.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkModificaPassword As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo LinkButtonGenereEvento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkButtonGenereEvento As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo CalendarioEventoSpeciale.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents CalendarioEventoSpeciale As Global.System.Web.UI.WebControls.Calendar

    '''<summary>
    '''Controllo LinkButtonSwitch.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkButtonSwitch As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo DataGridEvento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DataGridEvento As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''Controllo Ajaxpanel1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Ajaxpanel1 As Global.MagicAjax.UI.Controls.AjaxPanel

    '''<summary>
    '''Controllo Ajaxpanel2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Ajaxpanel2 As Global.MagicAjax.UI.Controls.AjaxPanel

    '''<summary>
    '''Controllo Legenda.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Legenda As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controllo Hyperlink1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Hyperlink1 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo LinkGestioneStanze.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkGestioneStanze As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo Hyperlink2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Hyperlink2 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo Hyperlink3.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Hyperlink3 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo Hyperlink4.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Hyperlink4 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo Label1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo MiniAlert.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents MiniAlert As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controllo Image1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controllo Hyperlink5.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Hyperlink5 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo Image2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Controllo LinkButton1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Modificare lo spostamento del campo dichiarazione dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton
End Class
