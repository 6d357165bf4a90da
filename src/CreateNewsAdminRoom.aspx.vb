Imports System.Web

Public Class CreateNewsAdminRoom

    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Comma-separated list of mailing-list usernames built by SendMailingListStanza, each followed
    ''' by a trailing comma; as an instance field it starts out as Nothing on every request.
    ''' </summary>
    Private MailUtenti As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' A missing session value compares equal to "" under VB string comparison, so both an
        ' absent and an empty entry end the session and send the user back to the home page before
        ' any handler runs.
        If Session("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()

            ' Response.Redirect ends the response here, so Page_Load and the button handlers do
            ' not run for an unauthorised request.
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every request, postbacks included, so both texts always show the room currently
        ' stored in the session.
        LblinserimentoNews.Text = "La News verrà inserita nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom"))
        CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & Convert.ToString(Session("NomeStanzaAdminRoom"))
    End Sub

    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents Label9 As System.Web.UI.WebControls.Label
    Protected WithEvents Label10 As System.Web.UI.WebControls.Label
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents Label8 As System.Web.UI.WebControls.Label
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents PanelFirstNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PanelsecondNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents LblinserimentoNews As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBox3 As FreeTextBoxControls.FreeTextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Swaps from the entry panel to the preview panel; Button4_Click swaps back without
        ' clearing the fields, so edits can resume.
        PanelFirstNewsVisible.Visible = False
        PanelsecondNewsVisible.Visible = True
        'controllo se è stata inserita l'immagine altrimenti la metto uguale al contorno
        If System.IO.Path.GetFileName(MyFile.PostedFile.FileName) <> "" Then
            ' A 32-hex-digit GUID ("N" format) is put before the uploaded file name, so two
            ' uploads named "photo.jpg" are saved as distinct files such as "<guid>_photo.jpg".
            ' The same name is later used to save, check, delete and link the image, so all four
            ' places must keep building it the same way.
            Me.ViewState("NameImage") = Guid.NewGuid().ToString("N") & "_" & System.IO.Path.GetFileName(MyFile.PostedFile.FileName)
            ' The public URL is the configured link prefix plus the generated name; it is what
            ' gets stored in the database and written into the mail.
            Me.ViewState("Image") = System.Configuration.ConfigurationSettings _
                                    .AppSettings("strLink") _
                                    & Me.ViewState("NameImage")
            Image1.Visible = True
            Image1.ImageUrl = CType(Me.ViewState("Image"), String)
            ' TempImage saves the file only if it passes every check; it does not return a result,
            ' so success is detected afterwards by testing whether the file exists on disk.
            TempImage()
            ' When the upload was rejected, the stored link falls back to the spacer image and the
            ' preview is hidden. NameImage stays set, so Button3 may try to delete a file that
            ' does not exist; File.Delete does not throw for a missing file.
            If Not System.IO.File.Exists(System.Configuration.ConfigurationSettings.AppSettings("strUserIMG") & Me.ViewState("NameImage")) Then
                Me.ViewState("Image") = System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "APP_Skin/img/spacer.gif"
                Image1.Visible = False
            End If
        Else
            Me.ViewState("Image") = System.Configuration.ConfigurationSettings _
                                    .AppSettings("strPathHome") _
                                    & "APP_Skin/img/spacer.gif"
            Image1.Visible = False
        End If

        ' Title and subtitle are HTML-encoded for display, so markup typed there appears as
        ' literal text.
        Label4.Text = "<b>Titolo</b> " & Trim(Server.HtmlEncode(TextBox1.Text))
        Label5.Text = "<b>Sottotitolo</b> " & Trim(Server.HtmlEncode(TextBox2.Text)) & "<br/><br/><b>Testo Della Notizia</b><br/>"
        ' The body is cut to its first 5000 characters and HTML-decoded, so the preview renders
        ' the rich-text markup. The same 5000-character cut is applied when storing and mailing,
        ' so the preview matches what is saved.
        Label6.Text = Trim(Server.HtmlDecode(Left(TextBox3.Text, 5000)))
        Label6.CssClass = "scroll_box"
        'codice per checkBox

        Label7.Visible = True
        Label8.Visible = True
        ' Only the room mailing list can be chosen on this page; the public and intranet lists are
        ' always written as off in Button2_Click.
        If CheckBox1.Checked = True Then
            Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom"))
        Else
            Label8.Text = "La news non verrà inviata in alcuna Mailing List"
        End If
        ' The confirm, cancel and back buttons appear only after a preview has been built, so
        ' Button2_Click can rely on ViewState("Image") having been set here.
        Button2.Visible = True
        Button3.Visible = True
        Button4.Visible = True
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' An unset ViewState entry also compares equal to "", so when no image was chosen the page
        ' just redirects back.
        If Me.ViewState("NameImage") <> "" Then
            Try
                System.IO.File.Delete(System.Configuration.ConfigurationSettings _
                                .AppSettings("strUserIMG") + Me.ViewState("NameImage"))
                Response.Redirect("CreateNews.aspx")
            Catch ex As Exception
                Dim objErr As New LorleNo.HandlingError
                objErr.ErrorToHandle(ex)
            End Try
        Else
            Response.Redirect("CreateNews.aspx")
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim sqlConn As IDbConnection
        sqlConn = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim InsertCmd As IDbCommand, InsertSqlString As String
        ' Attiva is fixed at 1 in the SQL, so a new item is active at once; only the values bound
        ' below vary.
        InsertSqlString = "INSERT INTO [News] " & _
        "([Autore], [Titolo], [SottoTitolo], [Notizia], [DataInserimento], [LinkImmagine], [Stanza], " & _
        "[AreaPubblica], [AreaIntranet], [MailingListStanza], [MailingListPubblica], [MailingListIntranet], [Attiva]) " & _
        "VALUES (@Autore, @Titolo, @SottoTitolo, @Notizia, @DataInserimento, @LinkImmagine, @Stanza, " & _
        "@AreaPubblica, @AreaIntranet, @MailingListStanza, @MailingListPubblica, @MailingListIntranet, 1)"


        Dim autore, titolo, sottotitolo, notizia, link, _
                    AreaPubblica, AreaIntranet, MailingListStanza, _
                    MailingListPubblica, MailingListIntranet As IDataParameter
        InsertCmd = New SqlClient.SqlCommand
        InsertCmd.CommandText = InsertSqlString
        InsertCmd.Connection = sqlConn

        autore = New SqlClient.SqlParameter
        autore.ParameterName = "@Autore"
        ' The author is the authenticated user name, not a value taken from the form.
        autore.Value = User.Identity.Name
        autore.DbType = DbType.StringFixedLength
        InsertCmd.Parameters.Add(autore)

        titolo = New SqlClient.SqlParameter
        titolo.ParameterName = "@Titolo"
        titolo.Value = Trim(Server.HtmlEncode(TextBox1.Text))
        titolo.DbType = DbType.StringFixedLength
        InsertCmd.Parameters.Add(titolo)

        sottotitolo = New SqlClient.SqlParameter
        sottotitolo.ParameterName = "@SottoTitolo"
        sottotitolo.Value = Trim(Server.HtmlEncode(TextBox2.Text))
        sottotitolo.DbType = DbType.StringFixedLength
        InsertCmd.Parameters.Add(sottotitolo)

        notizia = New SqlClient.SqlParameter
        notizia.ParameterName = "@Notizia"
        notizia.Value = Trim(Server.HtmlEncode(Left(TextBox3.Text, 5000)))
        notizia.DbType = DbType.String
        InsertCmd.Parameters.Add(notizia)

        Dim DataInserimento As IDataParameter
        DataInserimento = New SqlClient.SqlParameter
        DataInserimento.ParameterName = "@DataInserimento"
        DataInserimento.Value = Date.Now
        DataInserimento.DbType = DbType.DateTime
        InsertCmd.Parameters.Add(DataInserimento)

        link = New SqlClient.SqlParameter
        link.ParameterName = "@LinkImmagine"
        ' Holds either the uploaded image URL or the spacer URL, depending on which branch of
        ' Button1_Click ran.
        link.Value = Me.ViewState("Image")
        link.DbType = DbType.StringFixedLength
        InsertCmd.Parameters.Add(link)

        Dim Stanza As IDataParameter
        Stanza = New SqlClient.SqlParameter
        Stanza.ParameterName = "@Stanza"
        Stanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        Stanza.DbType = DbType.String
        InsertCmd.Parameters.Add(Stanza)

        AreaPubblica = New SqlClient.SqlParameter
        AreaPubblica.ParameterName = "@AreaPubblica"
        ' The public and intranet area flags and the two non-room mailing lists are always stored
        ' as false from this page.
        AreaPubblica.Value = 0
        AreaPubblica.DbType = DbType.Boolean
        InsertCmd.Parameters.Add(AreaPubblica)

        AreaIntranet = New SqlClient.SqlParameter
        AreaIntranet.ParameterName = "@AreaIntranet"
        AreaIntranet.Value = 0
        AreaIntranet.DbType = DbType.Boolean
        InsertCmd.Parameters.Add(AreaIntranet)

        MailingListStanza = New SqlClient.SqlParameter
        MailingListStanza.ParameterName = "@MailingListStanza"
        ' The checkbox becomes 1 or 0 and is bound as a Boolean, which SQL Server stores as a bit.
        MailingListStanza.Value = IIf(CheckBox1.Checked = True, 1, 0)
        MailingListStanza.DbType = DbType.Boolean
        InsertCmd.Parameters.Add(MailingListStanza)

        MailingListPubblica = New SqlClient.SqlParameter
        MailingListPubblica.ParameterName = "@MailingListPubblica"
        MailingListPubblica.Value = 0
        MailingListPubblica.DbType = DbType.Boolean
        InsertCmd.Parameters.Add(MailingListPubblica)

        MailingListIntranet = New SqlClient.SqlParameter
        MailingListIntranet.ParameterName = "@MailingListIntranet"
        MailingListIntranet.Value = 0
        MailingListIntranet.DbType = DbType.Boolean
        InsertCmd.Parameters.Add(MailingListIntranet)

        sqlConn.Open()
        Try
            InsertCmd.ExecuteNonQuery()
            ' Mail goes out only after the insert succeeds; if ExecuteNonQuery throws, control
            ' jumps to the Catch and no mail is sent.
            If IIf(CheckBox1.Checked = True, 1, 0) = 1 Then
                SendMailingListStanza(Convert.ToString(Session("NomeStanzaAdminRoom")))
            Else
                ' Both success paths register their script under the same key "codice", and the
                ' browser is then sent back to CreateNews.aspx at the top frame.
                Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita');top.location.href = ""CreateNews.aspx"";</script>")
            End If
        Catch ex As Exception
            Dim objErr As New LorleNo.HandlingError
            objErr.ErrorToHandle(ex)
        Finally
            ' The connection is closed whether or not the insert or the mailing failed.
            sqlConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This fires on a postback in which the checkbox state changed, and it only updates the
    ''' summary texts; the flag saved is read again from CheckBox1 in Button2_Click.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & Convert.ToString(Session("NomeStanzaAdminRoom"))
        Label7.Text = "La news verrà inserita nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom"))
        If CheckBox1.Checked = True Then
            Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom"))
        Else
            Label8.Text = "La news non verrà inviata nella Mailing List della Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom"))
        End If
    End Sub


    Private Sub SendMailingListStanza(ByVal Stanza As String)
        Dim sqlConn As IDbConnection
        sqlConn = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim InsertSqlString As String
        ' DISTINCT keeps a user who is subscribed more than once from receiving duplicate copies;
        ' only active subscriptions of the given room are selected.
        InsertSqlString = "SELECT DISTINCT [UtentiMailingList].[Username] " & _
                       "FROM [UtentiMailingList] " & _
                       "WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"
        Dim InsertCmd As IDbCommand
        Dim PrRdr As IDataReader
        Dim pstStanza As IDataParameter
        InsertCmd = New SqlClient.SqlCommand
        InsertCmd.CommandText = InsertSqlString
        InsertCmd.Connection = sqlConn
        pstStanza = New SqlClient.SqlParameter
        pstStanza.ParameterName = "@MailingListStanza"
        pstStanza.Value = Stanza
        pstStanza.DbType = DbType.String
        InsertCmd.Parameters.Add(pstStanza)
        sqlConn.Open()
        ' CommandBehavior.CloseConnection would also close the connection when the reader closes;
        ' the Finally block closes it directly.
        PrRdr = InsertCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While PrRdr.Read()
                ' Each username is used as a mail address and followed by a comma, e.g. two
                ' subscribers "a" and "b" give "a,b,".
                MailUtenti &= PrRdr("Username") & ","
            End While
            Dim Body As String
            Body = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")

            Body &= Trim(Server.HtmlEncode(TextBox1.Text)) & "<br/>"
            Body &= Trim(Server.HtmlEncode(TextBox2.Text)) & "<br/>"
            ' Unlike title and subtitle, the body goes into the mail as raw rich-text markup,
            ' limited to 5000 characters.
            Body &= Trim(Left(TextBox3.Text, 5000)) & "<br/>"

            ' The image tag is written only when a link was stored; the configured footer is
            ' appended in both branches.
            If Me.ViewState("Image") <> "" Then
                Body = Body + "<img id=""notizia"" src=""" + Me.ViewState("Image") + """  border=""0"" />" + "<br/>"
                Body &= System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            Else
                Body &= System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            End If
            ' invia mail
            Dim mail As New Web.Mail.MailMessage
            With mail
                .From = "LorleNo@localhost"
                ' Recipients are put in Bcc rather than To, so subscribers do not see each other's
                ' addresses.
                .To = "MailingListIntranet@portal.example"
                .Subject = "Aggiornamenti LorleNo  dedicati alla Stanza " & Stanza
                .BodyFormat = Web.Mail.MailFormat.Html
                ' Drops the trailing comma, so "a,b," becomes "a,b". With no subscribers
                ' MailUtenti is still empty and the length is -1, so Left throws an
                ' ArgumentException, which the Catch at 290 reports as a room without users.
                .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                .Body = Body
            End With
            ' SmtpServer is a shared static setting, so it is assigned from configuration right
            ' before each send.
            Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            Web.Mail.SmtpMail.Send(mail)
            ' The room name is JavaScript-escaped because it is inserted inside a single-quoted
            ' alert string.
            Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ed è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & "');top.location.href = ""CreateNews.aspx"";</script>")
        Catch ex As ArgumentException
            Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ma non è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & " perché non contiene Utenti');top.location.href = ""CreateNews.aspx"";</script>")
        Finally
            sqlConn.Close()
        End Try
    End Sub

    Sub TempImage()
        ' Checks run in order: size, then MIME type and extension, then decoding, then pixel
        ' dimensions. The first failure shows an alert and the file is not saved.
        If Not MyFile.PostedFile Is Nothing Then
            ' The limit is 120480 bytes; the message divides by 1024, so it shows a value of about
            ' 117.66 KB.
            If MyFile.PostedFile.ContentLength > 120480 Then
                Page.RegisterStartupScript("codice", "<script>alert('Il File è di dimensioni troppo elevate. Max " & 120480 / 1024 & "KB ');</script>")
            Else
                ' Both the MIME type must start with "image" and the lower-cased extension must be
                ' in the list, so "PHOTO.JPG" is accepted but a ".tif" file or a non-image MIME
                ' type is rejected.
                If MyFile.PostedFile.ContentType.StartsWith("image") = False OrElse Array.IndexOf(New String() {".gif", ".jpg", ".jpeg", ".png", ".bmp"}, LCase(System.IO.Path.GetExtension(MyFile.PostedFile.FileName))) < 0 Then
                    Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                Else
                    Dim objImage As System.Drawing.Image
                    Try
                        ' Decoding the stream confirms the bytes form a real image; an invalid
                        ' image makes FromStream throw an ArgumentException, handled just below.
                        objImage = System.Drawing.Image.FromStream(MyFile.PostedFile.InputStream)
                    Catch ex As ArgumentException
                        Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                        Exit Sub
                    End Try
                    ' Either side over the limit rejects the file, e.g. 800x400 fails on width
                    ' alone.
                    If (objImage.Width > 640) OrElse _
                              objImage.Height > 480 Then
                        Page.RegisterStartupScript("codice", "<script>alert('L\'immagine ha dimensioni superiori a quelle consentite. Max " & 640 & "x" & 480 & " ');</script>")
                    Else
                        Try
                            Dim Percorso As String = System.Configuration.ConfigurationSettings.AppSettings("strUserIMG")
                            Dim pathUserFiles As String = MyFile.PostedFile.FileName
                            Dim NomeImmagine As String = Me.ViewState("NameImage")

                            ' Saves under the configured image folder with the generated name from
                            ' ViewState, the same path Button1_Click checks with File.Exists.
                            Me.MyFile.PostedFile.SaveAs(Percorso & NomeImmagine)
                        Catch ex As Exception
                            Dim objErr As New LorleNo.HandlingError
                            objErr.ErrorToHandle(ex)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Returns to the entry panel; the text boxes keep their values through ViewState, but the
        ' file input does not, so a new upload is needed for a different image.
        PanelFirstNewsVisible.Visible = True
        PanelsecondNewsVisible.Visible = False
    End Sub
End Class
