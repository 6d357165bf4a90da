Imports System.Web.UI.WebControls

''' <summary>
''' Page for one admin room, whose room name is in Session("NomeStanzaAdminRoom"). It lists that
''' room's active documents and streams a chosen one to the browser. It also accepts a new version
''' of an existing document: the file is saved under its plain name in the active folder, a numbered
''' read-only copy goes to the archive folder, the Documenti row is updated and an ArchivioDocumenti
''' row is appended. All connection strings and folders come from AppSettings, and all queries use
''' SqlClient parameters.
''' </summary>
Public Class DownloadDocumentAdminRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Bound on the first load by PopulateDatagridDocumentiAttivi and on page changes by BindGrid;
    ''' hidden while the upload panel is shown.
    ''' </summary>
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Made visible by CommandBtn_ClickScarica, which also hides the grid, so the upload form
    ''' replaces the list.
    ''' </summary>
    Protected WithEvents PanelInserimentoDocumenti As System.Web.UI.WebControls.Panel
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the notes that UpdateDatabase saves HTML-encoded; CommandBtn_ClickScarica fills it
    ''' with the decoded stored notes.
    ''' </summary>
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Its Click handler starts the upload chain; InsertFileCartellaDocumentiAttivi disables it and
    ''' InsertCartellaArchivio re-enables it only on success.
    ''' </summary>
    Protected WithEvents InserimentoDocumento As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Source of the uploaded file. Several methods each derive the document name again from
    ''' PostedFile.FileName instead of passing it along, so they all see the same base name, e.g.
    ''' "Report" for "Report.doc".
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    ''' <summary>
    ''' ShowCross reads a control with this ID inside each grid row through FindControl, not this
    ''' page-level field.
    ''' </summary>
    Protected WithEvents Etichetta As System.Web.UI.WebControls.Label

    'NOTA: l'istruzione seguente è richiesta da Progettazione Web Form.
    'Non modificarla nell'editor del codice.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODICEPROGETTAZIONE: il metodo InitializeComponent è richiesto per il supporto di Progettazione Web Form.
        '               Non modificarne il contenuto usando l'editor del codice.
        InitializeComponent()

        ' Session values come back as Object, and comparing Nothing with "" is True in Visual
        ' Basic, so a missing key and an empty value both sign the user out. This runs in Init,
        ' and Response.Redirect with one argument ends the response, so Page_Load and every
        ' handler are skipped for such a request.
        If Session("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' The URL is plain concatenation, so strPathHome must end with a slash for the result
            ' to be a valid path.
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") + "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per inizializzare la pagina
        If Not Page.IsPostBack Then
            ' On postbacks the grid rebuilds from view state, so the database is queried here only
            ' on the first request; page changes query again through BindGrid.
            PopulateDatagridDocumentiAttivi()
        End If
    End Sub

    ''' <summary>
    ''' Newest documents come first, since ID_Documento is sorted descending. With no rows the grid
    ''' is hidden rather than bound empty. Only a later call here with rows shows it again, because
    ''' BindGrid does not touch Visible.
    ''' </summary>
    Sub PopulateDatagridDocumentiAttivi()
        Dim myConnection As System.Data.IDbConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim mySELECTQuery As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
        Dim myCommand As System.Data.IDbCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = mySELECTQuery
        myCommand.Connection = myConnection
        Dim myParam_StanzaRelativaAlDocumento As System.Data.IDataParameter = New System.Data.SqlClient.SqlParameter
        myParam_StanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        ' Convert.ToString turns a missing session value into an empty string, so the query then
        ' matches only rows whose room is the empty string instead of failing.
        myParam_StanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam_StanzaRelativaAlDocumento.DbType = System.Data.DbType.String
        myCommand.Parameters.Add(myParam_StanzaRelativaAlDocumento)
        Dim myDataAdapter As System.Data.IDbDataAdapter = New System.Data.SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = myCommand
        Dim myDataSet As New System.Data.DataSet
        ' Fill opens the closed connection and closes it again, so this method needs no Open or
        ' Close.
        myDataAdapter.Fill(myDataSet)
        ' After Fill with a SELECT, Tables(0) exists even when no rows match, so the count is 0
        ' rather than an error.
        If myDataSet.Tables(0).Rows.Count = 0 Then
            DataGridDocumentiAttivi.Visible = False
        Else
            DataGridDocumentiAttivi.Visible = True
            DataGridDocumentiAttivi.DataSource = myDataSet
            DataGridDocumentiAttivi.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Same query and parameter as PopulateDatagridDocumentiAttivi, but it returns the data without
    ''' changing grid visibility. The two must stay identical, or paging will show different rows
    ''' from the first load.
    ''' </summary>
    Function PopulateDatagridDocumentiAttiviPaging() As DataSet
        Dim myConnection As System.Data.IDbConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim mySELECTQuery As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
        Dim myCommand As System.Data.IDbCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = mySELECTQuery
        myCommand.Connection = myConnection
        Dim myParam_StanzaRelativaAlDocumento As System.Data.IDataParameter = New System.Data.SqlClient.SqlParameter
        myParam_StanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        myParam_StanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam_StanzaRelativaAlDocumento.DbType = System.Data.DbType.String
        myCommand.Parameters.Add(myParam_StanzaRelativaAlDocumento)
        Dim myDataAdapter As System.Data.IDbDataAdapter = New System.Data.SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = myCommand
        Dim myDataSet As New System.Data.DataSet
        myDataAdapter.Fill(myDataSet)
        Return myDataSet
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive and needs the leading dot, so ".DOC" or "doc" both get
    ''' unknown.gif. The paths are relative to the folder one level above this page.
    ''' </summary>
    Function ControllaTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".doc" : Return "../APP_Skin/img/DocumentIcons/doc.gif"
            Case ".rtf" : Return "../APP_Skin/img/DocumentIcons/rtf.gif"
            Case ".xls" : Return "../APP_Skin/img/DocumentIcons/xls.gif"
            Case ".ppt" : Return "../APP_Skin/img/DocumentIcons/ppt.gif"
            Case ".pdf" : Return "../APP_Skin/img/DocumentIcons/pdf.gif"
            Case ".txt" : Return "../APP_Skin/img/DocumentIcons/txt.gif"
            Case ".zip" : Return "../APP_Skin/img/DocumentIcons/zip.gif"
            Case ".rar" : Return "../APP_Skin/img/DocumentIcons/rar.gif"
            Case ".jpg" : Return "../APP_Skin/img/DocumentIcons/jpg.gif"
            Case ".jpeg" : Return "../APP_Skin/img/DocumentIcons/jpeg.gif"
            ' ".tiff" and ".tif" share tif.gif.
            Case ".tiff" : Return "../APP_Skin/img/DocumentIcons/tif.gif"
            Case ".tif" : Return "../APP_Skin/img/DocumentIcons/tif.gif"
            Case ".png" : Return "../APP_Skin/img/DocumentIcons/png.gif"
            Case Else : Return "../APP_Skin/img/DocumentIcons/unknown.gif"
        End Select
    End Function

    ''' <summary>
    ''' Same matching rules as ControllaTipoFile. Image extensions have icons but fall to Case Else
    ''' here and get the generic message.
    ''' </summary>
    Function InformazioniTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".txt" : Return "Per visualizzare adeguatamente questo tipo di File è necessario un semplice lettore di File testo come Notepad"
            Case ".doc" : Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".rtf" : Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".xls" : Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".ppt" : Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".pdf" : Return "Per visualizzare adeguatamente questo tipo di File è necessario Acrobat reader oppure un'altra applicazione compatibile "
            Case ".zip" : Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"
            Case ".rar" : Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"
            Case Else : Return "Non sono disponibili informazioni circa questo tipo di File"
        End Select
    End Function

    ''' <summary>
    ''' Downloads the active file of the Documenti row whose ID arrives as the command argument: it
    ''' reads the stored active path, then hands it to DownloadFiles.
    ''' </summary>
    Sub CommandBtn_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim myConnection As System.Data.IDbConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim mySELECTQuery As String = "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento)"
        Dim myCommand As System.Data.IDbCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = mySELECTQuery
        myCommand.Connection = myConnection
        Dim myParam_ID_Documento As System.Data.IDataParameter = New System.Data.SqlClient.SqlParameter
        myParam_ID_Documento.ParameterName = "@ID_Documento"
        ' The argument must convert to Decimal; a non-numeric value throws here, outside any Try
        ' in this method.
        myParam_ID_Documento.Value = CType(e.CommandArgument, Decimal)
        myParam_ID_Documento.DbType = System.Data.DbType.Decimal
        myCommand.Parameters.Add(myParam_ID_Documento)

        myConnection.Open()
        Dim IdFile As String
        Dim URLFile As String
        Dim myReader As IDataReader
        ' CloseConnection ties the connection to the reader, so myReader.Close below also closes
        ' the connection; the Close in Finally then has nothing left to do.
        myReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        ' With several matches the last row read wins. With none, both variables stay Nothing;
        ' FileInfo then throws inside DownloadFiles, and its own handler deals with it.
        While myReader.Read
            IdFile = myReader.Item("ID_Documento")
            URLFile = myReader.Item("URLDocumentiAttiviLorleNo")
        End While
        myReader.Close()
        Try
            DownloadFiles(IdFile, URLFile)
        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' URLFile is a server file-system path, passed straight to FileInfo and WriteFile. On success
    ''' the response is ended, so nothing after this runs in the page lifecycle.
    ''' </summary>
    Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        Dim fileInfo As System.IO.FileInfo
        Try

            fileInfo = New System.IO.FileInfo(URLFile)
            If (fileInfo.Exists) Then
                Response.Clear()
                Response.ClearHeaders()
                Response.ClearContent()
                ' Spaces become %20, then Trim removes the listed characters only from the two
                ' ends of the name. For example, "(draft) v2.pdf" becomes "draft)%20v2.pdf", while
                ' characters inside the name stay.
                Response.AddHeader("Content-Disposition", "attachment; filename=" + fileInfo.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray))
                ' Taken from the file on disk, so the header matches the bytes WriteFile sends.
                Response.AddHeader("Content-Length", fileInfo.Length.ToString())
                ' A generic binary type together with the attachment disposition makes the browser
                ' save the file instead of rendering it.
                Response.ContentType = "application/octet-stream"
                Response.WriteFile(fileInfo.FullName)
                Response.End()
            Else
                ' Se il file non viene trovato e quindi non è presente informo l'utente
                Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
            End If
        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            ' When the file is missing the response is not ended, so the page renders normally and
            ' the alert registered above reaches the browser. A Nothing path also gives False
            ' here, since File.Exists returns False for null.
            If System.IO.File.Exists(URLFile) Then Response.End()
        End Try
    End Sub

    'Mostra o nasconde la croce a seconda che il documento corrente sia presente in archivio o meno
    Sub ShowCross(ByVal [sender] As Object, ByVal e As DataGridItemEventArgs)

        ' Only data rows hold the template controls; header, footer and pager rows are skipped so
        ' FindControl is not asked for controls they lack.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The row's Etichetta text is used as the original document name. The link shows only
            ' with two or more archived versions. With 0 rows the function result is never
            ' assigned, so it stays False; 1 row also gives False; 3 rows give True. This runs one
            ' query per data row on every bind.
            If CountRecordsArchiviedDocuments(CType(e.Item.FindControl("Etichetta"), System.Web.UI.WebControls.Label).Text) = False Then
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = False
            Else : CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = True
            End If
        End If

    End Sub

    'Permette di contare il numero dei Documenti nell'archivio da poter utilizzare per mostrare la croce oppure meno nella DataGrid
    Function CountRecordsArchiviedDocuments(ByVal Item As String) As Boolean
        ' Matches on NomeDocumentoOriginale alone, across all rooms; InsertCartellaArchivio stores
        ' that name without its extension.
        Dim myConnection As System.Data.IDbConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim mySELECTQuery As String = "SELECT [ArchivioDocumenti].[ID_Documento] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale)"
        Dim myCommand As System.Data.IDbCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = mySELECTQuery
        myCommand.Connection = myConnection
        Dim myParam_NomeDocumentoOriginale As System.Data.IDataParameter = New System.Data.SqlClient.SqlParameter
        myParam_NomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        myParam_NomeDocumentoOriginale.Value = Item
        myParam_NomeDocumentoOriginale.DbType = System.Data.DbType.String
        myCommand.Parameters.Add(myParam_NomeDocumentoOriginale)
        Dim myDataAdapter As System.Data.IDbDataAdapter = New System.Data.SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = myCommand
        Dim myDataSet As New System.Data.DataSet

        myDataAdapter.Fill(myDataSet)

        ' Exactly one row gives False and more than one gives True; with zero rows neither branch
        ' runs, so the Boolean default False is returned.
        If myDataSet.Tables(0).Rows.Count = 1 Then
            CountRecordsArchiviedDocuments = False
        ElseIf myDataSet.Tables(0).Rows.Count > 1 Then
            CountRecordsArchiviedDocuments = True
        End If

    End Function

    ''' <summary>
    ''' Opens the upload form for the chosen document: it loads the row by ID, shows the stored
    ''' notes for editing, and swaps the grid for the panel.
    ''' </summary>
    Sub CommandBtn_ClickScarica(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim myConnection As System.Data.IDbConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim mySELECTQuery As String = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento)"
        Dim myCommand As System.Data.IDbCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = mySELECTQuery
        myCommand.Connection = myConnection
        Dim myParam_ID_Documento As System.Data.IDataParameter = New System.Data.SqlClient.SqlParameter
        myParam_ID_Documento.ParameterName = "@ID_Documento"
        myParam_ID_Documento.Value = CType(e.CommandArgument, Decimal)
        myParam_ID_Documento.DbType = System.Data.DbType.Decimal
        myCommand.Parameters.Add(myParam_ID_Documento)
        Dim myDataAdapter As System.Data.IDbDataAdapter = New System.Data.SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = myCommand
        Dim myDataSet As New System.Data.DataSet
        ' Fill opens and closes the connection itself, outside the Try.
        myDataAdapter.Fill(myDataSet)
        Try
            ' If the ID matches no row, Rows(0) throws and the error handler runs, leaving the
            ' grid visible and the panel hidden.
            Dim row As DataRow = myDataSet.Tables(0).Rows(0)
            ' UpdateDatabase stores notes HTML-encoded, so decoding here shows the text as typed,
            ' e.g. "a &amp; b" comes back as "a & b".
            TextBoxNote.Text = Server.HtmlDecode(row("NoteDocumento").ToString)
            PanelInserimentoDocumenti.Visible = True
            DataGridDocumentiAttivi.Visible = False
        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the command argument to FastDocumentArchive.aspx through
    ''' Session("NomeDocumentoOriginale"). That page lists ArchivioDocumenti rows whose original
    ''' name equals this value and sends the user to CreateDocument.aspx when it is empty. Its Init
    ''' checks Session("AdministratorApplication"), not AdministratorRoom.
    ''' </summary>
    Sub VaiAdArchivio(ByVal [sender] As Object, ByVal e As CommandEventArgs)
        Session("NomeDocumentoOriginale") = CType(e.CommandArgument, String)
        Response.Redirect("FastDocumentArchive.aspx")
    End Sub

    ''' <summary>
    ''' Set by CountRecord; a page instance serves one request, so the value does not survive
    ''' postbacks.
    ''' </summary>
    Dim NumeroVersione As Integer

    ''' <summary>
    ''' Accepts an upload only when its base name already names a Documenti row in the current room,
    ''' so a new version must keep the original file name. On a match the whole save chain runs;
    ''' otherwise the user gets an alert and nothing is written.
    ''' </summary>
    Private Sub InserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InserimentoDocumento.Click
        Dim myconnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String
        strSQL = "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE (([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento))"

        Dim myCommand As IDbCommand = New SqlClient.SqlCommand
        myCommand.CommandText = strSQL
        myCommand.Connection = myconnection


        Dim myParam_NomeDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_NomeDocumento.ParameterName = "@NomeDocumento"
        ' GetFileNameWithoutExtension also drops any client directory in the posted name:
        ' "C:\docs\Report.doc" gives "Report".
        myParam_NomeDocumento.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        myParam_NomeDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_NomeDocumento)
        Dim myParam_StanzaRelativaAlDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_StanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        myParam_StanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam_StanzaRelativaAlDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_StanzaRelativaAlDocumento)
        Dim name As String
        ' ExecuteReader needs an open connection, unlike Fill; CloseConnection closes it again
        ' when the reader closes.
        myconnection.Open()
        Dim MyreaderDocumentExist As IDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While MyreaderDocumentExist.Read()
                name = MyreaderDocumentExist.Item("NomeDocumento")
            Loop
            ' With no matching row, name stays Nothing, and Nothing <> "" is False in Visual
            ' Basic, so the Else branch runs.
            If name <> "" Then
                ' Runs while this reader is still open; the called methods open their own
                ' connections.
                InsertFileCartellaDocumentiAttivi()
            Else
                ' A script whose key is already registered is ignored. Every alert on this page
                ' uses "codice", so only the first one registered in a request is sent.
                Page.RegisterStartupScript("codice", "<script>alert('Hai modificato il nome del Documento\n Inseriscilo ancora con il nome originale che è ricordato nella pagina presente')</script>")
                ' Exit Sub inside Try still runs Finally, so the connection is closed.
                Exit Sub
            End If

        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            myconnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Gives the version number for the next archive copy: one plus the archive rows with the same
    ''' original name, in any room. With two existing rows the result is 3.
    ''' </summary>
    Function CountRecord() As Integer
        Dim connection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String
        strSQL = "SELECT [ArchivioDocumenti].[NomeDocumentoArchiviato], [ArchivioDocumenti].[NomeDocumentoOriginale], [ArchivioDocumenti].[StanzaRelativaAlDocumento]  FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale]  = @NomeDocumentoOriginale)"
        Dim command As IDbCommand = New SqlClient.SqlCommand
        command.CommandText = strSQL
        command.Connection = connection

        Dim myParam_NomeDocumentoOriginale As IDataParameter = New SqlClient.SqlParameter
        myParam_NomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ' This is the same base name that InsertCartellaArchivio writes to NomeDocumentoOriginale,
        ' so each insert raises the next count by one.
        myParam_NomeDocumentoOriginale.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        myParam_NomeDocumentoOriginale.DbType = DbType.String
        command.Parameters.Add(myParam_NomeDocumentoOriginale)

        ' ExecuteReader needs an open connection, unlike Fill.
        connection.Open()
        Dim myReader As IDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        'Stabilisco la versione da dare al documento
        NumeroVersione = 1
        Do While myReader.Read()
            NumeroVersione = NumeroVersione + 1
            ViewState("StanzaRelativaAlDocumento") = myReader.Item("StanzaRelativaAlDocumento")
        Loop
        ' Returned through the function name; the field keeps the same value.
        CountRecord = NumeroVersione
        connection.Close()
    End Function


    'Permette di inserire il File in archivio nella directory grazie al reperimento degli elementi fondamentali del documento e delle sue caratteristiche: 
    Sub InsertFileCartellaDocumentiAttivi()
        'Inserisco il File nella Repository Directory
        InserimentoDocumento.Enabled = False
        ' These settings only affect the markup rendered for this postback. InsertCartellaArchivio
        ' restores the button on success; on any failure it stays disabled in the returned page.
        InserimentoDocumento.Text = "Inserimento in corso..."

        Try
            ' GetFileName keeps the extension but drops any client path, e.g. "Report.doc".
            Dim NomeFile As String = System.IO.Path.GetFileName(MyFile.PostedFile.FileName) 'Logo.jpg estratto dal file selezionato
            ' CountRecord runs the archive query here; for example, two archived copies give
            ' "Versione 3 Report.doc".
            Dim NomeFileDaArchiviare As String = "Versione " & CountRecord().ToString & " " & NomeFile 'Antepongo la versione al nomeFile contando quanti altri file con lo stesso nome sono presenti
            ' InsertCartellaArchivio reads both ViewState entries later in this same request to
            ' rebuild the paths and the archive name.
            Me.ViewState("NomeDocumentoOriginale") = NomeFile 'Salvo il nome originale del Documento che carico
            Me.ViewState("NomeFileDaArchiviare") = NomeFileDaArchiviare
            ' Folder settings are joined by plain concatenation, so strConnessioneDocumentiAttivi
            ' and strConnessioneArchivioDocumenti must end with a path separator. The active copy
            ' keeps the plain name, so every version of a document uses the same active path.
            MyFile.PostedFile.SaveAs(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeFile) 'Salvataggio del file nella directory originale da dove lo cancellerò in futuro
            ' File.Copy without the overwrite flag throws if the versioned name already exists in
            ' the archive folder; the handler then runs and no database change is made.
            IO.File.Copy(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeFile, System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare) 'Salvataggio del file nella sua directory delputativa
            ' Set after the copy so the archived version cannot be altered in place.
            IO.File.SetAttributes(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare, IO.FileAttributes.ReadOnly) 'Setto il file archiviato come ReadOnly per impedene modifiche
            ' File work comes first, so the database is changed only after both files have been
            ' written.
            UpdateDatabase(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeFile, System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)

        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        End Try


    End Sub


    ''' <summary>
    ''' Updates the Documenti row for this base name and room with the new notes, both paths, the
    ''' current user and the time, then appends the archive row.
    ''' </summary>
    Sub UpdateDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        Dim myconnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String
        strSQL = "UPDATE [Documenti] SET [NoteDocumento]=@NoteDocumento, [URLDocumentiAttiviLorleNo]=@URLDocumentiAttiviLorleNo, [URLArchivioDocumentiLorleNo]=@URLArchivioDocumentiLorleNo, [UsernameUltimoRevisore]=@UsernameUltimoRevisore, [DataUltimaModifica]=@DataUltimaModifica WHERE ([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        Dim myCommand As IDbCommand = New SqlClient.SqlCommand
        myCommand.CommandText = strSQL
        myCommand.Connection = myconnection

        Dim myParam_NomeDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_NomeDocumento.ParameterName = "@NomeDocumento"
        myParam_NomeDocumento.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        myParam_NomeDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_NomeDocumento)

        Dim myParam_NoteDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_NoteDocumento.ParameterName = "@NoteDocumento"
        ' Encoded before storing and trimmed afterwards; CommandBtn_ClickScarica decodes it for
        ' display.
        myParam_NoteDocumento.Value = Trim(Server.HtmlEncode(TextBoxNote.Text))
        myParam_NoteDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_NoteDocumento)

        Dim myParam_URLDocumentiAttivi As IDataParameter = New SqlClient.SqlParameter
        myParam_URLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        myParam_URLDocumentiAttivi.Value = URLDocumentiAttivi
        myParam_URLDocumentiAttivi.DbType = DbType.String
        myCommand.Parameters.Add(myParam_URLDocumentiAttivi)

        Dim myParam_URLDocumentiArchivio As IDataParameter = New SqlClient.SqlParameter
        myParam_URLDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        myParam_URLDocumentiArchivio.Value = URLDocumentiArchivio
        myParam_URLDocumentiArchivio.DbType = DbType.String
        myCommand.Parameters.Add(myParam_URLDocumentiArchivio)

        Dim myParam_UsernameRevisore As IDataParameter = New SqlClient.SqlParameter
        myParam_UsernameRevisore.ParameterName = "@UsernameUltimoRevisore"
        myParam_UsernameRevisore.Value = Me.User.Identity.Name
        myParam_UsernameRevisore.DbType = DbType.String
        myCommand.Parameters.Add(myParam_UsernameRevisore)

        Dim myParam_DataModificaInserimento As IDataParameter = New SqlClient.SqlParameter
        myParam_DataModificaInserimento.ParameterName = "@DataUltimaModifica"
        myParam_DataModificaInserimento.Value = System.DateTime.Now
        myParam_DataModificaInserimento.DbType = DbType.DateTime
        myCommand.Parameters.Add(myParam_DataModificaInserimento)

        Dim myParam_StanzaRelativaAlDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_StanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        myParam_StanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam_StanzaRelativaAlDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_StanzaRelativaAlDocumento)

        Dim rowsAffected As Integer = 0
        myconnection.Open()
        Try
            ' The update count is not checked, so the archive insert runs even if no Documenti row
            ' changed.
            myCommand.ExecuteNonQuery()
            ' Called inside this Try while this connection is still open. The archive insert uses
            ' its own connection, and an error there is handled there, not here.
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)

        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            myconnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one ArchivioDocumenti row for the version just saved. On success it re-enables the
    ''' upload button and sends the user to DownloadDocument.aspx.
    ''' </summary>
    Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        Dim myconnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String
        strSQL = "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"

        Dim myCommand As IDbCommand = New SqlClient.SqlCommand
        myCommand.CommandText = strSQL
        myCommand.Connection = myconnection

        Dim myParam_NomeDocumentoArchiviato As IDataParameter = New SqlClient.SqlParameter
        myParam_NomeDocumentoArchiviato.ParameterName = "@NomeDocumentoArchiviato"
        ' Archive name without extension, e.g. "Versione 3 Report".
        myParam_NomeDocumentoArchiviato.Value = System.IO.Path.GetFileNameWithoutExtension(Me.ViewState("NomeFileDaArchiviare"))
        myParam_NomeDocumentoArchiviato.DbType = DbType.String
        myCommand.Parameters.Add(myParam_NomeDocumentoArchiviato)

        Dim myParam_NomeDocumentoOriginale As IDataParameter = New SqlClient.SqlParameter
        myParam_NomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ' The key that CountRecord and CountRecordsArchiviedDocuments search on, e.g. "Report".
        myParam_NomeDocumentoOriginale.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        myParam_NomeDocumentoOriginale.DbType = DbType.String
        myCommand.Parameters.Add(myParam_NomeDocumentoOriginale)

        Dim myParam_EstensioneFileDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_EstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' Keeps the leading dot, e.g. ".doc", the form that ControllaTipoFile and
        ' InformazioniTipoFile match on.
        myParam_EstensioneFileDocumento.Value = System.IO.Path.GetExtension(System.IO.Path.GetFileName(MyFile.PostedFile.FileName))
        myParam_EstensioneFileDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_EstensioneFileDocumento)

        Dim myParam_StanzaRelativaAlDocumento As IDataParameter = New SqlClient.SqlParameter
        myParam_StanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        myParam_StanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam_StanzaRelativaAlDocumento.DbType = DbType.String
        myCommand.Parameters.Add(myParam_StanzaRelativaAlDocumento)

        Dim myParam_URLDocumentiAttivi As IDataParameter = New SqlClient.SqlParameter
        myParam_URLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        ' Rebuilt from the setting and the ViewState value stored by
        ' InsertFileCartellaDocumentiAttivi, giving the same path that was passed in as
        ' URLDocumentiAttivi.
        myParam_URLDocumentiAttivi.Value = System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + Me.ViewState("NomeDocumentoOriginale")
        myParam_URLDocumentiAttivi.DbType = DbType.String
        myCommand.Parameters.Add(myParam_URLDocumentiAttivi)

        Dim myParam_URLDocumentiArchivio As IDataParameter = New SqlClient.SqlParameter
        myParam_URLDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        ' Likewise equals URLDocumentiArchivio, built from the same setting and name.
        myParam_URLDocumentiArchivio.Value = System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + Me.ViewState("NomeFileDaArchiviare")
        myParam_URLDocumentiArchivio.DbType = DbType.String
        myCommand.Parameters.Add(myParam_URLDocumentiArchivio)


        Dim myParam_UsernameRevisore As IDataParameter = New SqlClient.SqlParameter
        myParam_UsernameRevisore.ParameterName = "@UsernameCreatoreDocumento"
        myParam_UsernameRevisore.Value = Me.User.Identity.Name
        myParam_UsernameRevisore.DbType = DbType.String
        myCommand.Parameters.Add(myParam_UsernameRevisore)

        Dim myParam_IPAddress As IDataParameter = New SqlClient.SqlParameter
        myParam_IPAddress.ParameterName = "@IPAddressCreatoreDocumento"
        ' Client address as seen by the server for this request.
        myParam_IPAddress.Value = Context.Request.UserHostAddress.ToString
        myParam_IPAddress.DbType = DbType.String
        myCommand.Parameters.Add(myParam_IPAddress)

        Dim myParam_Data As IDataParameter = New SqlClient.SqlParameter
        myParam_Data.ParameterName = "@DataCreazione"
        myParam_Data.Value = System.DateTime.Now
        myParam_Data.DbType = DbType.DateTime
        myCommand.Parameters.Add(myParam_Data)

        myconnection.Open()
        Try
            myCommand.ExecuteNonQuery()
            InserimentoDocumento.Enabled = True
            InserimentoDocumento.Text = "Inserimento effettuato"
            ' The script shows the confirmation, then loads DownloadDocument.aspx in the top
            ' window, so the re-enabled button and its new text are replaced at once.
            Page.RegisterStartupScript("codice", "<script>alert('Il Documento modificato è stato inserito');top.location.href = ""DownloadDocument.aspx"";</script>")
        Catch ex As Exception
            Dim myError As New HandlingError
            myError.ErrorToHandle(ex)
        Finally
            myconnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The grid does not keep its rows across page changes, so the new index is set first and
    ''' BindGrid then queries again. If the new query returns fewer rows than the index needs, the
    ''' DataGrid rejects the index when it binds.
    ''' </summary>
    Sub MyDataGrid_Page(ByVal [sender] As Object, ByVal e As DataGridPageChangedEventArgs)
        DataGridDocumentiAttivi.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub

    ''' <summary>
    ''' Binds without the empty check, so grid visibility stays as the first load left it.
    ''' </summary>
    Sub BindGrid()
        DataGridDocumentiAttivi.DataSource = PopulateDatagridDocumentiAttiviPaging()
        DataGridDocumentiAttivi.DataBind()
    End Sub
End Class
