Partial Public Class FastDocumentArchive

    '''<summary>
    '''Controllo DropDownListDocumento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DropDownListDocumento As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controllo DataGridDocumentiArchiviati.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DataGridDocumentiArchiviati As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''Controllo HyperLinkDocumentiModificati.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents HyperLinkDocumentiModificati As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo HyperLinkInserisciDocumento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents HyperLinkInserisciDocumento As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo RequiredFieldValidator1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo Label1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo HyperLink1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Controllo LinkButton1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di variabile dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LinkButton1 As Global.System.Web.UI.HtmlControls.HtmlAnchor
End Class
