Option Strict Off
Option Explicit On

Partial Public Class ModifyUser

    '''<summary>
    '''Controllo RequiredFieldValidatorNome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorNome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo RegularExpressionValidatorSecondoTelefono.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RegularExpressionValidatorSecondoTelefono As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controllo RegularExpressionValidatorTelefono.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RegularExpressionValidatorTelefono As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controllo RequiredFieldValidatorCellulare.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorCellulare As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo TextBoxCellulare.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxCellulare As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo LabelCellulare.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelCellulare As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo RequiredFieldValidatorTelefono.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorTelefono As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo TextBoxTelefono.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxTelefono As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo LabelTelefono.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelTelefono As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo LabelNote.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelNote As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo RequiredFieldValidatorNote.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorNote As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo RequiredFieldValidatorRuoloAzienda.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorRuoloAzienda As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo RequiredFieldValidatorAzienda.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorAzienda As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo LabelRuoloAziendaRiferimento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelRuoloAziendaRiferimento As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo LabelAziendadiRiferimento.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelAziendadiRiferimento As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo TextBoxRuoloAzienda.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxRuoloAzienda As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo TextBoxNote.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxNote As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo TextBoxAzienda.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxAzienda As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo RegularExpressionValidatorUsername.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RegularExpressionValidatorUsername As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controllo RegularExpressionValidatorNome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RegularExpressionValidatorNome As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controllo RequiredFieldValidatorUsername.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorUsername As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo RequiredFieldValidatorCognome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorCognome As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo TextBoxUsername.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxUsername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo LabelUsername.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelUsername As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo TextBoxCognome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxCognome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo LabelCognome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelCognome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo LabelNome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelNome As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo TextBoxNome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxNome As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo RegularexpressionvalidatorCognome.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RegularexpressionvalidatorCognome As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''Controllo DropDownListUtente.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DropDownListUtente As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controllo Label1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo RequiredFieldValidator1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controllo ButtonModificaUtente.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents ButtonModificaUtente As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controllo Label2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
End Class
