' Lets a room administrator add an existing plain user, one already holding the 'User' role in
' another room, to the administrator's current room with chosen insert permissions. Page_Init
' sends visitors without an administrator session back to the home page. On first load
' PopulateDropDownListUtente fills the user list. ButtonInsertUser_Click re-checks that the
' selected user is not already a 'User' of this room, then UltimateInsert writes the UtentiStanze
' row and hands an HTML summary to AdvertModifiedUser for mailing. Every step reads the room name
' from Session("NomeStanzaAdminRoom").
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports WebControlCaptcha
Imports System.Security.Cryptography
Imports System.Web.Mail


Public Class CreatePlainUserForRoomAdminRoom
	Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Bound so that both the text and the value of each entry are the UsernameUtente column, plus
    ''' a trailing prompt entry.
    ''' </summary>
    Protected WithEvents DropDownListUtente As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label

    'NOTA: il segnaposto del codice sorgente può essere spostato tramite l'esecuzione di Progettazione Web Form.
    'Non modificarlo nell'editor del codice.
    Private designerPlaceholderDeclaration As System.Object


    ''' <summary>
    ''' Item order matters: UltimateInsert reads index 0 as events, 1 as news and 2 as documents, so
    ''' the list needs at least three items in that order.
    ''' </summary>
    Protected WithEvents CheckBoxListPermessiUtente As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents ButtonInsertUser As System.Web.UI.WebControls.Button
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents RequiredFieldValidatorUtente As System.Web.UI.WebControls.RequiredFieldValidator

#End Region

	''' <summary>
	''' Runs before Load, so no data is queried for a visitor without a room-administrator session.
	''' </summary>
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: chiamata richiesta da Progettazione Web Form.
		
		InitializeComponent()
		
		
		'Put user code to initialize the page here
		If Session("AdministratorRoom") = "" Then
			' A missing session value is Nothing, which VB's string "=" treats as equal to "", so
			' absent and empty values both reach this sign-out path.
			System.Web.Security.FormsAuthentication.SignOut()
			Session.Clear()
			Session.Abandon()
			
			' Response.Redirect with only a URL ends the response, so Page_Load does not run after
			' this.
			Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
		End If
		
		
		
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
		
		
		' Filled only on the first request; postbacks keep the list from view state so the admin's
		' selection survives into the click handler.
		If Page.IsPostBack = False Then
			PopulateDropDownListUtente()
		End If
		
		
		' If the confirm dialog is cancelled, returning false stops the button's postback, so no
		' insert is attempted.
		ButtonInsertUser.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
	End Sub
	
	
	''' <summary>
	''' Lists candidate users and hides the whole form when there are none.
	''' </summary>
	Private Sub PopulateDropDownListUtente()
		
		dim strConnessione as string = ConfigurationSettings.AppSettings("strConnessione")
        Dim cnDB As IDbConnection = New SqlConnection(strConnessione)
		
		
		
		' The filter is on rows for other rooms, so a user who is already in this room but also in
		' another one still appears, which is why the click handler checks again.
		Dim strSQL As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE (([UtentiStanze].[RUOLOLorleNo] ='User') AND ([UtentiStanze].[Stanza] <>@Stanza))"
		
        
        Dim cmdDB As IDbCommand = New SqlCommand
        cmdDB.CommandText = strSQL
        cmdDB.Connection = cnDB
		
		
		
		Dim parStanza as IDataParameter = new SqlParameter()
		parStanza.ParameterName = "@Stanza"
		parStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
		parStanza.DbType = DbType.String
		cmdDB.Parameters.Add(parStanza)
		
		Dim dadDB As IDbDataAdapter = New SqlDataAdapter()
		dadDB.SelectCommand = cmdDB
		
		
		Dim dstDB As DataSet = New DataSet()
		' The data adapter opens and closes the connection itself, so the cnDB.Close below only
		' matters if the connection was left open.
		dadDB.Fill(dstDB)
		
		
		If dstDB.Tables(0).Rows.Count <> 0 Then
			
			
			Try
				
				CheckBoxListPermessiUtente.Visible = True
				ButtonInsertUser.Visible = True
				
				DropDownListUtente.DataSource = dstDB.Tables(0)
				DropDownListUtente.DataTextField = dstDB.Tables(0).Columns("UsernameUtente").ToString()
				DropDownListUtente.DataValueField = dstDB.Tables(0).Columns("UsernameUtente").ToString()
				DropDownListUtente.DataBind()
				
				
				
				' Added after DataBind so the prompt comes last. It is selected so the validator
				' can reject a submit that never picked a real user.
				Dim item1 As New ListItem()
				
				item1.Text = "Seleziona un Utente"
				item1.Value = "Seleziona un Utente"
				item1.Selected = True
				DropDownListUtente.Items.Add(item1)
				
				
			Catch objException As Exception
				
				Dim HandlingError as HandlingError = new HandlingError()
				HandlingError.ErrorToHandle(objException)
				
			Finally
				
				cnDB.Close()
			End Try
			
		Else
			
			DropDownListUtente.Visible = FALSE
			CheckBoxListPermessiUtente.Visible = FALSE
			ButtonInsertUser.Visible = FALSE
			
			
			' With no candidates, the alert is shown and the top frame goes back to default.aspx.
			' The same "codice" key is used by every alert on this page.
			Page.RegisterStartupScript("codice","<script>alert('Non ci sono Utenti disponibili all\'inserimento in questa Stanza');top.location.href = ""default.aspx"";</script>")
			
		End If
		
	End Sub
	
	Private Sub ButtonInsertUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInsertUser.Click

        ' The validator rejects the "Seleziona un Utente" prompt; the click still arrives, so stop here.
        If Not Page.IsValid Then Exit Sub
       dim UsernameUtente as string


		dim strConnessione as string = ConfigurationSettings.AppSettings("strConnessione")
        Dim cnDB As IDbConnection = New SqlConnection(strConnessione)
		
		
        
      	dim ParUsername as IDataparameter
		dim Parstanza as IDataParameter

		
         ' Checks for an existing row with this exact user, room and 'User' role, which is the
         ' duplicate that UltimateInsert would otherwise create.
         Dim strSQL As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza]" _
            & " FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND (" _
            & "[UtentiStanze].[Stanza] = @Stanza) AND (" _
            & "[UtentiStanze].[RuoloLorleNo] = 'User'))"
			
        Dim cmdDB As IDbCommand = New SqlCommand
        cmdDB.CommandText = strSQL
        cmdDB.Connection = cnDB
		
			parUsername = New SqlParameter
			parUsername.ParameterName = "@UsernameUtente"
			' The username comes from the item text, which equals its value because both are bound
			' to UsernameUtente.
			parUsername.Value = Me.DropDownListUtente.SelectedItem.Text
			parUsername.DbType = DbType.String
			cmdDB.Parameters.Add(parUsername)
		
		
			Parstanza = new SqlParameter
			parstanza.ParameterName = "@Stanza"
			parstanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
			parstanza.DbType = DbType.String
			cmdDB.Parameters.Add(parstanza)
		
		
        cnDB.Open()
  
	'Utilizziamo il DataReader che lavora velocemente ed evita l'utilizzo del Fill
        Dim drUtente As IDataReader = cmdDB.ExecuteReader(CommandBehavior.CloseConnection)
		
			Try
				
				' Only whether any row came back matters. If several match, the loop keeps the
				' last username.
				while drUtente.Read()
					UsernameUtente = Convert.ToString(drUtente("UsernameUtente"))
				end while
				'Se non è stato ancora inserito procediamo
				if UsernameUtente = "" then
					
					' The user variable is still Nothing when no row was read, which compares
					' equal to "", so only a user absent from this room is inserted.
					UltimateInsert("pippo")
					
				else
					
					' A duplicate produces no write. The alert is shown and the top frame reloads
					' CreatePlainUserForRoom.aspx.
					Page.RegisterStartupScript("codice","<script>alert('Questo Utente è già stato inserito\nE\' possibile inserirne un\'altro');top.location.href ='CreatePlainUserForRoom.aspx';</script>")
				end if
								
			Catch objException As Exception
				
				Dim HandlingError as HandlingError = new HandlingError()
				HandlingError.ErrorToHandle(objException)
				
			Finally
				
				cnDB.Close()
			End Try
			
		
		
		
	End Sub
	
	''' <summary>
	''' Inserts the membership row and, only if the insert succeeds, builds and sends the
	''' notification mail.
	''' </summary>
	Private Sub UltimateInsert(ByVal value As String)
		
		
		Dim strConnessione as string = ConfigurationSettings.AppSettings("strConnessione")
        Dim cnDB As IDbConnection = New SqlConnection(strConnessione)
		
		
		 Dim ParAbilitatoInserimentoEventi As IDataParameter
        Dim parAbilitatoInserimentoNews As IDataParameter
       Dim parAbilitatoInserimentoDocumenti As IDataParameter
	   
	    Dim parUsername As IDataParameter
        Dim parstanza As IDataParameter
	  
	  
        Dim strSQL As String
        ' The role is fixed to 'User' in the SQL text, matching the role both lookups filter on.
        strSQL = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], " _
        & "[AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti])" _
        & " VALUES (" _
        & "@UsernameUtente, " _
        & "@Stanza, " _
        & "'User', " _
        & "@AbilitatoInserimentoEventi, " _
        & "@AbilitatoInserimentoNews, " _
        & "@AbilitatoInserimentoDocumenti)"
		
        Dim cmdDB As IDbCommand = New SqlCommand
        cmdDB.CommandText = strSQL
        cmdDB.Connection = cnDB


			parUsername = New SqlParameter
			parUsername.ParameterName = "@UsernameUtente"
			parUsername.Value = Me.DropDownListUtente.SelectedItem.Text
			parUsername.DbType = DbType.String
			cmdDB.Parameters.Add(parUsername)


			parstanza = new SqlParameter
			parstanza.ParameterName = "@Stanza"
			parstanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
			parstanza.DbType = DbType.String
			cmdDB.Parameters.Add(parstanza)


           ParAbilitatoInserimentoEventi = New SqlParameter
        ParAbilitatoInserimentoEventi.ParameterName = "@AbilitatoInserimentoEventi"
		' Iif maps a ticked box to 1 and an unticked one to 0, sent as a Boolean column. For
		' example, ticking only News gives 0, 1, 0 for events, news and documents.
		ParAbilitatoInserimentoEventi.Value = Iif(Me.CheckBoxListPermessiUtente.Items(0).Selected= True,1,0)
        ParAbilitatoInserimentoEventi.DbType = DbType.Boolean
		cmdDB.Parameters.Add(ParAbilitatoInserimentoEventi)


		ParAbilitatoInserimentoNews = New SqlParameter
        ParAbilitatoInserimentoNews.ParameterName = "@AbilitatoInserimentoNews"
		ParAbilitatoInserimentoNews.Value = Iif(Me.CheckBoxListPermessiUtente.Items(1).Selected= True,1,0)
        ParAbilitatoInserimentoNews.DbType = DbType.Boolean
		cmdDB.Parameters.Add(ParAbilitatoInserimentoNews)


		ParAbilitatoInserimentoDocumenti = new SqlParameter
        ParAbilitatoInserimentoDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
		ParAbilitatoInserimentoDocumenti.Value = Iif(Me.CheckBoxListPermessiUtente.Items(2).Selected = True ,1,0)
        ParAbilitatoInserimentoDocumenti.DbType = DbType.Boolean
		cmdDB.Parameters.Add(ParAbilitatoInserimentoDocumenti)


        cnDB.Open()

        Try
            

            ' If this throws, the mail text below is never built, so no mail or success alert
            ' follows a failed insert. The exception goes to HandlingError instead.
            cmdDB.ExecuteNonQuery()
			
			'INSERIMENTO MAIL APRILE
			
			
			'MODIFICA AGOSTO 2008
			dim TestoMail as string
			
			' The body is HTML, with "<br/>" separating lines, because AdvertModifiedUser sends it
			' with MailFormat.Html.
			TestoMail = "Gentile Utente<br/>" _
			& "Sei stato inserito nella Stanza " _
			& Convert.ToString(Session("NomeStanzaAdminRoom")) _
			& " <br/>"
			
			
			
			'MODIFICA FEBBRAIO 2009
			
			if 	Iif(Me.CheckBoxListPermessiUtente.Items(0).Selected= True,1,0) = 1 then
				
				TestoMail = TestoMail & "Sei abilitato all'inserimento di Eventi nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
					else
				TestoMail = TestoMail & "Non sei abilitato all'inserimento di Eventi  nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
				end if
				
			if 	Iif(Me.CheckBoxListPermessiUtente.Items(1).Selected= True,1,0) = 1 then
				
				TestoMail = TestoMail & "Sei abilitato all'inserimento di News nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
					else
				TestoMail = TestoMail & "Non sei abilitato all'inserimento di News nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
				end if
				
			if 	Iif(Me.CheckBoxListPermessiUtente.Items(2).Selected = True,1,0) = 1 then
				
				TestoMail = TestoMail & "Sei abilitato all'inserimento di Documenti nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
					else
				TestoMail = TestoMail & "Non sei abilitato all'inserimento di Documenti nella Stanza " _
				& Convert.ToString(Session("NomeStanzaAdminRoom"))	& "<br/>"
				end if
				
				' A footer from configuration is appended last.
				TestoMail = TestoMail & configurationsettings.AppSettings("TestoFooter")
				
			'MODIFICA FEBBRAIO 2009 FINO A QUI
			
			Me.AdvertModifiedUser(DropDownListUtente.SelectedValue,TestoMail)
			
			

            
        Catch objException As Exception

            Dim HandlingError As HandlingError = New HandlingError()
            HandlingError.ErrorToHandle(objException)


        Finally

            cnDB.Close()

        End Try
		
		
	End Sub
	
	
	''' <summary>
	''' Sends the message through System.Web.Mail, using the SMTP server named in configuration.
	''' </summary>
	Public Sub AdvertModifiedUser(ByVal UserMail As String, ByVal TestoMail As String)
		
		
		
        Dim msg As New MailMessage()
        With msg
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        ' SmtpServer is a shared static setting, so it is assigned before every send.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Try
            SmtpMail.Send(msg)
			' The success alert and redirect are registered only after Send returns, so a mail
			' failure leaves the page without them even though the row is already inserted.
			Page.RegisterStartupScript("codice","<script>alert('L\'Utente è stato inserito');top.location.href = ""CreatePlainUserForRoom.aspx"";</script>")
			
        Catch ex As Exception
            ' On a send failure the exception text is written into the response and nothing is
            ' rethrown.
            Response.Write(ex.ToString())
        End Try
		
		
	End Sub
	
	Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged
		
		

		
		
	End Sub
End Class
