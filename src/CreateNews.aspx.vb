''' <summary>
''' Lets a logged-in administrator write a news item, preview it, store it in the News table and
''' optionally mail it to one subscriber list. Page_Init turns away any request without the session
''' flag before any handler runs. Button1 swaps the editor panel for the preview, saves an optional
''' image through TempImage and keeps its name and URL in ViewState. Button2 inserts the row from
''' those ViewState values and the form and, after a successful insert, calls at most one of the
''' three Send methods, which build their Bcc list in the shared MailUtenti field. Button3 deletes
''' the upload and reloads the page, and Button4 goes back to the editor. The radio list and the
''' check boxes only set which room, list and explanatory texts are shown, and each handler resets
''' the other check boxes so that normally one mailing choice is set at a time.
''' </summary>
Public Class CreateNews
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Comma-separated recipient list that the Send method in use appends to. It starts as Nothing
    ''' on every request because ASP.NET builds a new page object per request, and Button2 calls at
    ''' most one Send method, so addresses from different lists never mix.
    ''' </summary>
    Dim MailUtenti As String

#Region " Codice generato da Progettazione Web Form "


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
    ''' Editor panel. Button1 hides it and shows PanelsecondNewsVisible with the preview, and
    ''' Button4 swaps them back.
    ''' </summary>
    Protected WithEvents PanelFirstNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PanelsecondNewsVisible As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button

    'NOTA: la chiamata del designer Web Form è richiesta da ASP.NET.
    '  Può essere modificata, ma sarà ricercata ed eliminata se si
    '  utilizza l'editor codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Rich-text editor whose Text is HTML. The preview shows it decoded, the database gets it
    ''' encoded and the mail gets it as is, each time cut to its first 5000 characters.
    ''' </summary>
    Protected WithEvents TextBox3 As FreeTextBoxControls.FreeTextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' Its values "OneRoom", "AllRoom" and "Pubblic" are compared as exact strings in the radio
    ''' handler, in Button2 and in both converter functions, so renaming an item in the markup means
    ''' changing every one of those comparisons.
    ''' </summary>
    Protected WithEvents RadioButtonList1 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents DropDownListStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CheckBox2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CheckBox3 As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' File input read by Button1 and TempImage. The upload is saved only during the preview
    ''' postback, so the file has to be chosen before Button1 is pressed.
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Init runs before Load and before any button handler, so the check below guards every
    ''' postback. In VB a missing session entry (Nothing) also compares equal to "", so it counts as
    ''' not logged in: the session is cleared and the browser is sent to default.aspx under
    ''' strPathHome, and Response.Redirect ends the response before any handler runs.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODICEPROGETTINO: questo metodo è richiesto dalla Progettazione Web Form
        'Non modificarlo all'interno dell'editor del codice.
        InitializeComponent()


        ' controllo nella Sessione se l'utente è loggato oppure no e se non è loggato lo rimando nell'Home del Sito
        ' in modo che sia obbligato a PopUpLoginAccesso nel sito; 
        If Session("AdministratorApplication") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Nothing is set up here. Between postbacks the form's state lives in the controls' ViewState
    ''' and in the page's NameImage and Image entries.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per inizializzare la pagina


    End Sub




    ''' <summary>
    ''' Builds the preview and is the only step that uploads the image. Button2, Button3 and Button4
    ''' become visible only here, and Button2 later reads the image URL this handler leaves in
    ''' ViewState("Image").
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Attivo il Div che contiene l'Anteprima della notizia 
        Me.PanelFirstNewsVisible.Visible = False
        Me.PanelsecondNewsVisible.Visible = True

        ' Controllo se il file contiene delle immagini al suo interno

        If System.IO.Path.GetFileName(MyFile.PostedFile.FileName) <> "" Then
            ' The preview and the stored link are strLink plus the saved file name, so strLink has
            ' to serve the folder in strUserIMG where TempImage saves the file.
            ' Button3 uses this name to delete the uploaded file again. The prefix keeps it apart
            ' from the images of other news items with the same file name.
            ViewState("NameImage") = Guid.NewGuid().ToString("N") & "_" & System.IO.Path.GetFileName(MyFile.PostedFile.FileName)
            ' ViewState carries the link into the Button2 postback. For an upload named foto.jpg
            ' the link is strLink, then the 32 hex digits of the Guid in "N" format, an underscore
            ' and foto.jpg.
            ViewState("Image") = System.Configuration.ConfigurationSettings.AppSettings("strLink") & ViewState("NameImage")
            Image1.Visible = True
            Me.Image1.ImageUrl = ViewState("Image")
            ' TempImage may refuse the file (size, type, 640x480 or extension) and only register
            ' an alert. A file it did not save leaves the news without an image.
            TempImage()
            ' TempImage returns nothing, so checking whether the file now exists in strUserIMG is
            ' how this handler learns the outcome. Clearing NameImage also stops Button3 from
            ' deleting a file that was never written.
            If Not System.IO.File.Exists(System.Configuration.ConfigurationSettings.AppSettings("strUserIMG") & ViewState("NameImage")) Then
                ViewState("Image") = System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "APP_Skin/img/spacer.gif"
                ViewState("NameImage") = ""
                Image1.Visible = False
            End If

        Else
            ' With no upload the link is the spacer image under strPathHome, so ViewState("Image")
            ' is never empty after a preview. The mail methods then take their image branch and
            ' embed the spacer.
            ViewState("Image") = System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "APP_Skin/img/spacer.gif"
            Image1.Visible = False
        End If


        ' Visualizzo il Titolo della notizia nella label
        Me.Label4.Text = "<b>Titolo</b> " & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text)))

        ' Visualizzo nella Label il Sottotitolo della notizia 
        Me.Label5.Text = "<b>Sottotitolo</b> " & LTrim(RTrim(Server.HtmlEncode(TextBox2.Text))) & "<br/><br/><b>Testo Della Notizia</b><br/>"

        ' Visualizzo la notizia 
        Me.Label6.Text = LTrim(RTrim(Server.HtmlDecode(Left(TextBox3.Text, 5000))))
        ' The preview renders the FreeTextBox HTML decoded, capped at 5000 characters. Button2
        ' stores the same text HtmlEncoded, so the saved value can be longer than 5000: "<b>" (3
        ' characters) becomes "&lt;b&gt;" (9).
        Me.Label6.CssClass = "scroll_box"

        ' Rendo visibili le seguenti Label per la pubblicazione della notizia
        Me.Label7.Visible = True
        Me.Label8.Visible = True

        ' Se effettuo la selezione per la pubblicazione sulla Mailining List della stanza visualizzo il seguente testo
        If CheckBox1.Checked = True Then
            ' Only the first checked box in the order 1, 2, 3 decides the text, and the radio
            ' handler normally leaves just one box visible and checked. Button2 checks the boxes
            ' in the opposite order, 3, 2, 1, when it picks the one list to mail.
            Me.Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & DropDownListStanze.SelectedItem.ToString

        Else
            ' Se effettuo la selezione per la pubblicazione sulla Mailining List della Intranet visualizzo il seguente testo
            If CheckBox2.Checked = True Then
                Me.Label8.Text = "La news verrà inviata nella Mailing List della Intranet"

            Else
                ' Se effettuo la selezione per la pubblicazione sulla Mailining List Pubblica visualizzo il seguente testo
                If CheckBox3.Checked = True Then
                    Me.Label8.Text = "La news verrà inviata nella Mailing List Pubblica"

                Else
                    ' Se non viene effettuata alcuna pubblicazione sulle Mailining List visualizza il seguente testo
                    Me.Label8.Text = "La news non verrà inviata in alcuna Mailing List"
                End If
            End If
        End If
        ' The confirm, back-to-edit and discard buttons appear only once a preview exists, so
        ' Button2 is normally clicked after ViewState("Image") has been set.
        Me.Button2.Visible = True
        Me.Button3.Visible = True
        Me.Button4.Visible = True
    End Sub
    ''' <summary>
    ''' Discards the draft. It deletes the saved upload, if there is one, and reloads the page with
    ''' a GET, so ViewState and every field start empty again.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles Button3.Click
        ' Torno alla scrittura della notizia
        If ViewState("NameImage") <> "" Then
            Try
                ' The name is the unique one Button1 built, so only this draft's file is removed.
                ' If the delete throws, the error goes to HandlingError, the redirect is skipped
                ' and the preview stays on screen.
                System.IO.File.Delete(System.Configuration.ConfigurationSettings.AppSettings("strUserIMG") + ViewState("NameImage"))
                Response.Redirect("CreateNews.aspx")
            Catch ex As Exception
                Dim err As New HandlingError
                err.ErrorToHandle(ex)

            End Try
        Else
            Response.Redirect("CreateNews.aspx")
        End If


    End Sub
    ''' <summary>
    ''' Saves the previewed news. Both branches build the same parameterised INSERT, and only
    ''' "OneRoom" adds the Stanza column with the selected room's text.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles Button2.Click
        Dim Connessione As System.Data.IDbConnection
        Connessione = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        Select Case RadioButtonList1.SelectedValue
            Case "OneRoom"
                Dim strSQLINSERTNews As String
                strSQLINSERTNews = "INSERT INTO [News] ([Autore], [Titolo], [SottoTitolo], [Notizia], [DataInserimento], [LinkImmagine], [Stanza], [AreaPubblica], [AreaIntranet], [MailingListStanza], [MailingListPubblica], [MailingListIntranet], [Attiva]) VALUES (@Autore, @Titolo, @SottoTitolo, @Notizia, @DataInserimento, @LinkImmagine, @Stanza, @AreaPubblica, @AreaIntranet, @MailingListStanza, @MailingListPubblica, @MailingListIntranet, @Attiva)"

                Dim myCommand As System.Data.IDbCommand
                myCommand = New System.Data.SqlClient.SqlCommand
                myCommand.CommandText = strSQLINSERTNews
                myCommand.Connection = Connessione
                Dim NameParam As System.Data.IDataParameter
                NameParam = New System.Data.SqlClient.SqlParameter
                NameParam.ParameterName = "@Autore"
                ' The author is the forms-authentication user name of the request, not the
                ' AdministratorApplication session value checked in Page_Init.
                NameParam.Value = Me.User.Identity.Name
                NameParam.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(NameParam)

                Dim Titolo As System.Data.IDataParameter
                Titolo = New System.Data.SqlClient.SqlParameter
                Titolo.ParameterName = "@Titolo"
                ' Title and subtitle are stored HTML-encoded and trimmed, which are the same
                ' strings the preview labels showed.
                Titolo.Value = LTrim(RTrim(Server.HtmlEncode(TextBox1.Text)))
                Titolo.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(Titolo)

                Dim SottoTitolo As System.Data.IDataParameter
                SottoTitolo = New System.Data.SqlClient.SqlParameter
                SottoTitolo.ParameterName = "@SottoTitolo"
                SottoTitolo.Value = LTrim(RTrim(Server.HtmlEncode(TextBox2.Text)))
                SottoTitolo.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(SottoTitolo)

                Dim Testo As System.Data.IDataParameter
                Testo = New System.Data.SqlClient.SqlParameter
                Testo.ParameterName = "@Notizia"
                ' The text is cut to 5000 characters before encoding, as in the preview. Unlike
                ' the preview and the mail, the stored copy is encoded, so its HTML tags are kept
                ' as literal text.
                Testo.Value = LTrim(RTrim(Server.HtmlEncode(Left(TextBox3.Text, 5000))))
                Testo.DbType = System.Data.DbType.String
                myCommand.Parameters.Add(Testo)

                Dim DataInserimento As System.Data.IDataParameter
                DataInserimento = New System.Data.SqlClient.SqlParameter
                DataInserimento.ParameterName = "@DataInserimento"
                ' Server local time at the moment of the insert.
                DataInserimento.Value = System.DateTime.Now
                DataInserimento.DbType = System.Data.DbType.DateTime
                myCommand.Parameters.Add(DataInserimento)

                Dim LinkImmagine As System.Data.IDataParameter
                LinkImmagine = New System.Data.SqlClient.SqlParameter
                LinkImmagine.ParameterName = "@LinkImmagine"
                ' Either the upload's link or the spacer path, both set by Button1.
                LinkImmagine.Value = ViewState("Image")
                LinkImmagine.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(LinkImmagine)

                Dim Stanza As System.Data.IDataParameter
                Stanza = New System.Data.SqlClient.SqlParameter
                Stanza.ParameterName = "@Stanza"
                ' The room is stored by its display text, and SendMailingListStanza matches
                ' subscribers by that same text.
                Stanza.Value = DropDownListStanze.SelectedItem.ToString
                Stanza.DbType = System.Data.DbType.String
                myCommand.Parameters.Add(Stanza)

                Dim AreaPubblica As System.Data.IDataParameter
                AreaPubblica = New System.Data.SqlClient.SqlParameter
                AreaPubblica.ParameterName = "@AreaPubblica"
                ' For example, "OneRoom" gives AreaPubblica False and AreaIntranet False,
                ' "Pubblic" gives True and False, and "AllRoom" gives False and True.
                AreaPubblica.Value = ConvertValueFromRadioButtonListSelezionePubblicazione1(RadioButtonList1.SelectedValue)
                AreaPubblica.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(AreaPubblica)

                Dim AreaIntranet As System.Data.IDataParameter
                AreaIntranet = New System.Data.SqlClient.SqlParameter
                AreaIntranet.ParameterName = "@AreaIntranet"
                AreaIntranet.Value = ConvertValueFromRadioButtonListSelezionePubblicazione2(RadioButtonList1.SelectedValue)
                AreaIntranet.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(AreaIntranet)


                Dim MailingListStanza As System.Data.IDataParameter
                MailingListStanza = New System.Data.SqlClient.SqlParameter
                MailingListStanza.ParameterName = "@MailingListStanza"
                ' IIf returns 1 or 0 as an Object, and with DbType Boolean they go to the database
                ' as bit values.
                MailingListStanza.Value = IIf(CheckBox1.Checked, 1, 0)
                MailingListStanza.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListStanza)

                Dim MailingListPubblica As System.Data.IDataParameter
                MailingListPubblica = New System.Data.SqlClient.SqlParameter
                MailingListPubblica.ParameterName = "@MailingListPubblica"
                MailingListPubblica.Value = IIf(CheckBox3.Checked, 1, 0)
                MailingListPubblica.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListPubblica)

                Dim MailingListIntranet As System.Data.IDataParameter
                MailingListIntranet = New System.Data.SqlClient.SqlParameter
                MailingListIntranet.ParameterName = "@MailingListIntranet"
                MailingListIntranet.Value = IIf(CheckBox2.Checked, 1, 0)
                MailingListIntranet.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListIntranet)

                Dim Attiva As System.Data.IDataParameter
                Attiva = New System.Data.SqlClient.SqlParameter
                Attiva.ParameterName = "@Attiva"
                ' Every new row is inserted active.
                Attiva.Value = 1
                Attiva.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(Attiva)

                ' Open sits outside the Try, so a failure to connect is not passed to
                ' HandlingError here and the Finally does not run for it.
                Connessione.Open()
                Try
                    myCommand.ExecuteNonQuery()
                    ' Mail goes out only after the insert succeeds, and to one list at most:
                    ' public first, then intranet, then room. Each Send method opens its own
                    ' connection while this one stays open until the Finally, and any exception a
                    ' Send method lets through lands in the Catch below.
                    If IIf(CheckBox3.Checked, 1, 0) = 1 Then
                        SendMailingListPubblica()
                    Else
                        If IIf(CheckBox2.Checked, 1, 0) = 1 Then
                            SendMailingListIntranet()
                        Else
                            If IIf(CheckBox1.Checked, 1, 0) = 1 Then
                                SendMailingListStanza(DropDownListStanze.SelectedItem.ToString)

                            Else
                                ' With no list chosen, the alert and the reload come from here.
                                ' Every alert on this page uses the key "codice", and
                                ' RegisterStartupScript keeps only the first script registered
                                ' under a key in a request.
                                Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita');top.location.href = ""CreateNews.aspx"";</script>")
                            End If
                        End If
                    End If


                Catch ex As Exception
                    Dim err As New HandlingError
                    err.ErrorToHandle(ex)
                Finally
                    Connessione.Close()
                End Try

            ' Same statement without Stanza. This branch runs for "AllRoom", for "Pubblic" and
            ' also when nothing is selected, in which case both converters return False.
            Case Else
                Dim strSQLINSERTNews2 As String
                strSQLINSERTNews2 = "INSERT INTO [News] ([Autore], [Titolo], [SottoTitolo], [Notizia], [DataInserimento], [LinkImmagine], [AreaPubblica], [AreaIntranet], [MailingListStanza], [MailingListPubblica], [MailingListIntranet], [Attiva]) VALUES (@Autore, @Titolo, @SottoTitolo, @Notizia, @DataInserimento, @LinkImmagine, @AreaPubblica, @AreaIntranet, @MailingListStanza, @MailingListPubblica, @MailingListIntranet, @Attiva)"

                Dim myCommand As System.Data.IDbCommand
                myCommand = New System.Data.SqlClient.SqlCommand
                myCommand.CommandText = strSQLINSERTNews2
                myCommand.Connection = Connessione
                Dim NameParam As System.Data.IDataParameter
                NameParam = New System.Data.SqlClient.SqlParameter
                NameParam.ParameterName = "@Autore"
                NameParam.Value = Me.User.Identity.Name
                NameParam.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(NameParam)

                Dim Titolo As System.Data.IDataParameter
                Titolo = New System.Data.SqlClient.SqlParameter
                Titolo.ParameterName = "@Titolo"
                Titolo.Value = LTrim(RTrim(Server.HtmlEncode(TextBox1.Text)))
                Titolo.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(Titolo)

                Dim SottoTitolo As System.Data.IDataParameter
                SottoTitolo = New System.Data.SqlClient.SqlParameter
                SottoTitolo.ParameterName = "@SottoTitolo"
                SottoTitolo.Value = LTrim(RTrim(Server.HtmlEncode(TextBox2.Text)))
                SottoTitolo.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(SottoTitolo)

                Dim Testo As System.Data.IDataParameter
                Testo = New System.Data.SqlClient.SqlParameter
                Testo.ParameterName = "@Notizia"
                Testo.Value = LTrim(RTrim(Server.HtmlEncode(Left(TextBox3.Text, 5000))))
                Testo.DbType = System.Data.DbType.String
                myCommand.Parameters.Add(Testo)

                Dim DataInserimento As System.Data.IDataParameter
                DataInserimento = New System.Data.SqlClient.SqlParameter
                DataInserimento.ParameterName = "@DataInserimento"
                DataInserimento.Value = System.DateTime.Now
                DataInserimento.DbType = System.Data.DbType.DateTime
                myCommand.Parameters.Add(DataInserimento)

                Dim LinkImmagine As System.Data.IDataParameter
                LinkImmagine = New System.Data.SqlClient.SqlParameter
                LinkImmagine.ParameterName = "@LinkImmagine"
                LinkImmagine.Value = ViewState("Image")
                LinkImmagine.DbType = System.Data.DbType.StringFixedLength
                myCommand.Parameters.Add(LinkImmagine)


                Dim AreaPubblica As System.Data.IDataParameter
                AreaPubblica = New System.Data.SqlClient.SqlParameter
                AreaPubblica.ParameterName = "@AreaPubblica"
                ' Same mapping as the OneRoom branch, so here at most one of AreaPubblica and
                ' AreaIntranet is True.
                AreaPubblica.Value = ConvertValueFromRadioButtonListSelezionePubblicazione1(RadioButtonList1.SelectedValue)
                AreaPubblica.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(AreaPubblica)

                Dim AreaIntranet As System.Data.IDataParameter
                AreaIntranet = New System.Data.SqlClient.SqlParameter
                AreaIntranet.ParameterName = "@AreaIntranet"
                AreaIntranet.Value = ConvertValueFromRadioButtonListSelezionePubblicazione2(RadioButtonList1.SelectedValue)
                AreaIntranet.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(AreaIntranet)


                Dim MailingListStanza As System.Data.IDataParameter
                MailingListStanza = New System.Data.SqlClient.SqlParameter
                MailingListStanza.ParameterName = "@MailingListStanza"
                MailingListStanza.Value = IIf(CheckBox1.Checked, 1, 0)
                MailingListStanza.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListStanza)

                Dim MailingListPubblica As System.Data.IDataParameter
                MailingListPubblica = New System.Data.SqlClient.SqlParameter
                MailingListPubblica.ParameterName = "@MailingListPubblica"
                MailingListPubblica.Value = IIf(CheckBox3.Checked, 1, 0)
                MailingListPubblica.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListPubblica)

                Dim MailingListIntranet As System.Data.IDataParameter
                MailingListIntranet = New System.Data.SqlClient.SqlParameter
                MailingListIntranet.ParameterName = "@MailingListIntranet"
                MailingListIntranet.Value = IIf(CheckBox2.Checked, 1, 0)
                MailingListIntranet.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(MailingListIntranet)

                Dim Attiva As System.Data.IDataParameter
                Attiva = New System.Data.SqlClient.SqlParameter
                Attiva.ParameterName = "@Attiva"
                Attiva.Value = 1
                Attiva.DbType = System.Data.DbType.Boolean
                myCommand.Parameters.Add(Attiva)

                Connessione.Open()
                Try
                    myCommand.ExecuteNonQuery()
                    ' Same single-list order as above. For "AllRoom" normally only CheckBox2 can
                    ' be checked, and for "Pubblic" only CheckBox3.
                    If IIf(CheckBox3.Checked, 1, 0) = 1 Then
                        SendMailingListPubblica()
                    Else
                        If IIf(CheckBox2.Checked, 1, 0) = 1 Then
                            SendMailingListIntranet()
                        Else
                            If IIf(CheckBox1.Checked, 1, 0) = 1 Then
                                SendMailingListStanza(DropDownListStanze.SelectedItem.ToString)

                            Else
                                Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita');top.location.href = ""CreateNews.aspx"";</script>")
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Dim err As New HandlingError
                    err.ErrorToHandle(ex)
                Finally
                    Connessione.Close()

                End Try
        End Select


    End Sub
    ''' <summary>
    ''' Runs when the publishing scope changes. Each branch shows the matching check box and
    ''' unchecks the other two, which keeps at most one mailing flag set for Button1 and Button2.
    ''' </summary>
    Private Sub RadioButtonList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonList1.SelectedIndexChanged
        If RadioButtonList1.SelectedValue = "OneRoom" Then
            ' The rooms are reloaded and rebound on every switch to "OneRoom". Rebinding selects
            ' the first room again, and that room is the one the texts below name.
            PopulateDropDownListStanze()
            Me.DropDownListStanze.Visible = True
            Me.Label7.Text = "La news verrà inserita nella Stanza " & DropDownListStanze.SelectedItem.ToString
            Me.CheckBox1.Visible = True
            Me.CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & DropDownListStanze.SelectedItem.ToString
            Me.CheckBox2.Visible = False
            Me.CheckBox2.Checked = False
            Me.CheckBox3.Visible = False
            Me.CheckBox3.Checked = False
        End If

        If RadioButtonList1.SelectedValue = "AllRoom" Then
            Me.DropDownListStanze.Dispose()
            Me.Label7.Text = "La news verrà inserita nella Intranet"
            ' Button2's Case Else never reads the room list, so hiding it is enough for the
            ' "AllRoom" and "Pubblic" rows.
            Me.DropDownListStanze.Visible = False
            Me.CheckBox2.Visible = True
            Me.CheckBox2.Text = "Desideri che la News venga inserita nella Mailing List della Intranet "

            Me.CheckBox1.Visible = False
            Me.CheckBox1.Checked = False
            Me.CheckBox3.Visible = False
            Me.CheckBox3.Checked = False
        End If

        If RadioButtonList1.SelectedValue = "Pubblic" Then
            Me.DropDownListStanze.Dispose()
            Me.Label7.Text = "La news verrà inserita nella Sezione Pubblica"
            Me.DropDownListStanze.Visible = False
            Me.CheckBox3.Visible = True
            Me.CheckBox3.Text = "Desideri che la News venga inserita nella Mailing List Pubblica"
            Me.CheckBox1.Visible = False
            Me.CheckBox1.Checked = False
            Me.CheckBox2.Visible = False
            Me.CheckBox2.Checked = False
        End If
    End Sub
    ''' <summary>
    ''' Loads every NomeStanza from Stanze into the room list. Fill opens and closes a closed
    ''' connection by itself, so the Close in the Finally only repeats that, and an exception from
    ''' Fill happens before the Try and is not passed to HandlingError.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()
        Dim Connessione As System.Data.IDbConnection
        Connessione = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String
        strSQL = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        Dim myCommand As System.Data.IDbCommand
        myCommand = New System.Data.SqlClient.SqlCommand
        myCommand.CommandText = strSQL
        myCommand.Connection = Connessione
        Dim da As System.Data.IDbDataAdapter
        da = New System.Data.SqlClient.SqlDataAdapter
        da.SelectCommand = myCommand
        Dim ds As New System.Data.DataSet
        da.Fill(ds)
        Try
            Me.DropDownListStanze.DataSource = ds.Tables(0)
            ' DataColumn.ToString returns the column name, which HtmlDecode leaves unchanged. Text
            ' and value fields are therefore both "NomeStanza", and each item's text and value are
            ' the same room name.
            Me.DropDownListStanze.DataTextField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
            Me.DropDownListStanze.DataValueField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
            Me.DropDownListStanze.DataBind()

        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)
        Finally
            Connessione.Close()

        End Try
    End Sub

    ''' <summary>
    ''' True only for the exact value "Pubblic", and feeds the AreaPubblica column.
    ''' </summary>
    Public Function ConvertValueFromRadioButtonListSelezionePubblicazione1(ByVal value As String) As Boolean
        If value = "Pubblic" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' True only for "AllRoom", and feeds AreaIntranet. For "OneRoom" both functions return False,
    ''' and such a row is told apart by its Stanza value.
    ''' </summary>
    Public Function ConvertValueFromRadioButtonListSelezionePubblicazione2(ByVal value As String) As Boolean
        If value = "AllRoom" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Keeps the three texts naming the room in step with the new choice. Button1 later rewrites
    ''' Label8 from the check boxes at preview time.
    ''' </summary>
    Private Sub DropDownListStanze_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListStanze.SelectedIndexChanged
        Me.CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & DropDownListStanze.SelectedItem.ToString
        Me.Label7.Text = "La news verrà inserita nella Stanza " & DropDownListStanze.SelectedItem.ToString
        Me.Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & DropDownListStanze.SelectedItem.ToString
    End Sub

    ''' <summary>
    ''' Also rebuilds CheckBox1's text and Label7 from the current room, then sets Label8 from the
    ''' new checked state.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Me.CheckBox1.Text = "Desideri che la News venga inserita nella Mailing List della Stanza &nbsp; <br/>" & DropDownListStanze.SelectedItem.ToString
        Me.Label7.Text = "La news verrà inserita nella Stanza " & DropDownListStanze.SelectedItem.ToString
        If CheckBox1.Checked = True Then
            Me.Label8.Text = "La News verrà inviata nella Mailing List della Stanza " & DropDownListStanze.SelectedItem.ToString
        Else
            Me.Label8.Text = "La news non verrà inviata in alcuna Mailing List"
        End If
    End Sub

    ''' <summary>
    ''' Only Label7 and Label8 change here, since the radio handler sets CheckBox2's own text.
    ''' </summary>
    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        Me.Label7.Text = "La news verrà inserita nella Intranet"
        If CheckBox2.Checked = True Then
            Me.Label8.Text = "La News verrà inviata nella Mailing List della intranet"
        Else
            Me.Label8.Text = "La news non verrà inviata in alcuna Mailing List"
        End If
    End Sub

    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        Me.Label7.Text = "La news verrà inserita nella Area Pubblica"
        If CheckBox3.Checked = True Then
            Me.Label8.Text = "La News verrà inviata nella Mailing List della Area Pubblica"
        Else
            Me.Label8.Text = "La news non verrà inviata in alcuna Mailing List"
        End If
    End Sub

    ''' <summary>
    ''' Mails the news to the active subscribers of the public list, each address once thanks to
    ''' DISTINCT, then registers the alert that reloads the page. It appends to MailUtenti, so it
    ''' needs no other Send method to have run in the same request.
    ''' </summary>
    Private Sub SendMailingListPubblica()
        ' creo oggetto di connessione al database
        Dim Connessione As System.Data.IDbConnection
        Connessione = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        ' scrivo la stringa SQL per leggere gli utenti della Mailing List Pubblica
        Dim StrSQL As String
        StrSQL = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[ListaPubblica] = 1) AND ([UtentiMailingList].[Attivo] = 1))"

        ' creo oggetto IDbCommand
        Dim MyComandStrSQL As System.Data.IDbCommand
        MyComandStrSQL = New System.Data.SqlClient.SqlCommand
        MyComandStrSQL.CommandText = StrSQL
        MyComandStrSQL.Connection = Connessione
        ' Open and ExecuteReader run before the Try, so their exceptions go up to Button2's Catch,
        ' after the row has already been inserted.
        Connessione.Open()

        ' creo oggetto IDbDataReader
        Dim StrDataReader As System.Data.IDataReader
        ' With CloseConnection, closing the reader would close the connection. The reader is left
        ' open here, and the Finally closes the connection itself.
        StrDataReader = MyComandStrSQL.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

        Try
            While StrDataReader.Read
                ' Each address is followed by a comma, e.g. "a,b,"; the Bcc later drops the last
                ' character to give "a,b". With no rows MailUtenti stays Nothing and the mail goes
                ' without Bcc.
                MailUtenti = MailUtenti & StrDataReader("Username") & ","
            End While
            ' Only the public mail carries this unsubscribe link, which is built from strPathHome.
            Dim strLinkRemove As String = System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "RemoveMailingList.aspx"

            ' Definisco il testo dell'HTMLBody
            Dim TestoHeader As String

            ' The body is the configured TestoHeader, then the encoded title and subtitle, then
            ' the first 5000 characters of the editor's HTML (trimmed and not encoded, so it
            ' renders in the mail), then the image and the TestoFooter text.
            TestoHeader = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")
            ' Inserisco il titolo e il sottotitolo della News inserito nella textbox1
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text))) & "<br/>"
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox2.Text))) & "<br/>"

            TestoHeader = TestoHeader & LTrim(RTrim(Left(TextBox3.Text, 5000))) & "<br/>"
            ' Se Esiste un' immagine allega la mail anche l'immagine 
            If ViewState("Image") = "" Then
                TestoHeader = TestoHeader & "Per cancellarti dalla Mailing List LorleNo segui questo"
                TestoHeader = TestoHeader & "<a href='" & strLinkRemove & "'>link</a><br/>"
                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            Else
                ' ViewState("Image") is never empty after Button1, so this branch runs, and a news
                ' item without an upload embeds the spacer. The src is the configured link, so the
                ' mail client fetches the picture from the server instead of getting an
                ' attachment.
                TestoHeader = TestoHeader & "<img id=""notizia"" src=""" & ViewState("Image") & """  border=""0"" />" & "<br/>"
                TestoHeader = TestoHeader & "Per cancellarti dalla Mailing List LorleNo segui questo"
                TestoHeader = TestoHeader & "<a href='" & strLinkRemove & "'>link</a><br/>"
                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            End If


            ' Creo l'oggetto nuovo Mail 
            Dim MyMail As New System.Web.Mail.MailMessage

            ' Every subscriber goes in Bcc, so no recipient sees the others, and To holds only a
            ' fixed list address.
            With MyMail
                .From = "LorleNo@localhost"
                .To = "MailingListPubblica@LorleNo.example"
                ' The subject uses the HtmlEncoded title, so "Sales & Co" arrives as "Sales &amp;
                ' Co".
                .Subject = "Aggiornamenti LorleNo  " & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text)))

                ' body in formato HTML
                .BodyFormat = System.Web.Mail.MailFormat.Html

                ' BCC del messaggio
                If Len(MailUtenti) > 0 Then .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)

                ' Body del messaggio
                .Body = TestoHeader
                .Priority = System.Web.Mail.MailPriority.High



            End With

            ' SmtpServer is a shared static setting and is set again from SMTPServer before each
            ' send.
            System.Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(MyMail)
            ' Reached only when Send does not throw. On a failure the error goes to HandlingError
            ' and no alert or reload is registered.
            Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ed inviata alla Mailing List Pubblica');top.location.href = ""CreateNews.aspx"";</script>")
        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)

        Finally
            Connessione.Close()

        End Try
    End Sub
    ''' <summary>
    ''' Mails the active subscribers of the rooms' lists (MailingListStanza set, Attivo = 1), each
    ''' address once.
    ''' </summary>
    Private Sub SendMailingListIntranet()

        ' creo oggetto di connessione al database
        Dim Connessione As System.Data.IDbConnection
        Connessione = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        ' scrivo la stringa SQL per legger il contenuto della tabella UtentiMailingList
        Dim StrSQL As String
        ' The filter keeps every active subscriber whose MailingListStanza is not NULL, whatever
        ' room it names. DISTINCT removes users who are subscribed through several rows.
        StrSQL = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] IS NOT NULL) AND ([UtentiMailingList].[Attivo] = 1))"

        ' creo oggetto IDbCommand
        Dim MyComandStrSQL As System.Data.IDbCommand
        MyComandStrSQL = New System.Data.SqlClient.SqlCommand
        MyComandStrSQL.CommandText = StrSQL
        MyComandStrSQL.Connection = Connessione
        ' Same error flow as the public mail: Open and ExecuteReader are outside the Try, so their
        ' exceptions reach Button2's Catch.
        Connessione.Open()

        ' creo oggetto IDbDataReader
        Dim StrDataReader As System.Data.IDataReader
        StrDataReader = MyComandStrSQL.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

        Try
            While StrDataReader.Read
                'Ripetizione del comando fino a che non trova più record 
                'Carica ogni campo in una variabile crea anche un ciclo 
                'Ogni nuova email rimette la prima in coda
                'Carica la prima email e la mette in attesa

                MailUtenti = MailUtenti & StrDataReader("Username") & ","

                'setta la variabile MailUtenti, aggiungendoci ad ogni giro la prossima email
            End While
            ' Definisco il testo dell'HTMLBody
            Dim TestoHeader As String

            TestoHeader = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")
            ' Inserisco il titolo e il sottotitolo della News inserito nella textbox1
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text))) & "<br/>"
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox2.Text))) & "<br/>"

            ' Same body as the public mail, without the unsubscribe link.
            TestoHeader = TestoHeader & LTrim(RTrim(Left(TextBox3.Text, 5000))) & "<br/>"
            ' Se Esiste un' immagine allega la mail anche l'immagine 
            If ViewState("Image") = "" Then
                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            Else
                TestoHeader = TestoHeader & "<img id=""notizia"" src=""" & ViewState("Image") & """  border=""0"" />" & "<br/>"


                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            End If

            ' Creo l'oggetto nuovo Mail 
            Dim MyMail As New System.Web.Mail.MailMessage

            With MyMail
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                .Subject = "Aggiornamenti LorleNo  " & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text)))


                ' body in formato HTML
                .BodyFormat = System.Web.Mail.MailFormat.Html

                ' BCC del messaggio
                If Len(MailUtenti) > 0 Then .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)

                ' Body del messaggio
                .Body = TestoHeader
                .Priority = System.Web.Mail.MailPriority.High
                .Priority = System.Web.Mail.MailPriority.High


            End With

            System.Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(MyMail)
            Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ed inviata alla Mailing List Intranet');top.location.href = ""CreateNews.aspx"";</script>")
        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)

        Finally
            Connessione.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Mails the active subscribers whose MailingListStanza equals the room name. The name is passed as a
    ''' query parameter, not concatenated into the SQL.
    ''' </summary>
    Private Sub SendMailingListStanza(ByVal Stanza As String)
        ' creo oggetto di connessione al database
        Dim Connessione As System.Data.IDbConnection
        Connessione = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        ' scrivo la stringa SQL
        Dim StrSQL As String
        StrSQL = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"

        ' creo oggetto IDbCommand
        Dim MyComandStrSQL As System.Data.IDbCommand
        MyComandStrSQL = New System.Data.SqlClient.SqlCommand
        MyComandStrSQL.CommandText = StrSQL
        MyComandStrSQL.Connection = Connessione

        Dim parameterStanza As System.Data.IDataParameter

        parameterStanza = New System.Data.SqlClient.SqlParameter
        parameterStanza.ParameterName = "@MailingListStanza"
        ' Stanza is the room text from DropDownListStanze, and it is compared for equality with
        ' MailingListStanza.
        parameterStanza.Value = Stanza
        parameterStanza.DbType = System.Data.DbType.String
        MyComandStrSQL.Parameters.Add(parameterStanza)

        Connessione.Open()

        ' creo oggetto IDbDataReader
        Dim StrDataReader As System.Data.IDataReader
        StrDataReader = MyComandStrSQL.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

        Try
            While StrDataReader.Read
                'Ripetizione del comando fino a che non trova più record 
                'Carica ogni campo in una variabile crea anche un ciclo 
                'Ogni nuova email rimette la prima in coda
                'Carica la prima email e la mette in attesa

                MailUtenti = MailUtenti & StrDataReader("Username") & ","

                'setta la variabile MailUtenti, aggiungendoci ad ogni giro la prossima email
            End While
            ' Definisco il testo dell'HTMLBody
            Dim TestoHeader As String

            TestoHeader = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")
            ' Inserisco il titolo e il sottotitolo della News inserito nella textbox1
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox1.Text))) & "<br/>"
            TestoHeader = TestoHeader & LTrim(RTrim(Server.HtmlEncode(TextBox2.Text))) & "<br/>"

            TestoHeader = TestoHeader & LTrim(RTrim(Left(TextBox3.Text, 5000))) & "<br/>"
            ' Se Esiste un' immagine allega la mail anche l'immagine 
            If ViewState("Image") = "" Then
                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            Else
                TestoHeader = TestoHeader & "<img id=""notizia"" src=""" & ViewState("Image") & """  border=""0"" />" & "<br/>"


                TestoHeader = TestoHeader & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter") & "<br/>"
            End If

            ' Creo l'oggetto nuovo Mail 
            Dim MyMail As New System.Web.Mail.MailMessage

            ' Here Bcc is set without a length check. With no matching subscribers MailUtenti is
            ' Nothing and Len gives 0, so Left(MailUtenti, -1) raises ArgumentException, which the
            ' Catch below turns into the alert saying the room has no users.
            With MyMail
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                ' Unlike the other two mails, the subject names the room, not the news title.
                .Subject = "Aggiornamenti LorleNo  " & "dedicati alla Stanza " & Stanza


                ' body in formato HTML
                .BodyFormat = System.Web.Mail.MailFormat.Html

                ' BCC del messaggio
                .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)

                ' Body del messaggio
                .Body = TestoHeader

            End With

            System.Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(MyMail)
            ' JavaScriptStringEncode escapes quotes and backslashes in the room name, so a name
            ' such as Sala d'attesa does not end the alert's quoted string early.
            Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ed è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & "');top.location.href = ""CreateNews.aspx"";</script>")
        Catch ex As ArgumentException
            ' Only ArgumentException is caught here, and that is how an empty room list shows up.
            ' Any other exception, including a failed send, goes up to Button2's Catch and
            ' HandlingError.
            Me.Page.RegisterStartupScript("codice", "<script>alert('La News è stata inserita ma non è stata inviata alla Mailing List della Stanza " & HttpUtility.JavaScriptStringEncode(Stanza) & " perché non contiene Utenti');top.location.href = ""CreateNews.aspx"";</script>")
        Finally
            Connessione.Close()

        End Try

    End Sub


    ''' <summary>
    ''' Checks the upload and saves it to strUserIMG under the name Button1 made unique. A
    ''' rejection only registers an alert and nothing is thrown to the caller.
    ''' </summary>
    Public Sub TempImage()

        ' Each check registers its own alert and skips the later checks. For example, an 800x400
        ' picture under 120480 bytes passes size and type, then fails on width.
        If Not (MyFile.PostedFile Is Nothing) Then
            ' Controllo che la dimensione sia minore di 120 k
            Const DimensioneMax As Integer = 120480
            If MyFile.PostedFile.ContentLength > DimensioneMax Then
                ' ContentLength is in bytes. The alert uses floating-point division by 1024, so it
                ' shows 117.65625 rather than a whole number.
                Me.Page.RegisterStartupScript("codice", "<script>alert('Il File è di dimensioni troppo elevate. Max " & (DimensioneMax / 1024) & "KB ');</script>")
            Else
                ' controllo che sia il tipo di dato corretto (la collezione di MIME su IIS deve essere corretta)
                If Not MyFile.PostedFile.ContentType.StartsWith("image") Then
                    ' ContentType is whatever the browser sent, so it is only a first filter.
                    ' FromStream below decodes the actual bytes.
                    Me.Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                Else
                    ' immagine indicata correttamente...prosegui con il caricamento
                    Dim tempimage As System.Drawing.Image
                    Try
                        ' FromStream raises ArgumentException when the stream is not a picture
                        ' GDI+ can read.
                        tempimage = System.Drawing.Image.FromStream(MyFile.PostedFile.InputStream)
                    Catch ex As ArgumentException
                        Me.Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")
                        Exit Sub
                    End Try
                    ' Se l'immagine contiene Altezza e Lunghezza maggiore del limite consentito 
                    If tempimage.Width > 640 Or tempimage.Height > 480 _
                        Then
                        ' Either side over the limit is enough to reject: 640x481 fails and
                        ' 640x480 passes.
                        Me.Page.RegisterStartupScript("codice", "<script>alert('L\'immagine ha dimensioni superiori a quelle consentite. Max " & 640 & "x" & 480 & " ');</script>")

                    ElseIf Not EstensioneCorrispondente(System.IO.Path.GetFileName(MyFile.PostedFile.FileName), tempimage) Then
                        ' A GIF named foto.jpg decodes fine but fails here, because the extension
                        ' has to be one that the decoder for the file's real format lists.
                        Me.Page.RegisterStartupScript("codice", "<script>alert('Non hai inserito un\'immagine valida');</script>")

                    Else
                        ' Button1 built the name from GetFileName of the client path (C:\Docs\foto.jpg
                        ' gives foto.jpg). strUserIMG must end with a separator, since the name is
                        ' appended directly.
                        Try
                            ' Salva l'immagine sul server 
                            Dim folderPath As String = System.Configuration.ConfigurationSettings.AppSettings("strUserIMG")
                            ' Nome del file da salvare
                            Dim fileSave As String
                            'Accede a MyFile
                            Dim fileName As String = MyFile.PostedFile.FileName
                            ' elimina le impurità dal file inquanto Internet Explorer utilizza la direcotry di sistema 
                            fileSave = ViewState("NameImage")
                            ' Salvataggio dell'immagine 
                            MyFile.PostedFile.SaveAs(folderPath + fileSave)

                        Catch ex As Exception
                            ' A failed save is passed to HandlingError. Button1 then finds no file
                            ' and falls back to the spacer.
                            Dim err As New HandlingError
                            err.ErrorToHandle(ex)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ' Verifica che l'estensione del file sia una di quelle previste dal formato effettivo dell'immagine
    Private Function EstensioneCorrispondente(ByVal nomeFile As String, ByVal immagine As System.Drawing.Image) As Boolean
        ' GetExtension keeps the dot, as in ".jpg". A name with no extension gives "" and is
        ' refused.
        Dim estensione As String = System.IO.Path.GetExtension(nomeFile)
        If estensione Is Nothing OrElse estensione = "" Then
            Return False
        End If
        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        ' Looks for the installed decoder whose FormatID equals the image's RawFormat GUID, then
        ' compares the upload's extension with each pattern that decoder lists. For example,
        ' "*.JPG" trimmed to ".JPG" matches ".jpg", since the comparison ignores case under the
        ' invariant culture.
        For Each codec In System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
            If codec.FormatID.Equals(immagine.RawFormat.Guid) AndAlso Not codec.FilenameExtension Is Nothing Then
                Dim voce As String
                For Each voce In codec.FilenameExtension.Split(";"c)
                    If String.Compare(voce.Trim().TrimStart("*"c), estensione, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        Return True
                    End If
                Next
            End If
        Next
        ' Also reached when no decoder matches the image format.
        Return False
    End Function

    ''' <summary>
    ''' Returns to the editor with the fields as they were. Unlike Button3 it deletes nothing, and
    ''' the next Button1 overwrites NameImage and Image from whatever file is posted at that time.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Me.PanelFirstNewsVisible.Visible = True
        Me.PanelsecondNewsVisible.Visible = False
    End Sub

End Class
