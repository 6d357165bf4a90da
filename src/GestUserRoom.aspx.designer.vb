Partial Public Class GestUserRoom

  '''<summary>
  '''Controllo Label1.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

  '''<summary>
  '''Controllo DropDownListUtente.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents DropDownListUtente As Global.System.Web.UI.WebControls.DropDownList

  '''<summary>
  '''Controllo RequiredFieldValidator1.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

  '''<summary>
  '''Controllo Image1.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

  '''<summary>
  '''Controllo LinkButton1.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton

  '''<summary>
  '''Controllo CheckBoxListPermessiUtente.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents CheckBoxListPermessiUtente As Global.System.Web.UI.WebControls.CheckBoxList

  '''<summary>
  '''Controllo LinkButton2.
  '''</summary>
  '''<remarks>
  '''Campo generato automaticamente.
  '''Per la modifica, spostare la dichiarazione del campo dal file di progettazione al file code-behind.
  '''</remarks>
  Protected WithEvents LinkButton2 As Global.System.Web.UI.WebControls.LinkButton
End Class
