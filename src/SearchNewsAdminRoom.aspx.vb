Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Configuration

''' <summary>
''' Lets a room administrator search the active news of the room held in
''' Session("NomeStanzaAdminRoom") by author, title prefix or text, page the hits five at a time,
''' show one item in full and deactivate items. The query text and its two values live in ViewState,
''' so every postback can rerun the same search through getTheData without the text boxes.
''' </summary>
Public Class SearchNewsAdminRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'NOTA: il metodo che segue è richiesto da Progettazione Web Form.
    'Può essere modificato utilizzando l'Editor di codice.
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form
        'Non modificarlo nell'editor del codice.
        InitializeComponent()

        ' A missing session entry compares equal to an empty string, so it signs the user out as
        ' well; the redirect ends the response before Load.
        If Session("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
        ' One key per session, copied into ViewState on each Load; Page_Load compares the two
        ' before deleting.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilt on every request; its CurrentPageIndex only means something after doPaging has run
    ''' in the same request.
    ''' </summary>
    Dim pagedData As New PagedDataSource

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' ShowResult's visibility survives postbacks through ViewState, so results are rebound
        ' only once a search has found hits. Load runs before click handlers, which is why
        ' Prev_Click and Next_Click find pagedData already on ViewState("Page").
        If Page.IsPostBack = True And ShowResult.Visible = True Then
            doPaging()
        End If

        ' Three conditions: the form's ViewState key equals the session key, the postback came
        ' from a control whose ID ends in "$LinkButtonDelete", and the query string names a news
        ' item. The key is written to ViewState only after the check.
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Request.QueryString("IDNewsToDelete") <> "" Then
            Me.CommandBtn_Delete(Request.QueryString("IDNewsToDelete").ToString)
        End If
        ViewState("ChiaveModulo") = Session("ChiaveModulo")
    End Sub

    Private Sub ImageButtonSearch_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try
            ' Cleared first, so when all three boxes are empty the command text stays empty, Fill
            ' throws, and the empty Catch leaves the page unchanged.
            ViewState("QueryString") = ""
            ViewState("QueryStanza") = Convert.ToString(Session("NomeStanzaAdminRoom"))
            Dim Connection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

            If TextBoxUsrName.Text <> "" Then
                ViewState("QueryString") = "SELECT [News].* FROM News WHERE Attiva = 1 AND ([News].[Autore] = @Valore) AND ([News].[Stanza] = @Stanza)"
                ViewState("QueryValue") = Trim(TextBoxUsrName.Text)
            End If

            If TextBoxTitolo.Text <> "" Then
                ' A prefix match: the value "Fe" matches the title "Festa".
                ViewState("QueryString") = "SELECT [News].* FROM News WHERE Attiva = 1 AND ([News].[Titolo] LIKE @Valore + '%') AND ([News].[Stanza] = @Stanza)"
                ViewState("QueryValue") = Trim(TextBoxTitolo.Text)
            End If

            ' Each filled box overwrites the query of the ones above, so text beats title and
            ' title beats author; filling both author and title searches by title only.
            If TextBoxNotizia.Text <> "" Then
                ' CHARINDEX finds the value anywhere in Notizia, and the collation makes the match
                ' case-insensitive.
                ViewState("QueryString") = "DECLARE @Cerca varchar(8000);SET @Cerca = @Valore;SELECT [News].* FROM News WHERE Attiva = 1 AND CHARINDEX( @Cerca, Notizia COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 AND ([News].[Stanza] = @Stanza)"
                ViewState("QueryValue") = Trim(TextBoxNotizia.Text)
            End If

            Dim Command As IDbCommand
            Dim DataAdapter As IDbDataAdapter
            Dim News As DataSet

            Command = New SqlCommand
            Command.CommandText = ViewState("QueryString")
            Command.Connection = Connection
            AddSearchParameters(Command)
            DataAdapter = New SqlDataAdapter
            DataAdapter.SelectCommand = Command
            News = New DataSet

            DataAdapter.Fill(News)

            ' This Fill only decides whether there are hits; doPaging runs the query again through
            ' getTheData to bind the page.
            If News.Tables(0).Rows.Count <> 0 Then
                ViewState("Page") = 0
                Call doPaging()
                ShowResult.Visible = True
            Else
                Page.RegisterStartupScript("codice", "<script>alert('La ricerca non ha prodotto risultato');</script>")
                ShowResult.Visible = False
            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub AddSearchParameters(ByVal Command As IDbCommand)
        ' No DbType is set, so both parameters take their type from the string values; reading
        ' them from ViewState lets the search and the paging share them.
        Command.Parameters.Add(New SqlParameter("@Valore", Convert.ToString(ViewState("QueryValue"))))
        Command.Parameters.Add(New SqlParameter("@Stanza", Convert.ToString(ViewState("QueryStanza"))))
    End Sub

    Function getTheData() As DataTable
        Dim Connection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Command As IDbCommand
        Dim DataAdapter As IDbDataAdapter
        Dim News As DataSet

        Try
            Command = New SqlCommand
            Command.CommandText = ViewState("QueryString")
            Command.Connection = Connection
            AddSearchParameters(Command)
            DataAdapter = New SqlDataAdapter
            DataAdapter.SelectCommand = Command
            News = New DataSet

            DataAdapter.Fill(News)
            ' Stored as a string.
            ViewState("CountItems") = News.Tables(0).Rows.Count.ToString

            getTheData = News.Tables(0).Copy()

        Catch ex As Exception
            Dim objError As New HandlingError
            objError.ErrorToHandle(ex)
        Finally
            Connection.Close()
        End Try
    End Function

    Sub doPaging()

        pagedData.DataSource = getTheData().DefaultView


        pagedData.AllowPaging = True
        pagedData.PageSize = 5


        Try
            ' CInt of a missing ViewState entry gives 0, so a fresh search starts on the first
            ' page.
            pagedData.CurrentPageIndex = CInt(ViewState("Page"))
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        btnPrev.Visible = Not pagedData.IsFirstPage
        btnNext.Visible = Not pagedData.IsLastPage

        ' Index of the last page: 7 hits at 5 per page gives PageCount 2 and LastPage 1.
        ViewState("LastPage") = pagedData.PageCount - 1

        Try

            DataList1.DataSource = pagedData
            DataList1.DataBind()

            DataList1.Visible = True
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True

        Catch exInd As IndexOutOfRangeException

        End Try
    End Sub

    Sub Prev_Click(ByVal obj As Object, ByVal e As EventArgs)
        If (pagedData.CurrentPageIndex > 0) Then
            ' Unlike a redirect, this rebinds in place, so doPaging runs twice in this request:
            ' once from Page_Load and once here.
            ViewState("Page") = (pagedData.CurrentPageIndex - 1)
            doPaging()
        Else

        End If
    End Sub

    Sub Next_Click(ByVal obj As Object, ByVal e As EventArgs)
        If (pagedData.CurrentPageIndex < CType(ViewState("LastPage"), Integer)) Then
            ViewState("Page") = (pagedData.CurrentPageIndex + 1)
            doPaging()
        Else

        End If
    End Sub

    Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
        ViewState("Page") = 0
        doPaging()
    End Sub

    Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Copies the index stored by the doPaging call that Page_Load just made.
        ViewState("Page") = ViewState("LastPage")
        doPaging()
    End Sub

    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim Connection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strQuery As String
        Dim Command As IDbCommand
        Dim DataAdapter As IDbDataAdapter
        Dim News As DataSet
        Dim ParameterNews As IDataParameter


        strQuery = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento], [News].[LinkImmagine] FROM [News] " & _
          "WHERE (([News].[IDNews] = @IDNews) AND ([News].[Attiva] = 1)) "

        Command = New SqlCommand
        Command.CommandText = strQuery
        Command.Connection = Connection

        ParameterNews = New SqlParameter
        ParameterNews.ParameterName = "@IDNews"
        ' A non-numeric CommandArgument throws here, outside the Try below.
        ParameterNews.Value = CType(e.CommandArgument, Decimal)
        ParameterNews.DbType = DbType.Decimal
        Command.Parameters.Add(ParameterNews)

        DataAdapter = New SqlDataAdapter
        DataAdapter.SelectCommand = Command
        News = New DataSet
        ' The adapter opens and closes the connection itself, so the Close in Finally finds it
        ' already closed.
        DataAdapter.Fill(News)

        Try

            DataList2.DataSource = News
            DataList2.DataBind()

            DataList2.Visible = True

            ' When no active row matched, Rows(0) throws and the error goes to HandlingError after
            ' the empty list has been bound.
            ViewState("Imagelink") = News.Tables(0).Rows(0)("LinkImmagine").ToString

        Catch ex As Exception
            Dim objError As New HandlingError
            objError.ErrorToHandle(ex)
        Finally
            Connection.Close()

        End Try

    End Sub


    Public Sub CommandBtn_Delete(ByVal ID As String)
        Dim Connection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strQuery As String
        Dim Command As IDbCommand
        Dim ParameterIDNews As IDataParameter

        ' Deactivates rather than deletes, and only within the session's room, so an ID from
        ' another room changes no row.
        strQuery = "UPDATE [News] SET [Attiva]=0 WHERE ([News].[IDNews] = @IDNews) AND ([News].[Stanza] = @Stanza)"

        Command = New SqlCommand
        Command.CommandText = strQuery
        Command.Connection = Connection

        ParameterIDNews = New SqlParameter
        ParameterIDNews.ParameterName = "@IDNews"
        ParameterIDNews.Value = CType(ID, Decimal)
        ParameterIDNews.DbType = DbType.Decimal
        Command.Parameters.Add(ParameterIDNews)
        Command.Parameters.Add(New SqlParameter("@Stanza", Convert.ToString(Session("NomeStanzaAdminRoom"))))

        Connection.Open()

        Try

            Command.ExecuteNonQuery()

            Image1.Visible = False
            DataList2.Visible = False
            DataList2.Dispose()

            Response.Redirect("SearchNews.aspx")
        Catch ex As NullReferenceException

        Finally
            Connection.Close()
        End Try
    End Sub

    Sub CommandBtn_Close(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        DataList2.Visible = False
    End Sub

    Private Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        DataList2.Visible = False
        Response.Redirect("SearchNews.aspx")
    End Sub
End Class
