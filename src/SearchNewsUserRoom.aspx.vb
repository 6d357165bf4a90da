' Code-behind for a search page that finds active news items of the current user room by author,
' title prefix or body text, and shows them five per page. The search handler stores the chosen
' SQL and search value in ViewState. Page_Load and the navigation buttons then call doPaging,
' which runs that query again through getTheData with the same parameters and binds the requested
' page. The stored keys "QueryString", "ValoreRicerca", "Page" and "LastPage" are how these steps
' pass state between postbacks. Item buttons show a single news item in a detail list or mark one
' inactive, and Page_Init ends the session when no user room is set.
Imports System
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Math
Imports System.Web.Security
Imports ASB

Public Class SearchNewsUserRoom
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        ' A missing "UserRoom" entry compares equal to "" under VB string comparison, so an absent
        ' value and an empty one both sign the user out and redirect home.
        If Session("UserRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Page_Load runs before postback event handlers, so this rebinding restores
        ' pagedData.CurrentPageIndex from ViewState before Prev_Click and Next_Click read it.
        If Page.IsPostBack And ShowResult.Visible = True Then
            doPaging()
        End If

    End Sub

    Private Sub ImageButtonSearch_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try
            ' Cleared first, so when all three boxes are empty no query text is set and the Catch
            ' below ends the handler with nothing shown.
            ViewState("QueryString") = ""
            Dim Connessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            If Not (TextBoxUsrName.Text = "") Then
                ' When several boxes are filled, later checks overwrite earlier ones, so body text
                ' wins over title and title wins over author.
                ViewState("QueryString") = "SELECT [News].* FROM News WHERE Attiva = 1 AND ([News].[Autore] = @Valore) AND ([News].[Stanza] = @Stanza)"
                ViewState("ValoreRicerca") = Trim(TextBoxUsrName.Text)
            End If
            If Not (TextBoxTitolo.Text = "") Then
                ' Prefix match: a value of "Cal" matches titles starting with "Cal".
                ViewState("QueryString") = "SELECT [News].* FROM News WHERE Attiva = 1 AND ([News].[Titolo] LIKE @Valore + '%') AND ([News].[Stanza] = @Stanza)"
                ViewState("ValoreRicerca") = Trim(TextBoxTitolo.Text)
            End If
            If Not (TextBoxNotizia.Text = "") Then
                ' The search value is copied into a varchar(8000) variable, so the whole text is
                ' searched. The collation makes the match case-insensitive.
                ViewState("QueryString") = "DECLARE @Cerca varchar(8000);SET @Cerca = @Valore;SELECT [News].* FROM News WHERE Attiva = 1 AND CHARINDEX( @Cerca, Notizia COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 AND ([News].[Stanza] =  @Stanza)"
                ViewState("ValoreRicerca") = Trim(TextBoxNotizia.Text)
            End If
            Dim Comando As IDbCommand = New SqlCommand()
            Comando.CommandText = ViewState("QueryString")
            Comando.Connection = Connessione
            AggiungiParametriRicerca(Comando)
            Dim DataAdapter As IDbDataAdapter = New SqlDataAdapter()
            DataAdapter.SelectCommand = Comando
            Dim DtS As New DataSet()
            DataAdapter.Fill(DtS)
            ' This fill only decides whether any rows exist; doPaging runs the same stored query
            ' again to get the rows it binds.
            If DtS.Tables(0).Rows.Count() <> 0 Then
                ViewState("Page") = 0
                doPaging()
                ShowResult.Visible = True
            Else
                ' Hiding ShowResult also stops Page_Load from paging a stale result on later
                ' postbacks.
                Page.RegisterStartupScript("codice", "<script>alert('La ricerca non ha prodotto risultato');</script>")
                ShowResult.Visible = False
            End If
        Catch exc As Exception
        End Try
      End Sub

    ''' <summary>
    ''' Used by both the search handler and getTheData, so both runs of a search send identical
    ''' parameter values.
    ''' </summary>
    Private Sub AggiungiParametriRicerca(ByVal cmd As IDbCommand)
        ' Convert.ToString turns a missing ViewState or Session value into an empty string instead
        ' of Nothing.
        Dim paramValore As IDataParameter = New SqlParameter("@Valore", Convert.ToString(ViewState("ValoreRicerca")))
        cmd.Parameters.Add(paramValore)
        Dim paramStanza As IDataParameter = New SqlParameter("@Stanza", Convert.ToString(Session("NomeStanzaUserRoom")))
        cmd.Parameters.Add(paramStanza)
    End Sub

#Region "Paging"

    ''' <summary>
    ''' The page object is built anew on each request, so this field keeps no paging state; the page
    ''' index lives in ViewState("Page").
    ''' </summary>
    Dim pagedData As New PagedDataSource

    Public Function getTheData() As DataTable

        'I read the data from the view source
        Dim myConnection As IDbConnection

        myConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Try
            Dim mySqlCmd As IDbCommand = New SqlCommand()
            mySqlCmd.CommandText = ViewState("QueryString")
            mySqlCmd.Connection = myConnection
            AggiungiParametriRicerca(mySqlCmd)

            Dim DataAdapter As IDbDataAdapter = New SqlDataAdapter()
            DataAdapter.SelectCommand = mySqlCmd
            Dim DtS As New DataSet()
            DataAdapter.Fill(DtS)

            'per fare il conteggio del numero di records in totale presenti nella query
            ViewState("CountItems") = DtS.Tables(0).Rows.Count().ToString

            ' On failure the error is logged and an empty table is returned instead, so doPaging
            ' binds zero items.
            Return DtS.Tables(0).Copy
        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
            Return New DataTable()
        Finally
            myConnection.Close()
        End Try
    End Function

    Public Sub doPaging()

        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        ' With 12 matching rows this gives 3 pages (indexes 0 to 2), and LastPage below becomes 2.
        pagedData.PageSize = 5

        Try
            ' The page index is kept in ViewState; a new search starts at page 0.
            pagedData.CurrentPageIndex = CInt(ViewState("Page"))
        Catch ex As Exception
            ' Reached when the stored page value cannot be converted to an integer.
            pagedData.CurrentPageIndex = 0
        End Try

        btnPrev.Visible = Not pagedData.IsFirstPage
        btnNext.Visible = Not pagedData.IsLastPage

        ViewState("LastPage") = pagedData.PageCount - 1
        Try
            DataList1.DataSource = pagedData
            DataList1.DataBind()
            DataList1.Visible = True
            ' After a successful bind all navigation buttons are shown, which replaces the
            ' first/last-page visibility set above; Prev_Click and Next_Click check the bounds
            ' themselves.
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            'Informazioni
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True
        Catch exc As IndexOutOfRangeException
            'nulla perchè DatagridNews è nascosto quando viene fatta la prima ricerca e non ci sono records
        End Try
    End Sub

    Public Sub Prev_Click(ByVal obj As Object, ByVal e As System.EventArgs)

        ' CurrentPageIndex was set by the doPaging call in Page_Load; without that call it would
        ' still be 0 and this would do nothing.
        If pagedData.CurrentPageIndex > 0 Then

            ViewState("Page") = pagedData.CurrentPageIndex - 1
            doPaging()
        End If
    End Sub

    Public Sub Next_Click(ByVal obj As Object, ByVal e As System.EventArgs)

        ' With 12 rows and LastPage 2, a click while on index 2 leaves the page unchanged.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then

            ViewState("Page") = pagedData.CurrentPageIndex + 1
            doPaging()
        End If
    End Sub

    Public Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
        ViewState("Page") = 0
        doPaging()
    End Sub

    Public Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' LastPage is the value the previous doPaging call stored.
        ViewState("Page") = ViewState("LastPage")
        doPaging()
    End Sub

    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

        'I read the data from the view source
        Dim myConnection As IDbConnection
        Dim myDataAdapter As IDbDataAdapter
        Dim myDataSet As DataSet

        myConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim QueryStr As String
        QueryStr = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento], [News].[LinkImmagine] FROM [News] WHERE (([News].[IDNews] = @IDNews) AND ([News].[Attiva] = 1)) "
        Dim mySqlCmd As IDbCommand = New SqlCommand()
        Dim paramIDNews As IDataParameter = New SqlParameter()
        mySqlCmd.CommandText = QueryStr
        mySqlCmd.Connection = myConnection

        paramIDNews.ParameterName = "@IDNews"
        ' The command argument must convert to a decimal news ID; a failed conversion throws
        ' before the Try below.
        paramIDNews.Value = CDec(e.CommandArgument)
        paramIDNews.DbType = DbType.Decimal
        mySqlCmd.Parameters.Add(paramIDNews)

        myDataAdapter = New SqlDataAdapter()
        myDataAdapter.SelectCommand = mySqlCmd
        myDataSet = New DataSet()
        myDataAdapter.Fill(myDataSet)
        Try
            DataList2.DataSource = myDataSet
            DataList2.DataBind()
            DataList2.Visible = True
            ' Rows(0) throws when the ID matches no active item; that error goes to HandlingError
            ' and the detail list stays bound to an empty result.
            ViewState("Imagelink") = myDataSet.Tables(0).Rows(0)("LinkImmagine").ToString
        Catch exc As Exception
            Dim mytrace As New HandlingError
            mytrace.ErrorToHandle(exc)
        Finally
            myConnection.Close()
        End Try
    End Sub

    Public Sub CommandBtn_Delete(ByVal ID As String)

        'I read the data from the view source
        Dim myConnection As IDbConnection
        Dim myDeleteCommand As IDbCommand

        myConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim sqlDelete As String
        Dim paramIDNews As IDataParameter

        ' A soft delete: clearing Attiva hides the item from every query on this page, since each
        ' one filters on Attiva = 1.
        sqlDelete = "UPDATE [News] SET [Attiva]=0 WHERE ([News].[IDNews] = @IDNews)"
        myDeleteCommand = New SqlCommand()
        myDeleteCommand.CommandText = sqlDelete
        myDeleteCommand.Connection = myConnection

        paramIDNews = New SqlParameter()
        paramIDNews.ParameterName = "@IDNews"
        paramIDNews.Value = CDec(ID)
        paramIDNews.DbType = DbType.Decimal
        myDeleteCommand.Parameters.Add(paramIDNews)

        myConnection.Open()
        Try
            myDeleteCommand.ExecuteNonQuery()
            Image1.Visible = False
            DataList2.Visible = False
            DataList2.Dispose()
            ' Response.Redirect ends the request with a ThreadAbortException, which this Catch
            ' does not take; Finally still closes the connection.
            Response.Redirect("SearchNews.aspx")
        Catch exc As System.NullReferenceException
        Finally
            myConnection.Close()
        End Try
    End Sub

    Public Sub CommandBtn_Close(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' Only hides the detail list; the paged results are rebound by Page_Load on the same
        ' postback.
        DataList2.Visible = False
    End Sub

#End Region


    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
      DataList2.Visible = False
      ' Sends the user to SearchNews.aspx, so hiding the detail list first has no effect on what
      ' is shown next.
      Response.Redirect("SearchNews.aspx")
    End Sub
End Class
