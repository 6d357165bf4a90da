Partial Public Class Room

    '''<summary>
    '''Controllo Label1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo RequiredFieldValidatorRuoloApplicazione.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorRuoloApplicazione As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo DropDownListRuoloStanza.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents DropDownListRuoloStanza As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controllo LabelRuoloUtente.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents LabelRuoloUtente As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo LabelStanza.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents LabelStanza As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo DropDownListStanze.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents DropDownListStanze As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controllo RequiredFieldValidatorStanze.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorStanze As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo Button1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione dietro campo dal file di progettazione
    '''al file code-behind.
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
End Class
