Imports System
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
''' <summary>
''' Page for composing a news item for the room held in session. Button1 shows a preview and stages
''' an uploaded image, Button4 returns to editing, Button3 discards the staged image and leaves, and
''' Button2 writes the row to the News table and, when CheckBox1 is ticked, mails it to the room's
''' list. The staged image name and link carry between postbacks in ViewState ("NameImage",
''' "Image"), so Button2 and Button3 rely on Button1 having run in an earlier request.
''' </summary>
Public Class CreateNewsUserRoom
    Inherits System.Web.UI.Page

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
    ''' <summary>
    ''' PanelFirstNewsVisible holds the edit form and PanelsecondNewsVisible the preview; Button1
    ''' and Button4 switch between them so that one is shown at a time.
    ''' </summary>
    Protected WithEvents PanelFirstNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PanelsecondNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents LblinserimentoNews As System.Web.UI.WebControls.Label

    'NOTA: l'istruzione che segue è richiesta da Progettazione Web Form.
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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

    ''' <summary>
    ''' Comma-terminated list of usernames built by SendMailingListStanza. It starts as Nothing on
    ''' each request because a new page instance serves every request.
    ''' </summary>
    Private MailUtenti As String

    'NOTA: la dichiarazione segnaposto che segue è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form
        'Non modificarlo mediante l'editor del codice.
        InitializeComponent()
        ' A session value that was never set comes back as Nothing, which VB string comparison
        ' treats as equal to "". A missing or empty room login therefore ends the forms ticket and
        ' the session and sends the user to the home page before any handler runs.
        If Session("UserRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") + "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every request, postbacks included, so these texts are rebuilt each time;
        ' CheckBox1_CheckedChanged fires after Load and can overwrite CheckBox1.Text in the same
        ' request.
        LblinserimentoNews.Text = "La News verrà inserita nella Stanza " & Session("NomeStanzaUserRoom")
        CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; " & Session("NomeStanzaUserRoom")
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        PanelFirstNewsVisible.Visible = False
        PanelsecondNewsVisible.Visible = True
        ' An empty file input gives an empty file name, which chooses the spacer-image branch
        ' below.
        If Path.GetFileName(MyFile.PostedFile.FileName) <> "" Then
            ' A 32-character hex GUID prefix keeps uploads with the same client file name apart.
            ' The name is kept in ViewState so Button2 and Button3 can find it on later postbacks.
            Me.ViewState("NameImage") = Guid.NewGuid().ToString("N") & "_" & Path.GetFileName(MyFile.PostedFile.FileName)
            Me.ViewState("Image") = ConfigurationSettings.AppSettings("strLink") & Me.ViewState("NameImage")
            Image1.Visible = True
            Image1.ImageUrl = Me.ViewState("Image")
            ' TempImage writes the file only when every check passes, so the existence test that
            ' follows is how this handler learns whether the upload was accepted. On rejection the
            ' link falls back to the spacer and the preview image is hidden.
            TempImage()
            If Not File.Exists(ConfigurationSettings.AppSettings("strUserIMG") & Me.ViewState("NameImage")) Then
                Me.ViewState("Image") = ConfigurationSettings.AppSettings("strPathHome") + "APP_Skin/img/spacer.gif"
                Image1.Visible = False
            End If
        Else
            Me.ViewState("Image") = ConfigurationSettings.AppSettings("strPathHome") + "APP_Skin/img/spacer.gif"
            Image1.Visible = False
        End If
        ' inserisco il contenuto nelle label
        Label4.Text = "<b>Titolo</b> " & Trim(Server.HtmlEncode(TextBox1.Text))
        Label5.Text = "<b>Sottotitolo</b> " & Trim(Server.HtmlEncode(TextBox2.Text)) & "<br/><br/><b>Testo Della Notizia</b><br/>"
        ' The body is cut to 5000 characters, the same limit Button2 and the mail use, and decoded
        ' so the rich-text markup renders in the preview. Title and subtitle are encoded instead
        ' and shown as text.
        Label6.Text = Trim(Server.HtmlDecode(Left(TextBox3.Text, 5000)))
        Label6.CssClass = "scroll_box"

        Label7.Visible = True
        Label8.Visible = True
        ' Only the preview wording depends on the box here; Button2 reads CheckBox1 again when it
        ' posts.
        If CheckBox1.Checked Then
            Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & Session("NomeStanzaUserRoom")
        Else
            Label8.Text = "La news non verrà inviata in alcuna Mailing List"
        End If
        ' The action buttons appear only after a preview, so saving or discarding is reached
        ' through this step.
        Button2.Visible = True
        Button3.Visible = True
        Button4.Visible = True
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' ViewState returns Nothing when no image was staged, which compares equal to "" and skips
        ' the delete. Path.GetFileName strips any directory part from the stored name before it is
        ' joined to the upload folder.
        If Me.ViewState("NameImage") <> "" Then
            Try
                System.IO.File.Delete(ConfigurationSettings.AppSettings("strUserIMG") + Path.GetFileName(Convert.ToString(Me.ViewState("NameImage"))))
                Response.Redirect("CreateNews.aspx")
            Catch ex As Exception
                ' Any failure in the delete or the redirect goes to HandlingError instead of
                ' propagating.
                Dim objHandlingError As New HandlingError
                objHandlingError.ErrorToHandle(ex)
            End Try
        Else
            Response.Redirect("CreateNews.aspx")
        End If

    End Sub
    ''' <summary>
    ''' Inserts the previewed item as an active row (Attiva is the literal 1) that is limited to the
    ''' room. The public and intranet area and list flags are fixed at 0, and only MailingListStanza
    ''' follows CheckBox1.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' inserimento della notizia nella tabella
        Dim objConnessione As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objCommand As IDbCommand
        Dim objParameter As IDataParameter
        Dim strSQL As String
        strSQL = "INSERT INTO [News] ([Autore], [Titolo], [SottoTitolo], [Notizia], [DataInserimento], [LinkImmagine], [Stanza], [AreaPubblica], [AreaIntranet], [MailingListStanza], [MailingListPubblica], [MailingListIntranet], [Attiva]) VALUES (@Autore, @Titolo, @SottoTitolo, @Notizia, @DataInserimento, @LinkImmagine, @Stanza, @AreaPubblica, @AreaIntranet, @MailingListStanza, @MailingListPubblica, @MailingListIntranet, 1)"
        objCommand = New SqlClient.SqlCommand()
        objCommand.CommandText = strSQL
        objCommand.Connection = objConnessione

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@Autore"
        objParameter.Value = Me.User.Identity.Name
        objParameter.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@Titolo"
        ' Title and subtitle are encoded and trimmed the same way as in the preview, so the stored
        ' values match what the user saw. The body, unlike the preview, is stored HTML-encoded.
        objParameter.Value = Trim(Server.HtmlEncode(TextBox1.Text))
        objParameter.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@SottoTitolo"
        objParameter.Value = Trim(Server.HtmlEncode(TextBox2.Text))
        objParameter.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@Notizia"
        objParameter.Value = Trim(Server.HtmlEncode(Left(TextBox3.Text, 5000)))
        objParameter.DbType = DbType.String
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@DataInserimento"
        objParameter.Value = Date.Now
        objParameter.DbType = DbType.DateTime
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@LinkImmagine"
        ' Holds either the staged upload link or the spacer link set by Button1; it is only set
        ' once Button1 has run.
        objParameter.Value = Me.ViewState("Image")
        objParameter.DbType = DbType.StringFixedLength
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@Stanza"
        objParameter.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        objParameter.DbType = DbType.String
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@AreaPubblica"
        objParameter.Value = 0
        objParameter.DbType = DbType.Boolean
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@AreaIntranet"
        objParameter.Value = 0
        objParameter.DbType = DbType.Boolean
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@MailingListStanza"
        ' The 1 or 0 is sent with DbType.Boolean, so it is stored as true or false.
        objParameter.Value = IIf(CheckBox1.Checked, 1, 0)
        objParameter.DbType = DbType.Boolean
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@MailingListPubblica"
        objParameter.Value = 0
        objParameter.DbType = DbType.Boolean
        objCommand.Parameters.Add(objParameter)

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@MailingListIntranet"
        objParameter.Value = 0
        objParameter.DbType = DbType.Boolean
        objCommand.Parameters.Add(objParameter)

        ' Opened before the Try; the Finally closes it after the insert and any mailing.
        objConnessione.Open()
        Try
            objCommand.ExecuteNonQuery()
            ' Mail is sent only after the insert succeeded. In that case SendMailingListStanza
            ' registers the confirmation script instead of this branch.
            If IIf(CheckBox1.Checked, 1, 0) = 1 Then
                SendMailingListStanza(Convert.ToString(Session("NomeStanzaUserRoom")))
            Else
                Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita');top.location.href = ""CreateNews.aspx"";</script>")
            End If
        Catch ex As Exception
            Dim objHandlingError As New HandlingError
            objHandlingError.ErrorToHandle(ex)
        Finally
            objConnessione.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Refreshes the wording when the box changes. Here Label8 names the room in both cases, unlike
    ''' Button1's wording for the unchecked case.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & Session("NomeStanzaUserRoom")
        Label7.Text = "La news verrà inserita nella Stanza " & Session("NomeStanzaUserRoom")
        If CheckBox1.Checked Then
            Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & Session("NomeStanzaUserRoom")
        Else
            Label8.Text = "La news non verrà inviata nella Mailing List della Stanza " & Session("NomeStanzaUserRoom")
        End If
    End Sub
    ''' <summary>
    ''' Collects the active subscribers of the room's list, builds an HTML body from the form
    ''' fields, and sends one message with all subscribers as Bcc. It is called only from Button2
    ''' after a successful insert.
    ''' </summary>
    Private Sub SendMailingListStanza(ByVal Stanza As String)

        Dim objConnessione As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objCommand As IDbCommand
        Dim objParameter As IDataParameter
        Dim strSQL As String
        Dim objDataReader As IDataReader
        Dim strTestoMail As String
        strSQL = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"
        objCommand = New SqlClient.SqlCommand()
        objCommand.CommandText = strSQL
        objCommand.Connection = objConnessione

        objParameter = New SqlClient.SqlParameter()
        objParameter.ParameterName = "@MailingListStanza"
        objParameter.Value = Stanza
        objParameter.DbType = DbType.String
        objCommand.Parameters.Add(objParameter)

        objConnessione.Open()
        ' CloseConnection closes the connection when the reader is closed; the Finally below also
        ' closes the connection directly.
        objDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While objDataReader.Read()
                ' Two subscribers give, for example, "user1,user2,". The stored Username values
                ' are used directly as recipient addresses.
                MailUtenti = MailUtenti & objDataReader("Username") & ","
            End While
            strTestoMail = ConfigurationSettings.AppSettings("TestoHeader")
            strTestoMail = strTestoMail & Trim(Server.HtmlEncode(TextBox1.Text)) & "<br/>"
            strTestoMail = strTestoMail & Trim(Server.HtmlEncode(TextBox2.Text)) & "<br/>"
            ' The body uses the raw rich-text content, cut to 5000 characters, and is not encoded
            ' as the title and subtitle are.
            strTestoMail = strTestoMail & Trim(Left(TextBox3.Text, 5000)) & "<br/>"
            ' After Button1 the link holds either the upload or the spacer URL. Both branches
            ' append the same footer, and only the image tag differs.
            If Me.ViewState("Image") <> "" Then
                strTestoMail = strTestoMail & "<img id=" & Chr(34) & "notizia" & Chr(34) & " src=" & Chr(34) & Me.ViewState("Image") & Chr(34) & "  border=" & Chr(34) & "0" & Chr(34) & " />" & "<br/>"
                strTestoMail = strTestoMail & ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            Else
                strTestoMail = strTestoMail & ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            End If
            'creo l'instanza di mail
            Dim objMessage As New MailMessage()
            With objMessage
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                .Subject = "Aggiornamenti LorleNo  dedicati alla Stanza " & Stanza
                .BodyFormat = MailFormat.Html
                ' Drops the trailing comma, so "user1,user2," becomes "user1,user2". With no
                ' subscribers MailUtenti is Nothing, Len gives 0 and Left is called with -1, which
                ' raises ArgumentException. The Catch below turns that into the "no users"
                ' message.
                .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                .Body = strTestoMail
            End With
            ' SmtpServer is a shared static setting, taken from configuration on every send.
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            SmtpMail.Send(objMessage)
            ' JavaScriptStringEncode escapes the room name so that quotes in it cannot break the
            ' alert string. The script then sends the top window back to CreateNews.aspx.
            Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ed è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & "');top.location.href = ""CreateNews.aspx"";</script>")
        Catch ex As System.ArgumentException
            Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ma non è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & " perché non contiene Utenti');top.location.href = ""CreateNews.aspx"";</script>")
        Finally
            objConnessione.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Checks the upload in this order: byte size, declared content type, whether it decodes, pixel
    ''' size, then extension against the detected format. Any failure registers an alert and saves
    ''' nothing. On success the file is written to the strUserIMG folder under the ViewState name,
    ''' so Button1 must set "NameImage" first.
    ''' </summary>
    Sub TempImage()
        If Not MyFile.PostedFile Is Nothing Then
            Dim UploadStr As String
            Dim filename As String
            ' The limit is in bytes. The alert shows 120480 / 1024 = 117.65625 as the KB figure.
            If MyFile.PostedFile.ContentLength > 120480 Then
                Page.RegisterStartupScript("codice", "<script>alert('Il File è di dimensioni troppo elevate. Max " & 120480 / 1024 & "KB ');</script>")
            ElseIf Not MyFile.PostedFile.ContentType.StartsWith("image") Then
                Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
            Else
                Dim img As System.Drawing.Image
                Try
                    ' Decoding fails for data that is not a supported image, and that failure is
                    ' reported as an invalid image.
                    img = System.Drawing.Image.FromStream(MyFile.PostedFile.InputStream)
                Catch ex As Exception
                    Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                    Exit Sub
                End Try
                ' Either dimension over the limit rejects the image; for example, 800x400 fails on
                ' width.
                If (img.Width > 640 Or img.Height > 480) Then
                    Page.RegisterStartupScript("codice", "<script>alert('L\'immagine ha dimensioni superiori a quelle consentite. Max " & 640 & "x" & 480 & " ');</script>")
                ElseIf Not HasImageExtension(img, Path.GetFileName(MyFile.PostedFile.FileName)) Then
                    Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                Else
                    Try
                        UploadStr = ConfigurationSettings.AppSettings("strUserIMG")
                        filename = Convert.ToString(Me.ViewState("NameImage"))
                        MyFile.PostedFile.SaveAs(UploadStr & filename)
                    Catch ex As Exception
                        Dim objHandlingError As New HandlingError
                        objHandlingError.ErrorToHandle(ex)
                    End Try

                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Finds the decoder whose format GUID equals the image's raw format and checks whether its
    ''' extension list, such as "*.JPG;*.JPEG;*.JPE;*.JFIF", contains the file's extension. For
    ''' example, "photo.JPG" gives ".jpg", which becomes "*.jpg" and matches once both sides are
    ''' lowercased. Returns False when the extension is missing or no decoder matches.
    ''' </summary>
    Private Function HasImageExtension(ByVal img As System.Drawing.Image, ByVal filename As String) As Boolean
        Dim ext As String = Path.GetExtension(filename).ToLower()
        If ext = "" Then Return False
        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
            If codec.FormatID.Equals(img.RawFormat.Guid) Then
                Dim pattern As String
                For Each pattern In codec.FilenameExtension.Split(";"c)
                    If pattern.Trim().ToLower() = "*" & ext Then Return True
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns to the edit panel without clearing anything. The form fields keep their values
    ''' across the postback, and the staged image stays on disk and in ViewState.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'visibilità prima notizia e seconda notizia
        PanelFirstNewsVisible.Visible = True
        PanelsecondNewsVisible.Visible = False
    End Sub
End Class
