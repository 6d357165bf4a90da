' Lets an administrator schedule an event by inserting a row into the Eventi table, and loads room
' and event data for the page's controls. Page_Init ends the session and redirects home when the
' AdministratorApplication session value is empty. Page_Load fills the room list on the first
' request and, on every request, reloads all events into two arrays indexed by day, month and
' year. The two check boxes reshape the form on postback: one hides the room choice for public
' events, and the other fixes the times to 09 00 through 18 00. ButtonEvento_Click checks the
' times and the date, inserts one row through parameters and has the browser reload the page.
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.Security





Public Class CreateEvents
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds each event's DescrizioneEvento under the three indexes the library derives from its
    ''' DataEvento. The bounds are 0 to 31, 0 to 12 and 0 to 9999, so each array has 32 × 13 × 10000
    ''' entries and is allocated again with every page instance.
    ''' </summary>
    Dim holidays(31, 12, 9999) As String
    ''' <summary>
    ''' Indexed the same way as holidays, and holds the EventoPubblico text of the event stored
    ''' there ("Pubblico" or "Privato" in rows written by ButtonEvento_Click).
    ''' </summary>
    Dim EventsType(31, 12, 9999) As String


#Region " Codice generato da Progettazione Web Form "

    'La chiamata richiesta da Progettazione Web Form
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents TextBoxEvento As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelEvento As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents TextBoxDescrizioneEvento As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelDescrizioneEvento As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents DropDownListStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents DropDownListOraEvento As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DropdownlistMinutiEvento As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LabelDataEvento As System.Web.UI.WebControls.Label
    Protected WithEvents ButtonEvento As System.Web.UI.WebControls.Button
    Protected WithEvents LabelOraInizioEvento As System.Web.UI.WebControls.Label
    Protected WithEvents LabelOraFineEvento As System.Web.UI.WebControls.Label
    Protected WithEvents DropDownListOraFineEvento As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DropDownListMinutiFineEvento As System.Web.UI.WebControls.DropDownList

    'Dichiarazione richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

    'NOTA: la procedura che segue è richiesta da Progettazione Web Form.
    'Può essere modificata con l'editor di codici di Progettazione Web Form.
    'Non modificarla con l'editor di codice.

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: richiesta da Progettazione Web Form.
        InitializeComponent()
        ' In Visual Basic a missing session value compares equal to an empty string, so a fresh
        ' session is sent home too. Response.Redirect ends the request here, so Page_Load and the
        ' click handlers never run for that visitor.
        If Session("AdministratorApplication") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per inizializzare la pagina
        If Not (Page.IsPostBack) Then
            ' Only on the first request. On postbacks the list comes back from view state, and
            ' rebinding here would reset the room the user picked before the click handler reads
            ' it.
            PopulateDropDownlistStanze()

        End If
        ' If the user declines the browser dialog, it returns false and cancels the submit, so no
        ' postback and no insert take place.
        ButtonEvento.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

        ' Runs on every request and before any click handler. On the postback that inserts an
        ' event, the arrays therefore do not yet hold it; the reload script registered after the
        ' insert shows it on the next request.
        PopulateCalendarioEventi()
        CalendarioInserimentoData.TitleStyle.CssClass = "CapitalizeCalendar"
    End Sub


#Region "Protected"
    Protected WithEvents PanelError As System.Web.UI.WebControls.Label
    Protected WithEvents CheckBoxEventoPubblico As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LabelInformazioneCalendario As System.Web.UI.WebControls.Label
    Protected WithEvents CalendarioInserimentoData As System.Web.UI.WebControls.Calendar
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox

    Private Sub CheckBoxEventoPubblico_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEventoPubblico.CheckedChanged
        If CheckBoxEventoPubblico.Checked = True Then
            DropDownListStanze.Visible = False
            ' ButtonEvento_Click stores SelectedItem.Text as the room, so blanking the selected
            ' item's text here makes a public event save an empty Stanza.
            DropDownListStanze.SelectedItem.Text = ""
            ' An invisible validator does not validate, so the room prompt no longer blocks the
            ' click for a public event.
            RequiredFieldValidator3.Visible = False
            Label1.Visible = False
        ElseIf CheckBoxEventoPubblico.Checked = False Then
            DropDownListStanze.Visible = True
            ' Rebinding replaces every item. This restores the text blanked when the box was
            ' checked and puts the prompt back as the selected last entry.
            PopulateDropDownlistStanze()
            RequiredFieldValidator3.Visible = True
            Label1.Visible = True
        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            ' These select the entries 09 00 and 18 00, whose text the insert reads. The lists
            ' keep their entries for a later choice by hand.
            DropDownListOraEvento.SelectedValue = "09"
            DropdownlistMinutiEvento.SelectedValue = "00"

            ' Each list must contain an item with exactly that value, or setting SelectedValue
            ' throws.
            DropDownListOraFineEvento.SelectedValue = "18"
            DropDownListMinutiFineEvento.SelectedValue = "00"


            ' A disabled select sends no value on postback, so these selections survive through
            ' view state and cannot be changed until the box is cleared.
            DropDownListOraEvento.Enabled = False
            DropdownlistMinutiEvento.Enabled = False

            DropDownListOraFineEvento.Enabled = False
            DropDownListMinutiFineEvento.Enabled = False

        ElseIf CheckBox1.Checked = False Then
            DropDownListOraEvento.Enabled = True
            DropdownlistMinutiEvento.Enabled = True

            DropDownListOraFineEvento.Enabled = True
            DropDownListMinutiFineEvento.Enabled = True
        End If

    End Sub

#Region "PopulateCalendarioEventi"
    ''' <summary>
    ''' Reads every row of Eventi and writes each event's description and public/private text under
    ''' its date. When two rows share a date, the row read later overwrites the earlier one.
    ''' CloseConnection ties the connection to the reader, and the Finally block closes it whatever
    ''' happens while reading.
    ''' </summary>
    Private Sub PopulateCalendarioEventi()

        Dim dtrReader As IDataReader
        Dim SqlCommand As System.Data.IDbCommand
        Dim SqlConnection As System.Data.IDbConnection
        Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary


        SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim SQL As String = "SELECT [Eventi].* FROM [Eventi]"

        SqlCommand = New SqlClient.SqlCommand
        SqlCommand.CommandText = SQL
        SqlCommand.Connection = SqlConnection
        SqlConnection.Open()
        dtrReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try

            While dtrReader.Read()
                ' The three library results for DataEvento must fall inside the array bounds;
                ' otherwise the assignment throws and reading stops in the Catch block.
                EventsType(objLorleNoClassLibrary.RenderDay(dtrReader("DataEvento")), objLorleNoClassLibrary.RenderMonth(dtrReader("DataEvento")), objLorleNoClassLibrary.RenderYear(dtrReader("DataEvento"))) = dtrReader("EventoPubblico")
                holidays(objLorleNoClassLibrary.RenderDay(dtrReader("DataEvento")), objLorleNoClassLibrary.RenderMonth(dtrReader("DataEvento")), objLorleNoClassLibrary.RenderYear(dtrReader("DataEvento"))) = dtrReader("DescrizioneEvento")

            End While

        Catch ex As Exception
            ' The arrays keep only the rows read before the failure.
            Dim MyHandlingError As New HandlingError

            MyHandlingError.ErrorToHandle(ex)

        Finally
            'Sempre chiudere la connessione
            SqlConnection.Close()
        End Try

    End Sub
#End Region

#Region "PopulateDropDownlistStanze"
    ''' <summary>
    ''' Binds the NomeStanza column of Stanze as both the text and the value of each room, then
    ''' appends the prompt as the selected entry, so the prompt appears last. Fill opens and closes
    ''' the connection itself, so after a successful fill the Close in the Finally block finds it
    ''' already closed.
    ''' </summary>
    Private Sub PopulateDropDownlistStanze()
        ' Dichiara le variabili necessarie per procedere, sin dall'inizio, per poter chiudere la connessione SQL
        Dim SqlConnection As System.Data.IDbConnection
        Dim SqlDataAdapter As SqlDataAdapter
        Dim SqlDataSet As DataSet
        Dim SqlCommand As System.Data.IDbCommand

        Dim MyItemTemp As New ListItem

        'Popoliamo la DropDownListStanze: apriamo una connessione con la tabella Stanze
        SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim SQL As String = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        SqlCommand = New SqlClient.SqlCommand
        SqlCommand.CommandText = SQL
        SqlCommand.Connection = SqlConnection

        SqlDataAdapter = New SqlClient.SqlDataAdapter
        SqlDataAdapter.SelectCommand = SqlCommand

        SqlDataSet = New DataSet
        SqlDataAdapter.Fill(SqlDataSet)
        Try

            DropDownListStanze.DataSource = SqlDataSet.Tables(0)
            ' For a plain column, DataColumn.ToString gives the column name, so both fields
            ' resolve to NomeStanza.
            DropDownListStanze.DataTextField = Server.HtmlDecode(SqlDataSet.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataValueField = Server.HtmlDecode(SqlDataSet.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataBind()

            MyItemTemp.Text = "Seleziona una Stanza"
            MyItemTemp.Value = "Seleziona una Stanza"
            MyItemTemp.Selected = True
            DropDownListStanze.Items.Add(MyItemTemp)

        Catch ex As Exception
            Dim MyHandlingError As New HandlingError

            MyHandlingError.ErrorToHandle(ex)
        Finally
            SqlConnection.Close()
        End Try
    End Sub
#End Region

#Region "Button Event"

    Private Sub ButtonEvento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonEvento.Click
        ' The validators reject the "Seleziona una Stanza" prompt of a private event; the click
        ' still arrives, so stop here.
        If Not Page.IsValid Then Exit Sub

        ' Hours and minutes are compared together. Example: start 10 30 and end 10 15 gives
        ' 1030.CompareTo(1015) = 1, so the message is shown and nothing is inserted.
        If CType(DropDownListOraEvento.SelectedItem.Text & DropdownlistMinutiEvento.SelectedItem.Text, Int32).CompareTo(CType(DropDownListOraFineEvento.SelectedItem.Text & DropDownListMinutiFineEvento.SelectedItem.Text, Int32)) > 0 Then

            ' Reached when the start, read as one number, is later than the end. Equal times such
            ' as 09 00 and 09 00 (900 against 900) pass on to the date check.
            Dim danger As New Label

            danger.ForeColor = Color.Red
            danger.Text = "Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine"
            ' The label exists only in this response's control tree, so the message disappears on
            ' the next postback.
            PanelError.Controls.Add(danger)

        ElseIf CalendarioInserimentoData.SelectedDate < Date.Today Then

            ' The comparison is strict, so today itself is accepted, and an earlier date ends here
            ' without touching the database.
            Dim danger As New Label

            danger.ForeColor = Color.Red
            danger.Text = "Non puoi fissare un Evento in una data precedente ad oggi"
            PanelError.Controls.Add(danger)

        Else
            'qui inizia modifica inserimento evento 20041124. Nel caso si debba presentare un problema a causa di questa modifica, qui va risolto. 
            'Codice originale per Sql parameter e command

            Dim DataParameter As System.Data.IDataParameter
            Dim TitoloEventoParameter As System.Data.IDataParameter
            Dim DescrizioneEventoParameter As System.Data.IDataParameter
            Dim EventoPubblicoParameter As System.Data.IDataParameter
            Dim RuoloLorleNoParameter As System.Data.IDataParameter
            Dim StanzaParameter As System.Data.IDataParameter
            Dim OraInizioEventoParameter As System.Data.IDataParameter
            Dim OraFineEventoParameter As System.Data.IDataParameter


            Dim SqlCommand As System.Data.IDbCommand
            Dim SqlConnection As System.Data.IDbConnection

            Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary

            SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

            Dim SQL As String = "INSERT INTO [Eventi] ([TitoloEvento], [DescrizioneEvento], [EventoPubblico], [RuoloLorleNo], [Stanza], [DataEvento], [OraInizioEvento], [OraFineEvento]) VALUES (@TitoloEvento, @DescrizioneEvento, @EventoPubblico, @RuoloLorleNo, @Stanza, @DataEvento, @OraInizioEvento, @OraFineEvento)"

            SqlCommand = New SqlClient.SqlCommand
            SqlCommand.CommandText = SQL
            SqlCommand.Connection = SqlConnection

            TitoloEventoParameter = New SqlClient.SqlParameter
            TitoloEventoParameter.ParameterName = "@TitoloEvento"
            ' Encoding happens before trimming and before storage, so the column holds
            ' HTML-encoded text; a title containing & is stored with &amp;.
            TitoloEventoParameter.Value = Trim(Server.HtmlEncode(TextBoxEvento.Text))
            TitoloEventoParameter.DbType = DbType.StringFixedLength
            SqlCommand.Parameters.Add(TitoloEventoParameter)

            DescrizioneEventoParameter = New SqlClient.SqlParameter
            DescrizioneEventoParameter.ParameterName = "@DescrizioneEvento"
            DescrizioneEventoParameter.Value = Trim(Server.HtmlEncode(TextBoxDescrizioneEvento.Text))
            DescrizioneEventoParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(DescrizioneEventoParameter)

            EventoPubblicoParameter = New SqlClient.SqlParameter
            EventoPubblicoParameter.ParameterName = "@EventoPubblico"
            ' PopulateCalendarioEventi later copies this text into EventsType for the event's
            ' date.
            EventoPubblicoParameter.Value = IIf(CheckBoxEventoPubblico.Checked = True, "Pubblico", "Privato")
            EventoPubblicoParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(EventoPubblicoParameter)

            RuoloLorleNoParameter = New SqlClient.SqlParameter
            RuoloLorleNoParameter.ParameterName = "@RuoloLorleNo"
            ' A fixed role text, the same string as the session key that Page_Init requires.
            RuoloLorleNoParameter.Value = "AdministratorApplication"
            RuoloLorleNoParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(RuoloLorleNoParameter)

            StanzaParameter = New SqlClient.SqlParameter
            StanzaParameter.ParameterName = "@Stanza"
            ' For a public event this is the text blanked by
            ' CheckBoxEventoPubblico_CheckedChanged, so an empty string is stored.
            StanzaParameter.Value = DropDownListStanze.SelectedItem.Text
            StanzaParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(StanzaParameter)

            DataParameter = New SqlClient.SqlParameter
            DataParameter.ParameterName = "@DataEvento"
            ' A past day and no day (DateTime.MinValue) were refused above. The date travels
            ' as a short date string and is converted using the current culture.
            DataParameter.Value = CalendarioInserimentoData.SelectedDate.ToShortDateString()
            DataParameter.DbType = DbType.DateTime
            SqlCommand.Parameters.Add(DataParameter)

            OraInizioEventoParameter = New SqlClient.SqlParameter
            OraInizioEventoParameter.ParameterName = "@OraInizioEvento"
            ' Stored as hour, space and minutes, for example "09 00", rather than as a time value.
            OraInizioEventoParameter.Value = DropDownListOraEvento.SelectedItem.Text & " " & DropdownlistMinutiEvento.SelectedItem.Text
            OraInizioEventoParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(OraInizioEventoParameter)

            OraFineEventoParameter = New SqlClient.SqlParameter
            OraFineEventoParameter.ParameterName = "@OraFineEvento"
            OraFineEventoParameter.Value = DropDownListOraFineEvento.SelectedItem.Text & " " & DropDownListMinutiFineEvento.SelectedItem.Text
            OraFineEventoParameter.DbType = DbType.String
            SqlCommand.Parameters.Add(OraFineEventoParameter)

            SqlConnection.Open()

            'Dopo di che possiamo eseguire l'operazione di INSERT
            Try

                SqlCommand.ExecuteNonQuery()
                ' The script runs once the response loads: it shows the confirmation, then loads
                ' this page into the top window as a new request. That resets the form and rereads
                ' Eventi.
                Page.RegisterStartupScript("codice", "<script>alert('L\'Evento è stato fissato');top.location.href = ""CreateEvents.aspx"";</script>")

            Catch ex As Exception

                ' On failure no script is registered, so the page comes back with the form still
                ' holding its values.
                Dim MyHandlingError As New HandlingError

                MyHandlingError.ErrorToHandle(ex)
            Finally
                'Sempre chiudere la connessione
                SqlConnection.Close()
            End Try
        End If
    End Sub

#End Region

    Private Sub CalendarioInserimentoData_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CalendarioInserimentoData.SelectionChanged
        ' This only shows a message; the selected date stays as it is, and ButtonEvento_Click
        ' checks it again.
        If CalendarioInserimentoData.SelectedDate < Date.Today Then

            Dim danger As New Label

            danger.ForeColor = Color.Red
            danger.Text = "Non puoi fissare un Evento in una data precedente ad oggi"
            PanelError.Controls.Add(danger)
        Else
        End If
    End Sub


#End Region
End Class
