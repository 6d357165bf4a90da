Partial Public Class SearchNewsAdminRoom

    '''<summary>
    '''Controllo LabelPresentation.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelPresentation As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo Label1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo Label3.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo ImageButtonSearch.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents ImageButtonSearch As System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Controllo Linkbutton4.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo Linkbutton3.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo Linkbutton2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo Linkbutton1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo DataList1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList

    '''<summary>
    '''Controllo btnLast.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo btnNext.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo btnPrev.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo btnFirst.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controllo ShowResult.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents ShowResult As System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controllo ImageButton1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Controllo Label4.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo Label5.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo TextBoxUsrName.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxUsrName As ASB.AutoSuggestBox

    '''<summary>
    '''Controllo LabelTitolo.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents LabelTitolo As System.Web.UI.WebControls.Label

    '''<summary>
    '''Controllo TextBoxTitolo.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxTitolo As System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo TextBoxNotizia.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents TextBoxNotizia As System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controllo DataList2.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList

    '''<summary>
    '''Controllo Image1.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal
    '''file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
End Class
