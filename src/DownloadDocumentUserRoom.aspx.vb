Imports System
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.Configuration
Imports System.Web.UI.WebControls

Imports System.Data 
Imports System.Data.SqlClient

Imports System.Web.Security
Imports System.Security.Principal

Public Class DownloadDocumentUserRoom
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PanelInserimentoDocumenti As System.Web.UI.WebControls.Panel
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents InserimentoDocumento As System.Web.UI.WebControls.Button
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents Etichetta As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Counter As Integer 'Dichiara una variabile di tipo Integer per memorizzare il 

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()

        'CONTROLLO CHE L'UTENTE SIA LOGGATO
        If (Session("UserRoom") = "") Then
            'L'UTENTE NON E' LOGGATO PERTANTO LO RIPORTO ALLA PAGINA DEI LOGIN
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Page.IsPostBack Then

            PopulateDatagridDocumentiAttivi()

        End If

    End Sub


    Sub PopulateDatagridDocumentiAttivi()


        'Initialize the ADO connection and initialize
        Dim strSQL As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
        Dim objAdoConnection As IDbConnection = New System.Data.SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New System.Data.SqlClient.SqlCommand
        Dim objParameter As IDataParameter


        'SETTING PROPRIETA DEL COMMAND
        objAdoCommand.CommandText = strSQL
        objAdoCommand.Connection = objAdoConnection

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameter = New SqlParameter
        objParameter.ParameterName = "@StanzaRelativaAlDocumento"
        objParameter.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameter.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameter)


        Dim da As IDbDataAdapter = New SqlDataAdapter

        da.SelectCommand = objAdoCommand

        Dim ds As DataSet = New DataSet

        'POPOLO IL DATASET
        da.Fill(ds)

        If ds.Tables(0).Rows.Count = 0 Then

            DataGridDocumentiAttivi.Visible = False

        Else

            DataGridDocumentiAttivi.Visible = True


            'POPOLO IL DATAGRID DEI dDOCUMENTI ATTIVI CON I DOCUMENTI PRESENTI IN QUESTO MOMENTO NELLA CARTELLA DOCUMENTI ATTIVI
            DataGridDocumentiAttivi.DataSource = ds
            DataGridDocumentiAttivi.DataBind()

        End If

    End Sub

    'FUNZIONANTE AL 100% FUNZIONE FONDAMENTALE PER LA GESTIONE DEL PAGING DEL DATAGRID DEI DOCUMENTI ARCHIVIATI 


    'PAGING DATA GRID

    Function PopulateDatagridDocumentiAttiviPaging() As DataSet


        'Initialize the ADO connection and initialize
        Dim strSQL As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
        Dim objAdoConnection As IDbConnection = New System.Data.SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New System.Data.SqlClient.SqlCommand
        Dim objParameter As IDataParameter


        'SETTING PROPRIETA DEL COMMAND
        objAdoCommand.CommandText = strSQL
        objAdoCommand.Connection = objAdoConnection

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameter = New SqlParameter
        objParameter.ParameterName = "@StanzaRelativaAlDocumento"
        objParameter.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameter.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameter)


        Dim da As IDbDataAdapter = New SqlDataAdapter

        da.SelectCommand = objAdoCommand

        Dim ds As DataSet = New DataSet

        'POPOLO IL DATASET
        da.Fill(ds)

        Return ds

    End Function

    'FUNZIONE FINALIA DETERMINARE IL TIPO DI ICONCINA ASSOCIATA AL DOCUMENTO DA SCARICARE

    Function ControllaTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".doc"
                Return "../APP_Skin/img/DocumentIcons/doc.gif"

            Case ".rtf"
                Return "../APP_Skin/img/DocumentIcons/rtf.gif"

            Case ".xls"
                Return "../APP_Skin/img/DocumentIcons/xls.gif"

            Case ".ppt"
                Return "../APP_Skin/img/DocumentIcons/ppt.gif"

            Case ".pdf"
                Return "../APP_Skin/img/DocumentIcons/pdf.gif"

            Case ".txt"
                Return "../APP_Skin/img/DocumentIcons/txt.gif"

            Case ".zip"
                Return "../APP_Skin/img/DocumentIcons/zip.gif"

            Case ".rar"
                Return "../APP_Skin/img/DocumentIcons/rar.gif"

            Case ".jpg"
                Return "../APP_Skin/img/DocumentIcons/jpg.gif"

            Case ".jpeg"
                Return "../APP_Skin/img/DocumentIcons/jpeg.gif"

            Case ".tiff"
                Return "../APP_Skin/img/DocumentIcons/tif.gif"

            Case ".tif"
                Return "../APP_Skin/img/DocumentIcons/tif.gif"

            Case ".png"
                Return "../APP_Skin/img/DocumentIcons/png.gif"
            Case Else
                Return "../APP_Skin/img/DocumentIcons/unknown.gif"

        End Select
    End Function

    'FUNZIONE PER STABILIRE LE INFORMAZIONI DA DARE RELATIVE AL DOCUMENTO IN QUANTO CONTIENE DELLE INFORMAZIONI PER I FRUITORI DEL SITO CHE INSERIRANNO TIPI DI INFORMA DIVERSI

    Function InformazioniTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".txt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessario un semplice lettore di File testo come Notepad"

            Case ".doc"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"

            Case ".rtf"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"

            Case ".xls"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"

            Case ".ppt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"

            Case ".pdf"
                Return "Per visualizzare adeguatamente questo tipo di File è necessario Acrobat reader oppure un'altra applicazione compatibile "

            Case ".zip"
                Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"

            Case ".rar"
                Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"

            Case Else
                Return "Non sono disponibili informazioni circa questo tipo di File"

        End Select
    End Function


    'FUNZIONE FONDAMENTALE IN QUANTO PERMETTE DI RESTITURE LE INFORMAZIONI NEL DATAGRID E SOPRATTUTTO DI ESEGUIRE IL DOWNLOAD
    '1) DOWNLOAD tramite pulsante di download all'interno del datagrid
    '2) CONTROLLO SUL LINK button del nome del documento che sarà usato per far apparire la form con tutti i dati in modo da poter inserire velocemente il documento


    'FUNZIONE PER IL DOWNLOAD DEI FILES PER IL DOWNLOAD ATTRAVERSO LINK BUTTON E DOWNLOAD BUTTON COME NELLA VERSIONE DI FUNZIONI PRELIMINARE


    ''''-----------------------------------FUNZIONE DI DOWNLOAD DEL FILE-----------------------------------
    'funzione di download
    Public Sub CommandBtn_Click(sender As Object, e As CommandEventArgs)

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New SqlCommand("SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)", myConnection)

        Dim objParameterID_Documento As IDataParameter
        Dim objParameterStanza As IDataParameter

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterID_Documento = New SqlParameter
        objParameterID_Documento.ParameterName = "@ID_Documento"
        objParameterID_Documento.Value = CDec(e.CommandArgument)
        objParameterID_Documento.DbType = DbType.Decimal
        objAdoCommand.Parameters.Add(objParameterID_Documento)

        objParameterStanza = New SqlParameter
        objParameterStanza.ParameterName = "@StanzaRelativaAlDocumento"
        objParameterStanza.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameterStanza.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameterStanza)

        myConnection.Open()
        Dim dr1 As IDataReader = objAdoCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Dim IdFile As String
        Dim URLFile As String

        While dr1.Read()

            IdFile = CType(dr1("ID_Documento"), String)

            URLFile = CType(dr1("URLDocumentiAttiviLorleNo"), String)


        End While

        dr1.Close()


        Try

            DownloadFiles(IdFile, URLFile)

        Catch objException As Exception
            Dim HandlingErrorInstance As New HandlingError

            HandlingErrorInstance.ErrorToHandle(objException)

        Finally
            myConnection.Close()
        End Try

    End Sub

    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)

        Try

            Dim SelectedFile As System.IO.FileInfo

            Try
                SelectedFile = New System.IO.FileInfo(URLFile)

                If (SelectedFile.Exists) Then

                    Response.Clear()
                    Response.ClearHeaders()
                    Response.ClearContent()

                    Dim PulisciTitoloDocumento As String = SelectedFile.Name
                    'SOSTITUISCO LO SPAZIO CON %20 IN QUANTO GLI SPAZI NON E' POSSIBILE GESTIRLI IN UN ADD-HEADERS
                    PulisciTitoloDocumento = PulisciTitoloDocumento.Replace(" ", "%20")


                    Response.AddHeader("Content-Disposition", "attachment; filename=" & PulisciTitoloDocumento.Trim("'!@#$%^&*()_+".ToCharArray()))
                    Response.AddHeader("Content-Length", SelectedFile.Length.ToString())
                    Response.ContentType = "application/octet-stream"
                    Response.WriteFile(SelectedFile.FullName)
                    Response.End()
                Else
                    'reitera la pagina
                    Me.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
                End If

            Catch objException As Exception
                Dim HandlingErrorInstance As New HandlingError

                HandlingErrorInstance.ErrorToHandle(objException)


            End Try

        Finally
            If File.Exists(URLFile) Then Response.End()
        End Try

    End Sub

    '''''FUNZIONE DI DOWNLOAD DEL FILE VERSIONE DESKSTICA 

#Region "gestione-datagrid"

    Public Sub ShowCross(sender As Object, e As DataGridItemEventArgs)

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If CountRecordsArchiviedDocuments(CType(e.Item.FindControl("Etichetta"), Label).Text) = False Then
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = False

            Else
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = True

            End If

        End If

    End Sub

    Function CountRecordsArchiviedDocuments(ByVal Item As String) As Boolean

        'Initialize the ADO connection and initialize
        Dim strSQL As String = "SELECT [ArchivioDocumenti].[ID_Documento] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale)"
        Dim objAdoConnection As IDbConnection = New System.Data.SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New System.Data.SqlClient.SqlCommand

        Dim objParameter As IDataParameter

        'SETTING PROPRIETA DEL COMMAND
        objAdoCommand.CommandText = strSQL
        objAdoCommand.Connection = objAdoConnection

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameter = New SqlParameter
        objParameter.ParameterName = "@NomeDocumentoOriginale"

        objParameter.Value = Item
        objParameter.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameter)

        Dim da As IDbDataAdapter = New SqlDataAdapter

        da.SelectCommand = objAdoCommand

        Dim ds As DataSet = New DataSet

        'POPOLO IL DATASET
        da.Fill(ds)

        If ds.Tables(0).Rows.Count = 1 Then
            Return False


        ElseIf ds.Tables(0).Rows.Count > 1 Then
            Return True
        End If


    End Function

#End Region

    'funzione di download
    Public Sub CommandBtn_ClickScarica(sender As Object, e As CommandEventArgs)

        ' RETRIEVES  SQL
        Dim strSQL As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        Dim objAdoConnection As IDbConnection = New System.Data.SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New System.Data.SqlClient.SqlCommand
        Dim objParameter As IDataParameter

        'SETTING PROPRIETA DEL COMMAND
        objAdoCommand.CommandText = strSQL
        objAdoCommand.Connection = objAdoConnection

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameter = New SqlParameter
        objParameter.ParameterName = "@ID_Documento"
        objParameter.Value = CDec(e.CommandArgument)
        objParameter.DbType = DbType.Decimal
        objAdoCommand.Parameters.Add(objParameter)

        objParameter = New SqlParameter
        objParameter.ParameterName = "@StanzaRelativaAlDocumento"
        objParameter.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameter.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameter)


        Dim da As IDbDataAdapter = New SqlDataAdapter

        da.SelectCommand = objAdoCommand

        Dim ds As DataSet = New DataSet

        'POPOLO IL DATASET
        da.Fill(ds)


        Try

            ' SCORRO TUTTI I RECORD PRESENTI NELLA TABELLA RESTITUTI 
            'DALLA STORED PROCEDURE E LI ASSEGNO AI VARI CONTROLLI

            Dim MyRow As DataRow = ds.Tables(0).Rows(0)

            TextBoxNote.Text = Server.HtmlDecode(MyRow("NoteDocumento").ToString())


            PanelInserimentoDocumenti.Visible = True

            'RIMUOVO IL DATAGRID DOCUMENTI ATTIVI ATTUALMENTE PRESENTE 

            DataGridDocumentiAttivi.Visible = False

        Catch objException As Exception
            'GESTIONE DEGLI ERRORI

            Dim HandlingErrorInstance As New HandlingError

            HandlingErrorInstance.ErrorToHandle(objException)
        Finally
            objAdoConnection.Close()
        End Try

    End Sub


    Public Sub VaiAdArchivio(sender As Object, e As CommandEventArgs)

        Session("NomeDocumentoOriginale") = CType(e.CommandArgument, String)
        Response.Redirect("FastDocumentArchive.aspx")

    End Sub

    Private Sub InserimentoDocumento_Click(sender As Object, e As System.EventArgs) Handles InserimentoDocumento.Click

        'PREPARO IL COMANDO DI SELECT IN MONIERA DARE IN OUTPUT IL NOME DEL DOCUMENTO CON MODIFICATO O IL TITOLO

        Dim sql As String = "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE (([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento))"

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        'SELEZIONO SOLO IL NOME DEL DOCUMENTO ORIGINALE
        Dim objAdoCommand As IDbCommand = New SqlCommand(sql, myConnection)

        Dim objParameterNomeDocumento As IDataParameter

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterNomeDocumento = New SqlParameter
        objParameterNomeDocumento.ParameterName = "@NomeDocumento"
        objParameterNomeDocumento.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        objParameterNomeDocumento.DbType = DbType.String
        objAdoCommand.Parameters.Add(objParameterNomeDocumento)
        objAdoCommand.Parameters.Add(New SqlParameter("@StanzaRelativaAlDocumento", Convert.ToString(Session("NomeStanzaUserRoom"))))


        myConnection.Open()
        Dim dr1 As IDataReader = objAdoCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Dim NomeOriginaleDelDocumento As String


        Try
            ''''''''NUOVA VERSIONE''''''''

            'APRO IL DATA READER 
            While dr1.Read()

                'SCRIVO IL NOME DEL DOCUMENTO RESTITUITO nel database rispetto al file che è presente in questo momento
                NomeOriginaleDelDocumento = CType(dr1("NomeDocumento"), String)

            End While

            'CONTROLLO CHE NON HO MODIFICATO IL NOME DEL DOCUMENTO PER CARICARLO INIZIALMENTE

            If (NomeOriginaleDelDocumento <> "") Then

                'EFFETTUO UN CONTROLLO IN QUANTO SE PRECEDENTEMENTE DAL DATABASE NON ERA STATO RESTITUITO IL NOME DEL DOCUMENTO VUOL DIRE CHE E' STATO MODIFICATO O CORRETTO IL NOME

                InsertFileCartellaDocumentiAttivi()

            Else

                'REITERA LA PAGINA
                Me.RegisterStartupScript("codice", "<script>alert('Hai modificato il nome del Documento\n Inseriscilo ancora con il nome originale che è ricordato nella pagina presente')</script>")

            End If

        Catch objException As Exception
            Dim HandlingErrorInstance As New HandlingError

            HandlingErrorInstance.ErrorToHandle(objException)
        Finally
            myConnection.Close()
        End Try


    End Sub

    Function CountRecord() As Integer

        Dim strSql As String = "SELECT [ArchivioDocumenti].[NomeDocumentoArchiviato], [ArchivioDocumenti].[NomeDocumentoOriginale], [ArchivioDocumenti].[StanzaRelativaAlDocumento]  FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale]  = @NomeDocumentoOriginale)"
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objAdoCommand As IDbCommand = New SqlCommand(strSql, myConnection)

        ' CONTO IL NUMERO DI PRODOTTI CHE SI RIFERISCONO AL DOCUMENTO DA INSERIRE NELL' ARCHIVIO
        'L'OGGETTIVO E QUELLO DI AVERE COME NOME DEL FILE NELLA CARTELLA DELL'ARCHIVIO IL "COUNTER+ _nome_file.estensione" come ad esempio "01_documento.doc"

        ' Query per sapere quanti record è stato letto dal Database Rispetto al Documento interessato 
        Dim objParameterNomeDocumentoOriginale As IDataParameter
        objParameterNomeDocumentoOriginale = New SqlParameter
        ' AGGIUNGO I PARAMETRI AL COMMAND
        objParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        objParameterNomeDocumentoOriginale.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        objParameterNomeDocumentoOriginale.DbType = DbType.String

        objAdoCommand.Parameters.Add(objParameterNomeDocumentoOriginale)

        myConnection.Open()
        Dim dr1 As IDataReader = objAdoCommand.ExecuteReader(CommandBehavior.CloseConnection)

            'INIZIALIZZO IL CONTATORE CHE UTILIZZERO' PER CONTARE IL RECORD SELEZIONATO DAL DATABASE 
            Counter = 1

            'LEGGO IL DATABASE 
            While dr1.Read()

                '' INCREMENTO IL CONTATORE 
                Counter = Counter + 1

                ' MEMORIZZO LA STANZA DELLE VERSIONI ARCHIVIATE (L'INSERIMENTO NELL'ARCHIVIO USA LA STANZA DELLA SESSIONE)
                Me.ViewState("StanzaRelativaAlDocumento") = dr1("StanzaRelativaAlDocumento")


            End While

        CountRecord = Counter
        'CHIUDO LA CONNESSIONE 
        myConnection.Close()
    End Function

    Public Sub InsertFileCartellaDocumentiAttivi()
        'PREPARIAMO IL CASO DI PROBLEMI CON LE REGEDIT RITARANDO L'ATTO FISICO DELL'UPLOAD FISICO DEL FILE NELLA CARTELLA PREVISTA ALL'INTERNO DEL WEB SERVER

        'BLOCCO TASTO INSERISCI DOCUMENTO PER TUTTO IL TEMPO DI UPLOAD 
        InserimentoDocumento.Enabled = False
        InserimentoDocumento.Text = "Inserimento in corso..."

        Try

            'PREPARO IL NOME DEL DOCUMENTO 
            Dim NomeDocumentoOriginale As String = System.IO.Path.GetFileName(MyFile.PostedFile.FileName)

            'PREPARO IL NOME FINA DEL DOCUMENTO DA INSERIRE CON IL CONTATORE COSI' DA RIVEDERE ANCHE UNA SERIE DI VERSIONI PER DOCUMENTI CHE HANNO COME TIPOLOGIA ALLEGATO STATO DI AVANZAMENTO TECNICO (SAL)

            Dim NomeFileDaArchiviare As String = "Versione " & CountRecord().ToString() & " " & NomeDocumentoOriginale

            'ASSEGNO IL NOME Originale DEl DOCUMENTO AD UNA CHIAVE DI VIEWSTATE 
            Me.ViewState("NomeDocumentoOriginale") = NomeDocumentoOriginale

            'ASSEGNO IL NOME DEL DOCUMENTO DA ARCHIVIARE PER OTTENERE UNA MODIFICA CHE MANTIENE LO STORICO  
            Me.ViewState("NomeFileDaArchiviare") = NomeFileDaArchiviare

            'UPLOAD DELL'EFFETTIVO DOCUMENTO A LOCAL SERVER NELLA CARTELLA DOCUMENTI ATTIVI VERO E PROPRIO LAVORO FISICO

            MyFile.PostedFile.SaveAs(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeDocumentoOriginale)

            'COPIO ANCHE NELLA CARTELLA DI ARCHIVIO DOCUMENTI 
            File.Copy(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeDocumentoOriginale, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)
            File.SetAttributes(ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare, FileAttributes.ReadOnly)

            'FUNZIONE DI INSERIMENTO DELLE INFORMAZIONI DI UPLOAD NEL DATABASE
            UpdateDatabase(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeDocumentoOriginale, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)

        Catch objException As Exception
        'GESTIONE DEGLI ERRORI
        Dim HandlingErrorInstance As New HandlingError

        HandlingErrorInstance.ErrorToHandle(objException)
    End Try


End Sub



    Sub UpdateDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        'INSERIMENTO DELLE INFORMAZIONI RELATIVE AL FILE DI UPLOAD NEL DATABASE IN MOMENTI DISTINTI 

        ' INSERIMENTO DEI VALORI DI UPDATE NELLA PRIMA PARTE DELL'UPLOAD DEI FILES
        Dim sql As String = "UPDATE [Documenti] SET [NoteDocumento]=@NoteDocumento, [URLDocumentiAttiviLorleNo]=@URLDocumentiAttiviLorleNo, [URLArchivioDocumentiLorleNo]=@URLArchivioDocumentiLorleNo, [UsernameUltimoRevisore]=@UsernameUltimoRevisore, [DataUltimaModifica]=@DataUltimaModifica WHERE ([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        'INITIALIZE AD CONNECTION
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim MyCmd As IDbCommand = New SqlCommand(sql, myConnection)

        Dim objParameterNomeDocumento, objParameternoteDocumento, objParameterDocumentiAttivi, objParameterDocumentiArchivio, objParameterUsernameUltimoRevisore, objParameterDataUltimaModifica As IDataParameter

        'objParameterNomeDocumento

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterNomeDocumento = New SqlParameter
        objParameterNomeDocumento.ParameterName = "@NomeDocumento"
        objParameterNomeDocumento.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        objParameterNomeDocumento.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterNomeDocumento)
        MyCmd.Parameters.Add(New SqlParameter("@StanzaRelativaAlDocumento", Convert.ToString(Session("NomeStanzaUserRoom"))))


        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameternoteDocumento = New SqlParameter
        objParameternoteDocumento.ParameterName = "@NoteDocumento"
        objParameternoteDocumento.Value = Trim(Server.HtmlEncode(TextBoxNote.Text))
        objParameternoteDocumento.DbType = DbType.String
        MyCmd.Parameters.Add(objParameternoteDocumento)

        'URLDocumentiAttiviLorleNo

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterDocumentiAttivi = New SqlParameter
        objParameterDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        objParameterDocumentiAttivi.Value = URLDocumentiAttivi
        objParameterDocumentiAttivi.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterDocumentiAttivi)

        'URLArchivioDocumentiLorleNo

        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterDocumentiArchivio = New SqlParameter
        objParameterDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        objParameterDocumentiArchivio.Value = URLDocumentiArchivio
        objParameterDocumentiArchivio.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterDocumentiArchivio)

        'UsernameUltimoRevisore
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterUsernameUltimoRevisore = New SqlParameter
        objParameterUsernameUltimoRevisore.ParameterName = "@UsernameUltimoRevisore"
        objParameterUsernameUltimoRevisore.Value = Me.User.Identity.Name
        objParameterUsernameUltimoRevisore.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterUsernameUltimoRevisore)

        'DataUltimaModifica
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterDataUltimaModifica = New SqlParameter
        objParameterDataUltimaModifica.ParameterName = "@DataUltimaModifica"
        objParameterDataUltimaModifica.Value = DateTime.Now
        objParameterDataUltimaModifica.DbType = DbType.DateTime
        MyCmd.Parameters.Add(objParameterDataUltimaModifica)


        Dim rowsAffected As Integer = 0

        'OPEN THE CONNECTION
        myConnection.Open()

        Try
            'ESEGUO LA PRIMA STORED PROCEDURE DI INSERIMENTO DEI DATI
            MyCmd.ExecuteNonQuery()

            'ESEGUO LA FUNZIONE DI INSERIMENTO PER L'AGGIORNAMENTO INTEGRATO ALL'UPLOAD DEL DOCUMENTO
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)


        Catch objException As Exception
            'GESTIONE DEGLI ERRORI
            Dim HandlingErrorInstance As New HandlingError

            HandlingErrorInstance.ErrorToHandle(objException)


        Finally
            myConnection.Close()
        End Try

    End Sub

 

    Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        'FUNZIONE DI ARCHIVIO DEI DOCUMENTI IN UN LUOGO FISICAMENTE DISTINTO 
        Dim sql As String = "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"

        'INITIALIZE AD CONNECTION
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim MyCmd As IDbCommand = New SqlCommand(sql, myConnection)

        Dim objParameterIPAddress, objParameterUsername, objParameterNomeFileDocumento, objParameterNomeDocumentoOriginale, objParameterEstensioneDocumento, objParameterStanzaRelativaAlDocumento, objParameterURLDocumentiAttivi, objParameterURLDocumentiArchivio As IDataParameter


        'NomeDocumentoArchiviato
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterNomeFileDocumento = New SqlParameter
        objParameterNomeFileDocumento.ParameterName = "@NomeDocumentoArchiviato"
        objParameterNomeFileDocumento.Value = System.IO.Path.GetFileNameWithoutExtension(Me.ViewState("NomeFileDaArchiviare"))
        objParameterNomeFileDocumento.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterNomeFileDocumento)

        'NomeDocumentoOriginale
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterNomeDocumentoOriginale = New SqlParameter
        objParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        objParameterNomeDocumentoOriginale.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        objParameterNomeDocumentoOriginale.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterNomeDocumentoOriginale)


        'EstensioneFileDocumento
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterEstensioneDocumento = New SqlParameter
        objParameterEstensioneDocumento.ParameterName = "@EstensioneFileDocumento"
        objParameterEstensioneDocumento.Value = System.IO.Path.GetExtension(System.IO.Path.GetFileName(MyFile.PostedFile.FileName))
        objParameterEstensioneDocumento.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterEstensioneDocumento)

        'StanzaRelativaAlDocumento 
        objParameterStanzaRelativaAlDocumento = New SqlParameter
        objParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        objParameterStanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameterStanzaRelativaAlDocumento.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterStanzaRelativaAlDocumento)

        'URLDocumentiAttiviLorleNo
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterURLDocumentiAttivi = New SqlParameter
        objParameterURLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        objParameterURLDocumentiAttivi.Value = ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + Me.ViewState("NomeDocumentoOriginale")
        objParameterURLDocumentiAttivi.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterURLDocumentiAttivi)

        'URLArchivioDocumentiLorleNo
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterURLDocumentiArchivio = New SqlParameter
        objParameterURLDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        objParameterURLDocumentiArchivio.Value = ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + Me.ViewState("NomeFileDaArchiviare")
        objParameterURLDocumentiArchivio.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterURLDocumentiArchivio)


        'UsernameCreatoreDocumento
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterUsername = New SqlParameter
        objParameterUsername.ParameterName = "@UsernameCreatoreDocumento"
        objParameterUsername.Value = Me.User.Identity.Name
        objParameterUsername.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterUsername)

        'IPAddressCreatoreDocumento
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        objParameterIPAddress = New SqlParameter
        objParameterIPAddress.ParameterName = "@IPAddressCreatoreDocumento"
        objParameterIPAddress.Value = Context.Request.UserHostAddress.ToString()
        objParameterIPAddress.DbType = DbType.String
        MyCmd.Parameters.Add(objParameterIPAddress)

        'DataCreazione
        'SETTING PARAMETRI DI INPUT ALLA STORED PROCEDURE O ALLA QUERY
        Dim objParameterDataCreazione As IDataParameter = New SqlParameter
        objParameterDataCreazione.ParameterName = "@DataCreazione"
        objParameterDataCreazione.Value = DateTime.Now
        objParameterDataCreazione.DbType = DbType.DateTime
        MyCmd.Parameters.Add(objParameterDataCreazione)


        ' Open the connection
        myConnection.Open()

        Try
            'ESEGUO LA STORED PROCEDURE
            MyCmd.ExecuteNonQuery()

            'SBLOCCO IL TASTO DI INSERIMENTO POICHE NON HO PIU' ERRORI
            InserimentoDocumento.Enabled = True
            InserimentoDocumento.Text = "Inserimento effettuato"

            'GESTIONE DEL MESSAGGIO DI CONFERMA DELL'INSERIMENTO DEL DOCUMENTO
            'Comunicazione all'utente della modifica del documento
            Me.RegisterStartupScript("codice", "<script>alert('Il Documento modificato è stato inserito');top.location.href = ""DownloadDocument.aspx"";</script>")


        Catch objException As Exception
            'GESTIONE DEGLI ERRORI
            Dim HandlingErrorInstance As New HandlingError

            HandlingErrorInstance.ErrorToHandle(objException)


        Finally
            myConnection.Close()
        End Try

    End Sub


    'PAGING DATA GRID

    Sub MyDataGrid_Page(sender As Object, e As DataGridPageChangedEventArgs)

        DataGridDocumentiAttivi.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub

    Sub BindGrid()

        DataGridDocumentiAttivi.DataSource = PopulateDatagridDocumentiAttiviPaging()
        DataGridDocumentiAttivi.DataBind()

    End Sub

End Class
