' Shows the administrator's welcome page: a welcome message for the role and a paged list of
' active news, with a detail panel for one news item. Page_Init signs the user out and redirects
' home when the session has no administrator value. On the first request Page_Load sets the
' MagicAjax timer, fills the welcome label and calls doPaging, which gets every active news row
' through getTheData and binds three rows per page to DataList1. CommandBtn_Click loads one news
' row by its ID into DataList2, and CommandBtn_Close hides that panel again. Each query builds its
' own connection from the "strConnessione" app setting.
Imports LorleNo.LorleNoNamespace
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web.UI.WebControls

Public Class _defaultAdministratorApplication
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-request paging wrapper: doPaging fills it with the news view and binds DataList1 to it.
    ''' </summary>
    Dim pagedData As New PagedDataSource

#Region " Codice generato da Progettazione Web Form "

    'La chiamata è richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents LabelWelcome As System.Web.UI.WebControls.Label
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
    Protected WithEvents Image1 As New System.Web.UI.WebControls.Image
    Protected WithEvents notizie As System.Web.UI.WebControls.Label

    'NOTA: il segnaposto di dichiarazione Progettazione Web Form è richiesto dalla
    'Progettazione Web Form: un metodo può esservi aggiunto utilizzando l'editor di codice.
  
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN:La procedura seguente è richiesta da Progettazione Web Form.
        'Non modificarla nell'editor del codice
        InitializeComponent()

        ' The Session value is an Object compared with a String, so a missing key (Nothing) also
        ' equals "" and triggers the sign-out.
        If Session("AdministratorApplication") = "" Then
            '------------------
            ' Disconnetto e reindirizzo alla Home
            '------------------
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Redirect without a second argument ends the response, so Page_Load never runs for an
            ' unauthenticated session.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The welcome text and the news list load only on the first request, not on the postbacks
        ' raised by the news buttons.
        If Not Page.IsPostBack Then

            '----------------
            ' Carica Messaggio Benvenuto
            '----------------

            MagicAjax.AjaxCallHelper.SetAjaxCallTimerInterval(60000)

            ShowWelcomeMessage(Me.User.Identity.Name)

            '--------------
            ' Carica News
            '--------------
            doPaging()


        End If

    End Sub
    Sub ShowWelcomeMessage(ByVal User As String)

        ' Creo un istanza della connessione al database
        Dim SqlConnection1 As IDbConnection
        SqlConnection1 = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Creo un istanza dei parametri di input
        Dim param As IDataParameter
        ' The role is filtered with the fixed value "AdministratorApplication", not the user's
        ' name, so every administrator gets the same message.
        Dim strQuery As String = "SELECT [Ruoli].[RuoloLorleNo], [Ruoli].[MessaggioBenvenuto] FROM [Ruoli] WHERE ([Ruoli].[RuoloLorleNo] = @RuoloLorleNo)"

        ' Creo un istanza del comando da eseguire
        Dim SqlCommand1 As IDbCommand = New SqlCommand
        SqlCommand1.CommandText = strQuery
        SqlCommand1.Connection = SqlConnection1

        param = New SqlParameter
        param.ParameterName = "@RuoloLorleNo"
        param.Value = "AdministratorApplication"
        param.DbType = DbType.String
        SqlCommand1.Parameters.Add(param)

        ' Apro la connessione
        SqlConnection1.Open()

        Dim MyIdataReader As IDataReader = SqlCommand1.ExecuteReader(CommandBehavior.CloseConnection)
        Dim messaggiobenvenuto As String

        ' For user "mario" the prefix is "Benvenuto mario<br/>". A Label renders its Text
        ' unencoded, so the break tag works as HTML.
        messaggiobenvenuto = "Benvenuto " & User & "<br/>"


        Try
            ' If several rows match, each pass overwrites the label and the last row wins. If none
            ' match, the label keeps its markup text.
            While MyIdataReader.Read
                LabelWelcome.Text = messaggiobenvenuto & MyIdataReader("MessaggioBenvenuto")
            End While

        Catch errore As Exception
            Dim ClassError As New HandlingError
            ClassError.ErrorToHandle(errore)
        Finally

            ' Chiudo la connessione
            SqlConnection1.Close()

        End Try

    End Sub

    Public Function getTheData() As DataTable

        Dim SqlConnection1 As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Try

            ' Newest first: rows come in descending IDNews order, so the highest ID is on page 0.
            Dim strQuery As String = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], " & _
                                     "[News].[DataInserimento], [News].[LinkImmagine], [News].[Stanza] FROM [News] WHERE ([News].[Attiva] = 1) " & _
                                     "ORDER BY [News].[IDNews] DESC"

            Dim SqlCommand1 As IDbCommand = New SqlCommand
            SqlCommand1.CommandText = strQuery
            SqlCommand1.Connection = SqlConnection1

            Dim SqlDataAdapter As IDbDataAdapter = New SqlDataAdapter
            SqlDataAdapter.SelectCommand = SqlCommand1

            Dim DataSet As New DataSet

            SqlDataAdapter.Fill(DataSet)

            ViewState("CountItems") = DataSet.Tables(0).Rows.Count.ToString

            ' The caption depends on the row count: 0 gives "Non sono presenti News", 1 gives the
            ' singular form, and 5 gives "Sono presenti 5 News".
            If DataSet.Tables(0).Rows.Count = 0 Then
                notizie.Text = "Non sono presenti News"
            Else

                If DataSet.Tables(0).Rows.Count = 1 Then
                    notizie.Text = "E' presente una sola News"
                Else
                    notizie.Text = "Sono presenti " & DataSet.Tables(0).Rows.Count.ToString & " News"
                End If

            End If

            ' Assegnamento della tabella di ritorno
            getTheData = DataSet.Tables(0).Copy

            Return getTheData
        Catch errore As Exception
            Dim ClassError As New HandlingError
            ClassError.ErrorToHandle(errore)
        Finally

            ' Chiudo la connessione
            SqlConnection1.Close()

        End Try

    End Function


    Sub doPaging()

        Dim dv As DataView = getTheData.DefaultView

        pagedData.DataSource = dv
        pagedData.AllowPaging = True
        pagedData.PageSize = 3
        Try
            ' A missing or non-numeric "Page" value makes Integer.Parse throw, which selects page
            ' 0. With 7 rows and Page=2, the list shows only the seventh row.
            pagedData.CurrentPageIndex = Integer.Parse(Request.QueryString("Page"))

        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        ' An IndexOutOfRangeException while binding is swallowed, so DataList1 is not made
        ' visible.
        Try
            DataList1.DataSource = pagedData
            DataList1.DataBind()
            DataList1.Visible = True


        Catch ex2 As IndexOutOfRangeException

        End Try


    End Sub

    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)

        ' Creo un istanza della connessione al database
        Dim SqlConnection1 As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Creo un istanza dei parametri di input
        Dim param As IDataParameter
        Dim strQuery As String = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento], [News].[LinkImmagine] FROM [News] WHERE (([News].[IDNews] = @IDNews) AND ([News].[Attiva] = @Attiva)) ORDER BY [News].[IDNews] ASC"

        Dim SqlCommand1 As IDbCommand = New SqlCommand
        SqlCommand1.CommandText = strQuery
        SqlCommand1.Connection = SqlConnection1

        param = New SqlParameter
        param.ParameterName = "@IDNews"
        ' CommandArgument carries the news ID. CDec converts it to match the Decimal parameter,
        ' and a non-numeric argument throws before the Try block.
        param.Value = CDec(e.CommandArgument)
        param.DbType = DbType.Decimal
        SqlCommand1.Parameters.Add(param)

        param = New SqlParameter
        param.ParameterName = "@Attiva"
        ' The value 1 with DbType.Boolean is sent as a true bit, so only active news can be
        ' opened.
        param.Value = 1
        param.DbType = DbType.Boolean
        SqlCommand1.Parameters.Add(param)

        Dim SqlDataAdapter1 As IDbDataAdapter = New SqlDataAdapter
        SqlDataAdapter1.SelectCommand = SqlCommand1

        Dim DataSet1 As New DataSet

        ' Apro la connessione
        SqlDataAdapter1.Fill(DataSet1)

        ' Assegno la lista delle News dell'stanza

        Try

            DataList2.DataSource = DataSet1
            DataList2.DataBind()
            DataList2.Visible = True

            ' If no active row has that ID, Rows(0) throws after DataList2 has already been bound
            ' empty, and the error goes to HandlingError.
            ViewState("Imagelink") = DataSet1.Tables(0).Rows(0)("LinkImmagine").ToString()

        Catch errore As Exception
            Dim ClassError As New HandlingError
            ClassError.ErrorToHandle(errore)
        Finally

            ' Chiudo la connessione
            SqlConnection1.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Hides the detail panel and its image. The panel's content is not cleared, so the next click
    ''' rebinds it with the selected row.
    ''' </summary>
    Sub CommandBtn_Close(ByVal sender As Object, ByVal e As CommandEventArgs)

        Image1.Visible = False
        DataList2.Visible = False
        DataList2.Dispose()

    End Sub


End Class
