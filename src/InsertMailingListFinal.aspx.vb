Imports System
Imports System.Configuration
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports LorleNo.LorleNoNamespace
Imports WebControlCaptcha

Public Class InsertMailingListFinal
    Inherits System.Web.UI.Page

    'REGIONE USO OBBLIGATORIO-NON MODIFICARE

#Region " Codice generato da Progettazione Web Form "

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    'NOTA: la seguente dichiarazione segnaposto è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo richiesto da Progettazione Web Form.
        'Non modificarlo utilizzando l'editor del codice.
        InitializeComponent()
    End Sub

#End Region

    'FINE AREA CODICE USO OBBLIGATORIO

#Region "Declarations"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Solo il link firmato nella mail di iscrizione (InsertPublicMailingList) inserisce i dati che porta
        If Not Page.IsPostBack AndAlso LorleNoClassLibrary.FirmaValida(Request.QueryString("Firma"), Request.QueryString("UsernameToInsert"), Request.QueryString("Nome"), Request.QueryString("Cognome"), Request.QueryString("Telefono"), Request.QueryString("Cellulare"), Request.QueryString("Azienda"), Request.QueryString("RuoloAzienda")) Then
            InserimentoDefinitivo(Request.QueryString("UsernameToInsert").ToString)
        End If
    End Sub

    Sub InserimentoDefinitivo(ByVal User As String)

        Dim NomeTemp As String
        Dim CelTemp As String
        Dim CognomeTemp As String
        Dim TelefonoTemp As String
        Dim Azienda As String
        Dim RuoloAzienda As String

        NomeTemp = Request.QueryString("Nome").ToString
        CognomeTemp = Request.QueryString("Cognome").ToString
        TelefonoTemp = Request.QueryString("Telefono").ToString
        CelTemp = Request.QueryString("Cellulare").ToString
        Azienda = Request.QueryString("Azienda").ToString
        RuoloAzienda = Request.QueryString("RuoloAzienda").ToString

        'Creo un'istanza della classe libreria di funzionalità utili
        Dim objLorleNoClassLibrary As New LorleNoClassLibrary

        'Creo un'istanza dell'oggetto connessione al DB
        Dim objConnection As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'Definisco la stringa di testo del comando da eseguire sul DB
        Dim strSQL As String = "INSERT INTO [UtentiPublicMailingList] ([Username], [Nome], [Cognome], [Telefono], [Cellulare], [Azienda], [RuoloAzienda], [Attivo]) VALUES (@Username, @Nome, @Cognome, @Telefono, @Cellulare, @Azienda, @RuoloAzienda, 1)"
        'Creo un'istanza dell'oggetto comando connesso al DB e inserisco stringa di testo
        Dim objCommand As IDbCommand = New SqlClient.SqlCommand()
        'Imposto la stringa di testo in CommandText
        objCommand.CommandText = strSQL
        'Imposto l'oggetto connessione al DB in Connection
        objCommand.Connection = objConnection
        'Dichiaro e inizializzo i parametri (prevengono le SQL Injections)
        Dim MyParam As IDataParameter = New SqlClient.SqlParameter()

        'Inserimento di tutti i parametri
        MyParam.ParameterName = "@Username"
        MyParam.Value = User
        MyParam.DbType = DbType.String
        objCommand.Parameters.Add(MyParam)

        Dim InsertNome As IDataParameter = New SqlClient.SqlParameter()
        InsertNome.ParameterName = "@Nome"
        InsertNome.Value = objLorleNoClassLibrary.UpperCaseFirst(Trim(NomeTemp))
        InsertNome.DbType = DbType.String
        objCommand.Parameters.Add(InsertNome)

        Dim InsertCognome As IDataParameter = New SqlClient.SqlParameter()
        InsertCognome.ParameterName = "@Cognome"
        InsertCognome.Value = objLorleNoClassLibrary.UpperCaseFirst(Trim(CognomeTemp))
        InsertCognome.DbType = DbType.String
        objCommand.Parameters.Add(InsertCognome)

        Dim InsertTel As IDataParameter = New SqlClient.SqlParameter()
        InsertTel.ParameterName = "@Telefono"
        InsertTel.Value = Trim(TelefonoTemp)
        InsertTel.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(InsertTel)

        Dim InsertCel As IDataParameter = New SqlClient.SqlParameter()
        InsertCel.ParameterName = "@Cellulare"
        InsertCel.Value = CelTemp
        InsertCel.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(InsertCel)

        Dim MyParamAz As IDataParameter = New SqlClient.SqlParameter()
        MyParamAz.ParameterName = "@Azienda"
        MyParamAz.Value = Trim(Server.HtmlDecode(Azienda))
        MyParamAz.DbType = DbType.String
        objCommand.Parameters.Add(MyParamAz)

        Dim MyParamRuoloAz As IDataParameter = New SqlClient.SqlParameter()
        MyParamRuoloAz.ParameterName = "@RuoloAzienda"
        MyParamRuoloAz.Value = Trim(Server.HtmlDecode(RuoloAzienda))
        MyParamRuoloAz.DbType = DbType.String
        objCommand.Parameters.Add(MyParamRuoloAz)

        'Apro la connessione al DB
        objConnection.Open()
        'Struttura principale che gestisce i comandi al DB
        Try
            'Eseguo il comando e inserisco i dati nel DB
            objCommand.ExecuteNonQuery()
            InsertMailingList(User)
        Catch ex As Exception
            Dim handleIt As New HandlingError
            handleIt.ErrorToHandle(ex)
        Finally
            'Sicurezza: chiudo la connessione al DB
            objConnection.Close()
        End Try
    End Sub

    Private Sub InsertMailingList(ByVal Username As String)

        'Creo un'istanza dell'oggetto connessione al DB
        Dim objConnection As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'Definisco la stringa di testo del comando da eseguire sul DB
        Dim strSQL As String = "INSERT INTO [UtentiMailingList] ([Username], [ListaPubblica], [Attivo]) VALUES (@Username, 1, 1)"
        'Creo un'istanza dell'oggetto comando connesso al DB e inserisco stringa di testo
        Dim objCommand As IDbCommand = New SqlClient.SqlCommand()
        'Imposto la stringa di testo in CommandText
        objCommand.CommandText = strSQL
        'Imposto l'oggetto connessione al DB in Connection
        objCommand.Connection = objConnection
        'Dichiaro e inizializzo i parametri (prevengono le SQL Injections)
        Dim MyParam As IDataParameter = New SqlClient.SqlParameter()

        'Inserimento di tutti i parametri
        MyParam.ParameterName = "@Username"
        MyParam.Value = Username
        MyParam.DbType = DbType.String
        objCommand.Parameters.Add(MyParam)

        'Apro la connessione al DB
        objConnection.Open()
        'Struttura principale che gestisce i comandi al DB
        Try
            'Eseguo il comando e inserisco i dati nel DB
            objCommand.ExecuteNonQuery()
            SendMailUser()
        Catch ex As Exception
            Dim handleIt As New HandlingError
            handleIt.ErrorToHandle(ex)
        Finally
            'Sicurezza: chiudo la connessione al DB
            objConnection.Close()
        End Try

    End Sub

    Sub SendMailUser()

        Dim Body As String

        Body = ConfigurationSettings.AppSettings("TestoHeader")
        Body = Body & "Benvenuto " & Server.HtmlEncode(Request.QueryString("Nome").ToString) & ",<br/>"
        Body = Body & "La tua iscrizione alla MailingList LorleNo è avvenuta con successo"
        Body = Body & "<br/>" & ConfigurationSettings.AppSettings("TestoFooter")

        'Creo un'istanza della classe mail
        Dim emailUser As New System.Web.Mail.MailMessage()

        'Imposto tutte le proprietà della classe mail
        With emailUser
            .To = Request.QueryString("UsernameToInsert").ToString
            .From = "LorleNo@localhost"
            .Subject = "Benvenuto in LorleNo"
            .Body = Body
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With

        'Stabilisco il server SMTP
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            'Invio l'e-mail 
            SmtpMail.Send(emailUser)
            Page.RegisterStartupScript("codice", "<script>alert('L\'iscrizione si è conclusa felicemente');top.location.href = ""Default.aspx"";</script>")
        Catch exc As Exception
            'Notifica l'errore
            Response.Write(exc.ToString)
        End Try
    End Sub

#End Region

End Class
