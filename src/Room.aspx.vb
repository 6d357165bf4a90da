Partial Public Class Room
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'dichiarazione segnaposto richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs before Load, so a session without an AdministratorApplication value is signed out,
    ''' emptied and sent to the home page before any room data is read; a missing key also counts as
    ''' empty here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        '*** PARAMETRI DI SESSIONE ***
        If Session("AdministratorApplication") = "" Then

            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' The home path comes from the strPathHome setting, so that value must end with a
            ' separator for "default.aspx" to form a valid address.
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") + "default.aspx")
            Exit Sub

        End If
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Rooms are bound only on the first request, so a postback keeps the user's chosen room
        ' instead of rebinding and resetting the list.
        If Not Me.Page.IsPostBack Then

            PopulateDropDownListStanze()

        End If

    End Sub

    ''' <summary>
    ''' Loads every room name into DropDownListStanze and appends a selected prompt item, which
    ''' becomes the list's last entry.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()
        Dim objConnection As System.Data.IDbConnection
        Dim objCommand As System.Data.IDbCommand
        objConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        objCommand = New System.Data.SqlClient.SqlCommand
        objCommand.CommandText = strSQL
        objCommand.Connection = objConnection
        Dim objDataAdapter As System.Data.IDbDataAdapter
        objDataAdapter = New System.Data.SqlClient.SqlDataAdapter
        objDataAdapter.SelectCommand = objCommand
        Dim objDataSet As System.Data.DataSet
        objDataSet = New System.Data.DataSet
        ' Fill opens the closed connection and closes it again itself, so the connection needs no
        ' explicit Open here.
        objDataAdapter.Fill(objDataSet)
        Try
            DropDownListStanze.DataSource = objDataSet.Tables(0)
            ' Column.ToString returns the column name, so both text and value are bound to
            ' NomeStanza and each item shows and submits the room name.
            DropDownListStanze.DataTextField = Server.HtmlDecode(objDataSet.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataValueField = Server.HtmlDecode(objDataSet.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataBind()
            Dim listItem As System.Web.UI.WebControls.ListItem
            ' Added after DataBind so the bind does not drop it; with rooms A and B the list reads
            ' A, B, "Seleziona una Stanza", with the prompt preselected.
            listItem = New System.Web.UI.WebControls.ListItem
            listItem.Text = "Seleziona una Stanza"
            listItem.Value = "Seleziona una Stanza"
            listItem.Selected = True
            DropDownListStanze.Items.Add(listItem)
        Catch exThrown As Exception
            Dim objError As HandlingError
            objError = New HandlingError
            objError.ErrorToHandle(exThrown)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up users linked to the chosen room with the chosen role and sends the browser to the
    ''' matching management page.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim objConnection As System.Data.IDbConnection
        objConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String = "SELECT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim objCommand As System.Data.IDbCommand
        objCommand = New System.Data.SqlClient.SqlCommand
        objCommand.CommandText = strSQL
        objCommand.Connection = objConnection
        Dim paramRuoloApplicazione As System.Data.IDataParameter
        Dim paramStanza As System.Data.IDataParameter
        paramStanza = New System.Data.SqlClient.SqlParameter
        paramStanza.ParameterName = "@Stanza"
        ' The item's text is sent as the room name, so a selected prompt item is matched literally
        ' as a room called "Seleziona una Stanza".
        paramStanza.Value = DropDownListStanze.SelectedItem.Text
        paramStanza.DbType = System.Data.DbType.String
        objCommand.Parameters.Add(paramStanza)
        paramRuoloApplicazione = New System.Data.SqlClient.SqlParameter
        paramRuoloApplicazione.ParameterName = "@RuoloLorleNo"
        paramRuoloApplicazione.Value = DropDownListRuoloStanza.SelectedValue
        paramRuoloApplicazione.DbType = System.Data.DbType.String
        objCommand.Parameters.Add(paramRuoloApplicazione)
        objConnection.Open()
        Dim objDataReader As System.Data.IDataReader
        ' With CloseConnection, closing the reader also closes the connection; when no row
        ' matches, the loop body never runs and the page simply renders again.
        objDataReader = objCommand.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        Try
            Do While objDataReader.Read
                ' Session.Add replaces an existing key, so each row read overwrites the username
                ' and room of the row before it.
                Session.Add("UsernameUtente", objDataReader("UsernameUtente"))

                Session.Add("StanzaInEsame", objDataReader("Stanza"))
                If Session("UsernameUtente") <> "" Then
                    ' Only the exact values "AdministratorRoom" and "User" lead to a page; any
                    ' other role value stores the session keys and stays here.
                    If DropDownListRuoloStanza.SelectedValue = "AdministratorRoom" Then

                        Response.Redirect("GestAdminRoom.aspx")

                    ElseIf DropDownListRuoloStanza.SelectedValue = "User" Then

                        Response.Redirect("GestUserRoom.aspx")

                    End If
                End If
            Loop
        Catch exThrown As Exception
            Dim objError As HandlingError
            objError = New HandlingError
            objError.ErrorToHandle(exThrown)
        Finally
            objConnection.Close()
        End Try
    End Sub

End Class
