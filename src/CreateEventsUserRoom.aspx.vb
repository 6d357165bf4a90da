' Lets a signed-in room user add an event to the Eventi table for the room held in session.
' Page_Init sends away any request whose UserRoom session value is empty, before any database work
' runs. Page_Load fills the room list on the first request. On every request it also reloads all
' events into two arrays indexed by day, month and year. Two check boxes toggle the room list and
' fix an all-day time span. ButtonEvento_Click checks the times and the date, inserts the row with
' parameters, and then sends the browser to CreateEvents.aspx.
Imports Microsoft.VisualBasic
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security

Imports System.Globalization

Public Class CreateEventsUserRoom
    Inherits System.Web.UI.Page


    Protected WithEvents PanelError As System.Web.UI.WebControls.Label
    Protected WithEvents CheckBoxEventoPubblico As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LabelInformazioneCalendario As System.Web.UI.WebControls.Label
    Protected WithEvents CalendarioInserimentoData As System.Web.UI.WebControls.Calendar
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox

    'NOTA: il codice che segue è richiesto da Progettazione Web Form.
    'Non modificarlo nell'editor del codice. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    ''' <summary>
    ''' Filled as (day, month, year) by PopulateCalendarioEventi, so the bounds 31, 12 and 9999 cap
    ''' the values each index may take. A new page instance is built for each request, so both
    ''' arrays start empty every time.
    ''' </summary>
    Private holidays(31, 12, 9999) As String ' holidays() tells the class what days to check for holidays
    ''' <summary>
    ''' Holds the EventoPubblico text of the event whose description sits in the same (day, month,
    ''' year) slot of holidays.
    ''' </summary>
    Private EventsType(31, 12, 9999) As String  ' EventsType() tells the class what event in this date 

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

    'NOTA: la seguente dichiarazione segnaposto è richiesta da Progettazione Web Form.
    'Non eliminarla o spostarla.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load and before any control event, so the code below never sees a request
    ''' without UserRoom. A missing session value is Nothing, which VB compares as equal to an empty
    ''' string, so a missing value is also sent away. Response.Redirect ends the response, so
    ''' Page_Load does not run for that request.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Chiamata richiesta da Progettazione Web Form.
        InitializeComponent()

        If Session("UserRoom") = "" Then
            'FormsAuthentication.SignOut() tells the application you want to sign out the current user.
            FormsAuthentication.SignOut()
            ' Clear all variables.
            Session.Clear()
            ' Discards all server's variables.
            Session.Abandon()
            ' Redirects to Main page.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Only the first request binds the room list; on postbacks the list is not rebound here,
        ' and the public-event check box handler rebinds it when needed.
        If Not Page.IsPostBack Then
            PopulateDropDownlistStanze()
        End If
        ' If the user cancels the confirm dialog, the browser does not submit the form and
        ' ButtonEvento_Click does not run.
        ButtonEvento.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
        ' Runs on postbacks as well, because the arrays belong to this page instance and are empty
        ' on each request.
        PopulateCalendarioEventi()


        CalendarioInserimentoData.TitleStyle.CssClass = "CapitalizeCalendar"

    End Sub

    Private Sub CheckBoxEventoPubblico_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEventoPubblico.CheckedChanged
        If CheckBoxEventoPubblico.Checked = True Then
            DropDownListStanze.Visible = False

            ' This only changes what the selected item shows. The insert takes the room from the
            ' NomeStanzaUserRoom session value, not from this list, so the stored room is the same
            ' either way.
            DropDownListStanze.SelectedItem.Text = ""
            RequiredFieldValidator3.Visible = False
            Label1.Visible = False
        ElseIf CheckBoxEventoPubblico.Checked = False Then
            DropDownListStanze.Visible = True

            ' Rebinding replaces the item blanked when the box was checked with fresh rows from
            ' the Stanze query.
            PopulateDropDownlistStanze()


            RequiredFieldValidator3.Visible = True
            Label1.Visible = True

        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            ' These select the entries 09 00 and 18 00, whose text the save handler reads. The
            ' lists keep their entries for a later choice by hand.
            DropDownListOraEvento.SelectedValue = "09"
            DropdownlistMinutiEvento.SelectedValue = "00"

            DropDownListOraFineEvento.SelectedValue = "18"
            DropDownListMinutiFineEvento.SelectedValue = "00"


            ' With 09 00 and 18 00 chosen, the save handler's check compares 900 with 1800 and
            ' lets the event through.
            DropDownListOraEvento.Enabled = False
            DropdownlistMinutiEvento.Enabled = False

            DropDownListOraFineEvento.Enabled = False
            DropDownListMinutiFineEvento.Enabled = False


        ElseIf CheckBox1.Checked = False Then

            ' Re-enabling keeps the 09 00 and 18 00 selections until the user picks other entries.
            DropDownListOraEvento.Enabled = True
            DropdownlistMinutiEvento.Enabled = True


            DropDownListOraFineEvento.Enabled = True
            DropDownListMinutiFineEvento.Enabled = True


        End If
    End Sub

     

    ''' <summary>
    ''' Reads every Eventi row and stores its description and EventoPubblico text at the slot given
    ''' by the day, month and year that the library derives from DataEvento. Rows that share a date
    ''' share a slot, so the row read last wins.
    ''' </summary>
    Private Sub PopulateCalendarioEventi()
        ' Populates the calendar for holidays and events
        Dim objHandlingError As HandlingError
        Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary
        Dim objConnection As IDbConnection
        Dim strSQLString, strConnection As String
        Dim objCommand As IDbCommand
        Dim objDataReader As IDataReader
        'Instantiate objects for objConnection
        strConnection = ConfigurationSettings.AppSettings("strConnessione")
        objConnection = New SqlConnection(strConnection)

        'Define SELECT statement for Holidays and Events

        strSQLString = "SELECT [Eventi].* FROM [Eventi]"


        'Create Command for Eventi
        objCommand = New SqlCommand
        objCommand.CommandText = strSQLString
        objCommand.Connection = objConnection

        ' Open connection and execute selection
        objConnection.Open()
        ' CloseConnection ties the connection to the reader, and Finally closes the connection
        ' too. Open and ExecuteReader sit outside the Try, so a failure in either reaches the
        ' caller instead of HandlingError.
        objDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While objDataReader.Read
                ' The three derived values must fall within 0 to 31, 0 to 12 and 0 to 9999.
                ' Otherwise the assignment throws IndexOutOfRangeException, which the Catch hands
                ' to HandlingError, and no further rows are read.
                holidays(objLorleNoClassLibrary.RenderDay(objDataReader("DataEvento")), objLorleNoClassLibrary.RenderMonth(objDataReader("DataEvento")), objLorleNoClassLibrary.RenderYear(objDataReader("DataEvento"))) = objDataReader("DescrizioneEvento")
                EventsType(objLorleNoClassLibrary.RenderDay(objDataReader("DataEvento")), objLorleNoClassLibrary.RenderMonth(objDataReader("DataEvento")), objLorleNoClassLibrary.RenderYear(objDataReader("DataEvento"))) = objDataReader("EventoPubblico")
            End While
        Catch err As Exception
            'Call error handling object
            objHandlingError = New HandlingError
            objHandlingError.ErrorToHandle(err)
        Finally
            objConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Binds the room list to the Stanze rows whose NomeStanza equals the session value
    ''' NomeStanzaUserRoom. The list therefore shows that one name once per matching row, or nothing
    ''' if no row matches.
    ''' </summary>
    Private Sub PopulateDropDownlistStanze()
        Dim objHandlingError As HandlingError
        Dim objDataSet As DataSet
        Dim objDataAdapter As IDbDataAdapter
        Dim strSQLString, strConnection As String
        Dim objCommand As IDbCommand
        Dim objConnection As IDbConnection


        ' Instantiate objects for objConnection
        strConnection = ConfigurationSettings.AppSettings("strConnessione")
        objConnection = New SqlConnection(strConnection)

        ' Defines SELECT statement for rooms

        strSQLString = "SELECT [Stanze].[NomeStanza] FROM [Stanze] Where ([Stanze].[NomeStanza]=@NomeStanza)"


        ' Create Command for rooms
        objCommand = New SqlCommand
        objCommand.CommandText = strSQLString
        objCommand.Connection = objConnection

        Dim prmNomeStanza As New SqlParameter
        prmNomeStanza.ParameterName = "@NomeStanza"
        ' Convert.ToString turns a missing session value into an empty string, so the query then
        ' looks for a room with an empty name.
        prmNomeStanza.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        prmNomeStanza.DbType = DbType.String
        objCommand.Parameters.Add(prmNomeStanza)

        ' Creates new DataAdapter and DataSet for rooms
        objDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = objCommand
        objDataSet = New DataSet
        ' Fill DataSet
        objDataAdapter.Fill(objDataSet)

        ' Fill runs before this Try, so a query failure reaches the caller; Fill opens and closes
        ' the connection itself when it finds it closed. DataColumn.ToString gives the column
        ' name, so text and value both bind to the NomeStanza column.
        Try
            ' Selects table Stanze
            DropDownListStanze.DataSource = objDataSet.Tables(0)
            ' Selects column NomeStanza
            DropDownListStanze.DataTextField = Server.HtmlDecode(objDataSet.Tables(0).Columns("NomeStanza").ToString)
            ' Selects column NomeStanza
            DropDownListStanze.DataValueField = Server.HtmlDecode(objDataSet.Tables(0).Columns("NomeStanza").ToString)
            ' Binds data to dropdownlist
            DropDownListStanze.DataBind()

        Catch err As Exception
            ' Instantiates objects for handling errors
            objHandlingError = New HandlingError
            ' Customizes errors for final user
            objHandlingError.ErrorToHandle(err)
        Finally
            ' Releases resources
            objConnection.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Refuses the event when the start is after the end or the date is before today, showing a red
    ''' message in PanelError; otherwise it inserts one Eventi row. A start equal to the end passes,
    ''' since only a CompareTo result above zero is refused.
    ''' </summary>
    Private Sub ButtonEvento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonEvento.Click

        ' Hours and minutes are compared together: 10 30 to 10 15 compares 1030 with 1015 and is refused.
        If CInt(DropDownListOraEvento.SelectedItem.Text & DropdownlistMinutiEvento.SelectedItem.Text).CompareTo(CInt(DropDownListOraFineEvento.SelectedItem.Text & DropDownListMinutiFineEvento.SelectedItem.Text)) > 0 Then
            ' The label is created for this request only and is not rebuilt later, so the message
            ' appears just in the response to this click.
            Dim lblError As New Label()
            lblError.ForeColor = Drawing.Color.Red
            lblError.Text = "Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine"
            PanelError.Controls.Add(lblError)
        ElseIf CalendarioInserimentoData.SelectedDate < DateTime.Today Then
            Dim lblError As New Label()
            lblError.ForeColor = Drawing.Color.Red
            lblError.Text = "Non puoi fissare un Evento in una data precedente ad oggi"
            PanelError.Controls.Add(lblError)
        Else

            Dim objHandlingError As HandlingError
            Dim objConnection As IDbConnection
            Dim objCommand As IDbCommand
            Dim strSQLStringInsert As String
            Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary

            'Instantiates objects for objConnection
            objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            'Defines INSERT statement
            strSQLStringInsert = "INSERT INTO [Eventi] ([TitoloEvento], [DescrizioneEvento], [EventoPubblico], " & _
                "[RuoloLorleNo], [Stanza], [DataEvento], [OraInizioEvento], [OraFineEvento]) " & _
                "VALUES (@TitoloEvento, @DescrizioneEvento, @EventoPubblico, " & _
                "@RuoloLorleNo, @Stanza, @DataEvento, @OraInizioEvento, @OraFineEvento)"

            'Create Command for Eventi
            objCommand = New SqlCommand
            objCommand.CommandText = strSQLStringInsert
            objCommand.Connection = objConnection

            Dim prmTitoloEvento As New SqlParameter
            prmTitoloEvento.ParameterName = "@TitoloEvento"
            ' The text is HTML-encoded before storage, so the stored title holds entities such as
            ' &amp; rather than raw markup. Trim runs after encoding, which leaves the surrounding
            ' spaces in place for Trim to remove.
            prmTitoloEvento.Value = Trim(Server.HtmlEncode(TextBoxEvento.Text))
            prmTitoloEvento.DbType = DbType.StringFixedLength
            objCommand.Parameters.Add(prmTitoloEvento)

            Dim prmDescrizioneEvento As New SqlParameter
            prmDescrizioneEvento.ParameterName = "@DescrizioneEvento"
            prmDescrizioneEvento.Value = Trim(Server.HtmlEncode(TextBoxDescrizioneEvento.Text))
            prmDescrizioneEvento.DbType = DbType.String
            objCommand.Parameters.Add(prmDescrizioneEvento)

            Dim prmEventoPubblico As New SqlParameter
            prmEventoPubblico.ParameterName = "@EventoPubblico"
            ' Stored as the text Pubblico or Privato; PopulateCalendarioEventi copies this column
            ' into EventsType.
            prmEventoPubblico.Value = (IIf(CheckBoxEventoPubblico.Checked = True, "Pubblico", "Privato"))
            prmEventoPubblico.DbType = DbType.String
            objCommand.Parameters.Add(prmEventoPubblico)

            Dim prmRuoloLorleNo As New SqlParameter
            prmRuoloLorleNo.ParameterName = "@RuoloLorleNo"
            ' Every event saved from this page gets the fixed role AdministratorRoom, whoever is
            ' signed in.
            prmRuoloLorleNo.Value = "AdministratorRoom"
            prmRuoloLorleNo.DbType = DbType.String
            objCommand.Parameters.Add(prmRuoloLorleNo)

            Dim prmStanza As New SqlParameter
            prmStanza.ParameterName = "@Stanza"
            ' The same session value that filters the room list, so blanking or hiding the list
            ' has no effect on it.
            prmStanza.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
            prmStanza.DbType = DbType.String
            objCommand.Parameters.Add(prmStanza)

            Dim prmDataEvento As New SqlParameter
            prmDataEvento.ParameterName = "@DataEvento"
            ' A past day and no day (DateTime.MinValue) were refused above.
            prmDataEvento.Value = CalendarioInserimentoData.SelectedDate.ToShortDateString
            prmDataEvento.DbType = DbType.DateTime
            objCommand.Parameters.Add(prmDataEvento)

            Dim prmOraInizioEvento As New SqlParameter
            prmOraInizioEvento.ParameterName = "@OraInizioEvento"
            ' Stored as hour and minute separated by a space, for example 09 00, not as the number
            ' 900 used by the check above.
            prmOraInizioEvento.Value = DropDownListOraEvento.SelectedItem.Text & " " & DropdownlistMinutiEvento.SelectedItem.Text
            prmOraInizioEvento.DbType = DbType.String
            objCommand.Parameters.Add(prmOraInizioEvento)

            Dim prmOraFineEvento As New SqlParameter
            prmOraFineEvento.ParameterName = "@OraFineEvento"
            prmOraFineEvento.Value = DropDownListOraFineEvento.SelectedItem.Text & " " & DropDownListMinutiFineEvento.SelectedItem.Text
            prmOraFineEvento.DbType = DbType.String
            objCommand.Parameters.Add(prmOraFineEvento)

            'Open connection.
            objConnection.Open()


            ' The connection is opened before this Try, so a failed Open reaches the caller rather
            ' than HandlingError.
            Try

                'Execute INSERT command
                objCommand.ExecuteNonQuery()

                ' Registered only after ExecuteNonQuery succeeds. top.location moves the whole
                ' window, not just the frame holding this page, to CreateEvents.aspx.
                Page.RegisterStartupScript("codice", "<script>alert('L\'Evento è stato fissato');top.location.href = ""CreateEvents.aspx"";</script>")


            Catch objException As Exception
                ' Handling objExceptions
                objHandlingError = New HandlingError
                objHandlingError.ErrorToHandle(objException)
            Finally
                ' Releases resource.
                objConnection.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The warning leaves the selection in place; ButtonEvento_Click checks the date again.
    ''' </summary>
    Private Sub CalendarioInserimentoData_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CalendarioInserimentoData.SelectionChanged
        ' Fires only when the user clicks a day, so a date never selected is caught only by
        ' ButtonEvento_Click.
        If CalendarioInserimentoData.SelectedDate < DateTime.Today Then
            Dim lblError As New Label()
            lblError.ForeColor = Drawing.Color.Red
            lblError.Text = "Non puoi fissare un Evento in una data precedente ad oggi"
            PanelError.Controls.Add(lblError)
        Else


        End If
    End Sub

  
End Class
