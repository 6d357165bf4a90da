Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports MagicAjax
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data

Imports LorleNo.LorleNoNamespace

Public Class _defaultUserRoom
    Inherits System.Web.UI.Page

    Protected WithEvents LabelWelcome As System.Web.UI.WebControls.Label
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image = New System.Web.UI.WebControls.Image
    Protected WithEvents notizie As System.Web.UI.WebControls.Label
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents lblDescrizioneStanza As System.Web.UI.WebControls.Label
    Protected WithEvents lblMessaggioBenvenuto As System.Web.UI.WebControls.Label

    Private pagedData As System.Web.UI.WebControls.PagedDataSource = New PagedDataSource

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo richiesto da Progettazione Web Form non può essere modificato 
        'all'interno dell'editor del codice.
        InitializeComponent()

        ' Late-bound VB string comparison treats a missing session value as "", so a visitor with
        ' no UserRoom entry is signed out as well.
        If Not (Session("UserRoom") = "") Then
        Else
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' This runs during Init, before Page_Load. Response.Redirect ends the response, so no
            ' room data is ever queried for a visitor without a room. The session is cleared and
            ' abandoned before the redirect because nothing after it runs.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Data is loaded only on the first request. Postbacks such as the news buttons rely on the
        ' controls' ViewState instead of requerying.
        If Not Page.IsPostBack Then

            ' Start the timer 
            AjaxCallHelper.SetAjaxCallTimerInterval(60000)

            ShowWelcomeMessage(Me.User.Identity.Name)
            ' Convert.ToString turns a missing NomeStanzaUserRoom into "", so the queries then
            ' look for a room with an empty name.
            ShowDescrizioneStanza(Convert.ToString(Session("NomeStanzaUserRoom")))
            ShowMessaggioBenvenuto(Convert.ToString(Session("NomeStanzaUserRoom")))

            doPaging()
        End If

    End Sub
    ''' <summary>
    ''' Shows the room's description. With several matching rows the last one wins. With none, the
    ''' label keeps its markup text.
    ''' </summary>
    Public Sub ShowDescrizioneStanza(ByVal Nomestanza As String)

        Dim objConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String
        strSql = "SELECT [Stanze].[DescrizioneStanza] FROM [Stanze] WHERE ([Stanze].[NomeStanza] = @NomeStanza)"
        Dim objCommand As IDbCommand = New SqlCommand
        objCommand.CommandText = strSql
        objCommand.Connection = objConnection

        Dim param1 As IDataParameter = New SqlParameter
        param1.ParameterName = "@NomeStanza"
        param1.Value = Nomestanza
        param1.DbType = DbType.String
        objCommand.Parameters.Add(param1)
        ' Open and ExecuteReader sit outside the Try, so connection or SQL errors propagate
        ' instead of going to HandlingError.
        objConnection.Open()
        Dim dr As IDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read
                Me.lblDescrizioneStanza.Text = Convert.ToString(dr("DescrizioneStanza"))
            End While
        Catch ex As Exception
            Dim myErr As HandlingError = New HandlingError
            myErr.ErrorToHandle(ex)
        Finally
            objConnection.Close()
        End Try

    End Sub

    Public Sub ShowMessaggioBenvenuto(ByVal Nomestanza As String)

        ' definizione variabili 
        Dim objConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String
        strSql = "SELECT [Stanze].[MessaggioBenvenutoStanza] FROM [Stanze] WHERE ([Stanze].[NomeStanza] = @NomeStanza)"
        Dim objCommand As IDbCommand = New SqlCommand
        objCommand.CommandText = strSql
        objCommand.Connection = objConnection

        Dim param1 As IDataParameter = New SqlParameter
        param1.ParameterName = "@NomeStanza"
        param1.Value = Nomestanza
        param1.DbType = DbType.String
        objCommand.Parameters.Add(param1)
        objConnection.Open()
        Dim dr As IDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Dim currentcontent As String
        currentcontent = " "
        Try
            While dr.Read
                Me.lblMessaggioBenvenuto.Text = Convert.ToString(dr("MessaggioBenvenutoStanza"))

            End While
        Catch ex As Exception
            Dim myErr As HandlingError = New HandlingError
            myErr.ErrorToHandle(ex)
        Finally
            objConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the greeting of the fixed role 'User'. The user name is only used as a prefix, and the
    ''' label is set only if that role row exists.
    ''' </summary>
    Public Sub ShowWelcomeMessage(ByVal User As String)

        ' definizione variabili 
        Dim objConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String
        strSql = "SELECT [Ruoli].[RuoloLorleNo], [Ruoli].[MessaggioBenvenuto] FROM [Ruoli] WHERE ([Ruoli].[RuoloLorleNo] = 'User')"
        Dim objCommand As IDbCommand = New SqlCommand
        objCommand.CommandText = strSql
        objCommand.Connection = objConnection
        objConnection.Open()
        Dim dr As IDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Dim currentcontent As String
        currentcontent = "Benvenuto " + User + "<br/>"
        Try
            While dr.Read
                Me.LabelWelcome.Text = currentcontent & dr("MessaggioBenvenuto")
            End While
        Catch ex As Exception
            Dim myErr As HandlingError = New HandlingError
            myErr.ErrorToHandle(ex)
        Finally
            objConnection.Close()
        End Try
    End Sub

    Function getTheData() As DataTable

        ' Define ADO.NET objects.
        Dim theConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Try
            Dim strSql As String


            strSql = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento], [News].[LinkImmagine], [News].[Stanza] FROM [News] WHERE (([News].[Attiva] = 1) AND ([News].[Stanza] = @Stanza)) ORDER BY [News].[IDNews] DESC"


            ' Create the command object and SELECT statement.
            Dim myCommand As IDbCommand = New SqlCommand
            myCommand.CommandText = strSql
            myCommand.Connection = theConnection

            ' Create SqlParameter object
            Dim param1 As IDataParameter = New SqlParameter
            param1.ParameterName = "@Stanza"
            param1.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
            param1.DbType = DbType.String
            myCommand.Parameters.Add(param1)


            ' Create the DataAdapter & DataSet.
            Dim myDataAdapter As IDbDataAdapter = New SqlDataAdapter
            myDataAdapter.SelectCommand = myCommand
            Dim myDataSet As New DataSet()

            ' Fill the DataSet.
            myDataAdapter.Fill(myDataSet)

            ' Save the number of rows in ViewState.
            ViewState("CountItems") = myDataSet.Tables(0).Rows.Count.ToString()

            ' Determine how many news items were found, set
            ' message text in the notizie Label control accordingly.
            If myDataSet.Tables(0).Rows.Count = 0 Then
                notizie.Text = "Non sono presenti News"
            Else
                If myDataSet.Tables(0).Rows.Count = 1 Then
                    notizie.Text = "E' presente una sola News"
                Else
                    notizie.Text = "Sono presenti " + myDataSet.Tables(0).Rows.Count.ToString() + " News"
                End If
            End If

            ' Return the DataTable.
            Return myDataSet.Tables(0).Copy()

        Catch ex As Exception
            Dim myErr As HandlingError = New HandlingError
            myErr.ErrorToHandle(ex)
            Return New DataTable()
        Finally
            theConnection.Close()
        End Try

    End Function


    Public Sub doPaging()

        ' Get the news from the database.
        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True

        ' Set the number of items to display per page.
        pagedData.PageSize = 3

        ' Set the PagedDataSource's current page to the page
        ' selected by the user. The URL of the selected page
        ' is passed via the querystring. A try/catch is used
        ' to catch the invalid input value of the querystring.
        ' If an invalid value is passed via the querystring,
        ' the current page is set to the first page of data.
        ' Otherwise, the user could accidentally receive an
        ' error or the user could purposely generate an "out of
        ' bounds" condition to produce an error as a way of
        ' hacking the site.
        Try
            ' A missing or non-numeric Page value makes Int32.Parse throw, which falls back to
            ' page 0. Page=2 selects the third page, i.e. items 7 to 9.
            pagedData.CurrentPageIndex = Int32.Parse(Request.QueryString("Page"))
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        ' The PagedDataSource is bound to the
        ' DataList control.
        Try
            DataList1.DataSource = pagedData
            DataList1.DataBind()

            ' Display the DataList control.
            DataList1.Visible = True

        Catch ex As System.IndexOutOfRangeException
            ' catch exception thrown during paging, when using POST back
        End Try

    End Sub


    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)

        ' Get the command argument containing the primary key
        ' for this row from the CommandArgument property.

        ' Define ADO objects.
        Dim theConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Define ADO.NET objects.
        Dim strSql As String
        ' Attiva = 1 is checked again, so an item deactivated since the list was built returns no
        ' row.
        strSql = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento], [News].[LinkImmagine] FROM [News] WHERE (([News].[IDNews] = @IDNews) AND ([News].[Attiva] = 1)) ORDER BY [News].[IDNews] ASC"

        ' Create the command object and SELECT statement.
        Dim myCommand As IDbCommand = New SqlCommand
        myCommand.CommandText = strSql
        myCommand.Connection = theConnection

        ' Create SqlParameter object
        Dim param1 As IDataParameter = New SqlParameter
        param1.ParameterName = "@IDNews"
        ' CDec runs before the Try, so a non-numeric CommandArgument throws here and does not
        ' reach HandlingError. The same holds for Fill below.
        param1.Value = CDec(e.CommandArgument)
        param1.DbType = DbType.Decimal
        myCommand.Parameters.Add(param1)

        ' Create the DataAdapter & DataSet.
        Dim myDataAdapter As IDbDataAdapter = New SqlDataAdapter
        myDataAdapter.SelectCommand = myCommand
        Dim myDataSet As New DataSet()

        ' Fill the DataSet.
        myDataAdapter.Fill(myDataSet)

        ' Bind the DataSet to the DataList control.
        Try

            DataList2.DataSource = myDataSet
            DataList2.DataBind()
            DataList2.Visible = True
            ' Rows(0) throws when the item no longer exists or was deactivated after the list was
            ' shown. DataList2 has already been bound and made visible, and the exception goes to
            ' HandlingError.
            ViewState("Imagelink") = myDataSet.Tables(0).Rows(0)("LinkImmagine").ToString

        Catch ex As Exception
            Dim myErr As HandlingError = New HandlingError
            myErr.ErrorToHandle(ex)
        Finally
            theConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Hides the full news item and its image without requerying. The list in DataList1 stays as it
    ''' was.
    ''' </summary>
    Sub CommandBtn_Close(ByVal sender As Object, ByVal e As CommandEventArgs)

        Image1.Visible = False
        DataList2.Visible = False
        DataList2.Dispose()

    End Sub

End Class
