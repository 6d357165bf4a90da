Imports System.Web.UI.WebControls

Imports System.Data
Imports System.Data.SqlClient

Imports System.Configuration
Imports System.Web.UI

Public Class MainMenuAdministratorRoom
    Inherits System.Web.UI.UserControl

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents LinkGestioneEventi As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkGestioneNews As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkGestioneMailingList As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkArchivioDocumenti As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkModificaPassword As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkButtonGenereEvento As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LinkGestioneStanze As System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLinkGestioneUtenti As System.Web.UI.WebControls.HyperLink
    Protected WithEvents CalendarioEventoSpeciale As System.Web.UI.WebControls.Calendar
    Protected WithEvents LinkButtonSwitch As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DataGridEvento As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents Ajaxpanel2 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents Legenda As System.Web.UI.WebControls.Image
    Protected WithEvents Hyperlink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents Hyperlink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Image2 As System.Web.UI.WebControls.Image
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: le fasi per la creazione del Progettazione Web Form richiedono questo metodo
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Index order is day, month, year. VB upper bounds are inclusive, so day runs 1..31, month
    ''' 1..12 and year up to 9999, and index 0 is never used. That makes 32 × 13 × 10000 =
    ''' 4,160,000 slots per array. Both arrays are instance fields, so they start empty on every
    ''' request.
    ''' </summary>
    Dim holidays(31, 12, 9999) As String
    ''' <summary>
    ''' Holds the EventoPubblico value for the same cell as holidays. DayRender reads it to pick
    ''' the cell colour.
    ''' </summary>
    Dim EventsType(31, 12, 9999) As String
    Dim QueryString As String
    Dim value As String


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente per inizializzare la pagina.

        'Definisco la proprieta Css del Calendario
        Me.CalendarioEventoSpeciale.TitleStyle.CssClass = "CapitalizeCalendar"

        ' On postback the arrays start empty again: they are refilled with the kind of event
        ' last chosen (public until a toggle), so DayRender keeps drawing the events.
        If Page.IsPostBack Then
            Call PopulateCalendarioEventi(value:=IIf(ViewState("EventidelMese") = "", "Pubblico", ViewState("EventidelMese")))
        Else

            ' The first visit always shows public events.
            Call PopulateCalendarioEventi(value:="Pubblico")

        End If

    End Sub

    Sub SelectedDayFixed(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs)

        ' A missing ViewState entry also compares equal to "", so a month change before any
        ' toggle falls back to public events.
        If ViewState("EventidelMese") = "" Then
            ViewState("EventidelMese") = "Pubblico"
        End If

        'prelevo i giorni dal database
        Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary

        Dim ConnEventi As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Item("strConnessione"))
        ' Private events are those of the current room only, as PopulateCalendarioEventi shows them.
        QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico) AND (([Eventi].[EventoPubblico] = 'Pubblico') OR ([Eventi].[Stanza] = @Stanza))"

        Dim CmdGenerico As IDbCommand = New SqlClient.SqlCommand()
        CmdGenerico.CommandText = QueryString
        CmdGenerico.Connection = ConnEventi

        'Parametro 1
        Dim paramEventoPubblico As IDataParameter = New SqlClient.SqlParameter()
        paramEventoPubblico.ParameterName = "@EventoPubblico"
        ' Reuses the type chosen by LinkButtonGenereEvento_Click, so moving between months
        ' keeps showing the same kind of event.
        paramEventoPubblico.Value = ViewState("EventidelMese")
        paramEventoPubblico.DbType = DbType.String
        CmdGenerico.Parameters.Add(paramEventoPubblico)

        'Parametro 2
        Dim paramStanza As IDataParameter = New SqlClient.SqlParameter()
        paramStanza.ParameterName = "@Stanza"
        paramStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        paramStanza.DbType = DbType.String
        CmdGenerico.Parameters.Add(paramStanza)
        ConnEventi.Open()

        ' The connection is opened and the reader created outside the Try. An error in either
        ' one skips HandlingError and the Finally.
        Dim DtrDbGenerico As IDataReader = CmdGenerico.ExecuteReader(CommandBehavior.CloseConnection)

        'Il Ciclo Popola la casella
        Try
            While DtrDbGenerico.Read()

                ' When several rows share a date, the last row read wins, so each day shows
                ' only one description.
                Me.holidays(objLorleNoClassLibrary.RenderDay(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderMonth(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderYear(DtrDbGenerico("DataEvento"))) = DtrDbGenerico("DescrizioneEvento")


                Me.EventsType(objLorleNoClassLibrary.RenderDay(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderMonth(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderYear(DtrDbGenerico("DataEvento"))) = DtrDbGenerico("EventoPubblico")

            End While
        Catch Eccezione As Exception

            Dim ObjEccezione As New HandlingError

            ObjEccezione.ErrorToHandle(Eccezione)

        Finally
            ConnEventi.Close()
        End Try

    End Sub

    Private Sub PopulateCalendarioEventi(ByVal value As String)

        'prelevo i giorni dal database
        Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary

        Dim ConnEventi As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Item("strConnessione"))

        ' Any value other than "Pubblico" or "Privato" leaves QueryString as it was.
        If value = "Pubblico" Then
            QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico)"
        ElseIf value = "Privato" Then
            QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico) AND ([Eventi].[Stanza]=@Stanza)"
        End If


        Dim CmdGenerico As IDbCommand = New SqlClient.SqlCommand()
        CmdGenerico.CommandText = QueryString
        CmdGenerico.Connection = ConnEventi

        'Parametro 1
        Dim paramEventoPubblico As IDataParameter = New SqlClient.SqlParameter()
        paramEventoPubblico.ParameterName = "@EventoPubblico"
        paramEventoPubblico.Value = value
        paramEventoPubblico.DbType = DbType.String
        CmdGenerico.Parameters.Add(paramEventoPubblico)

        'Parametro 2
        Dim paramStanza As IDataParameter = New SqlClient.SqlParameter()
        paramStanza.ParameterName = "@Stanza"
        ' A missing session value becomes "", so the private query then matches rooms with an
        ' empty name. The public query does not use @Stanza.
        paramStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        paramStanza.DbType = DbType.String
        CmdGenerico.Parameters.Add(paramStanza)

        ConnEventi.Open()

        Dim DtrDbGenerico As IDataReader = CmdGenerico.ExecuteReader(CommandBehavior.CloseConnection)

        'Il Ciclo Popola la casella
        Try
            While DtrDbGenerico.Read()

                Me.holidays(objLorleNoClassLibrary.RenderDay(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderMonth(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderYear(DtrDbGenerico("DataEvento"))) = DtrDbGenerico("DescrizioneEvento")


                Me.EventsType(objLorleNoClassLibrary.RenderDay(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderMonth(DtrDbGenerico("DataEvento")), objLorleNoClassLibrary.RenderYear(DtrDbGenerico("DataEvento"))) = DtrDbGenerico("EventoPubblico")

            End While
        Catch Eccezione As Exception

            Dim ObjEccezione As New HandlingError

            ObjEccezione.ErrorToHandle(Eccezione)

        Finally
            ConnEventi.Close()
        End Try

    End Sub

    Protected Sub Calendar1_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs)

        Dim day As CalendarDay = e.Day
        Dim cell As TableCell = e.Cell

        ' Clearing the cell and leaving early stops events from spilling into the days shown
        ' from the next or previous month.
        If day.IsOtherMonth Then
            cell.Controls.Clear()
            Exit Sub
        End If

        Dim stringholiday As String
        Dim stringEventType As String

        Try
            stringholiday = Me.holidays(day.Date.Day, day.Date.Month, day.Date.Year)
            stringEventType = Me.EventsType(day.Date.Day, day.Date.Month, day.Date.Year)

            If stringholiday <> "" Then 'string ha un valore

                ' The description is placed inside a single-quoted JavaScript string, inside a
                ' double-quoted onmouseover attribute. TooltipText escapes it for both layers.
                cell.Controls.Add(New LiteralControl("<a href=" & Chr(34) & "javascript:void(0);" & Chr(34) & " onmouseover=" & Chr(34) & "Tip('" & TooltipText(stringholiday) & "', BALLOON, true, ABOVE, true, OFFSETX, 0, BALLOONIMGPATH, '" & ConfigurationSettings.AppSettings.Item("strPathHome") & "APP__Code/js/tip_balloon/')" & Chr(34) & ">&nbsp;</>"))

                ' Any other type value still gets the tooltip link but keeps the default
                ' background.
                If stringEventType = "Pubblico" Then

                    cell.BackColor = System.Drawing.Color.Green

                ElseIf stringEventType = "Privato" Then

                    cell.BackColor = System.Drawing.Color.Red


                End If


            End If

        Catch ex As Exception
            ' The error text is written straight into the response, ahead of the rendered
            ' page.
            Response.Write(ex.ToString)
        End Try

    End Sub

    Private Function TooltipText(ByVal text As String) As String
        ' The steps run in a set order: first decode the description, which CreateEvents stores
        ' HtmlEncoded, then HTML-encode for the tip body, then escape for the JS string, then
        ' encode for the attribute. Example: "A &amp; B" is decoded to "A & B", becomes "A &amp; B",
        ' then "A &amp;amp; B". The browser decodes the attribute back to "A &amp; B", and Tip
        ' shows "A & B".
        Dim s As String = System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.HtmlDecode(text))
        ' The backslash is replaced first, so the backslashes added for quotes and line breaks
        ' are not doubled. A JS string literal cannot span lines, so CR and LF become \r and
        ' \n.
        s = s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        Return System.Web.HttpUtility.HtmlAttributeEncode(s)
    End Function

    Private Sub LinkButtonGenereEvento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonGenereEvento.Click

        ' Load filled the arrays with the kind shown so far: empty them for the other kind.
        Array.Clear(Me.holidays, 0, Me.holidays.Length)
        Array.Clear(Me.EventsType, 0, Me.EventsType.Length)

        ' The button text is the only record of the current mode. It always offers the
        ' opposite of what is being shown.
        If Me.LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici" Then

            Me.LinkButtonGenereEvento.Text = "Visualizza gli Eventi Privati"

            'Popola il Calendario Eventi Pubblici
            PopulateCalendarioEventi(value:="Pubblico")

            ' Saved so SelectedDayFixed reloads the same kind of event when the month changes.
            ViewState("EventidelMese") = "Pubblico"
        Else


            Me.LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici"

            'Popola il Calendario eventi Privati
            PopulateCalendarioEventi(value:="Privato")

            ViewState("EventidelMese") = "Privato"

        End If


    End Sub

    Private Sub LinkButtonSwitch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonSwitch.Click

        ' Hides the day listing and this button together. SelectionChanged shows both again
        ' when a day with events is picked.
        Me.DataGridEvento.Visible = False
        Me.DataGridEvento.Dispose()
        Me.LinkButtonSwitch.Visible = False
        Me.LinkButtonSwitch.Dispose()

    End Sub

    Private Sub CalendarioEventoSpeciale_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalendarioEventoSpeciale.SelectionChanged

        Dim ConnEventi As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings.Item("strConnessione"))
        ' Lists the events on the selected day, public or private of the current room, whatever
        ' the calendar is showing. Equality matches only rows whose DataEvento has no time part.
        Dim SelectString As String = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[DataEvento] = @DataEvento) AND (([Eventi].[EventoPubblico] = 'Pubblico') OR ([Eventi].[Stanza] = @Stanza))"

        Dim CmdGenerico As IDbCommand = New SqlClient.SqlCommand()
        CmdGenerico.CommandText = SelectString
        CmdGenerico.Connection = ConnEventi

        'Parametro 1       
        Dim paramDataEvento As IDataParameter = New SqlClient.SqlParameter()
        paramDataEvento.ParameterName = "@DataEvento"
        paramDataEvento.Value = Me.CalendarioEventoSpeciale.SelectedDate.ToShortDateString
        paramDataEvento.DbType = DbType.DateTime
        CmdGenerico.Parameters.Add(paramDataEvento)

        'Parametro 2
        Dim paramStanza As IDataParameter = New SqlClient.SqlParameter()
        paramStanza.ParameterName = "@Stanza"
        paramStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        paramStanza.DbType = DbType.String
        CmdGenerico.Parameters.Add(paramStanza)

        'Crea l'Adapter
        Dim DtaGenerico As IDbDataAdapter = New SqlClient.SqlDataAdapter()
        DtaGenerico.SelectCommand = CmdGenerico


        Dim DtsGenerico As DataSet = New DataSet

        DtaGenerico.Fill(DtsGenerico)

        'Se non ci sono eventi nascondi Datagrid altrimenti lo visualizza 
        If DtsGenerico.Tables(0).Rows.Count = 0 Then
            Me.DataGridEvento.Visible = False
        Else

            Me.DataGridEvento.Visible = True
            Me.DataGridEvento.DataSource = DtsGenerico
            Me.DataGridEvento.DataBind()
            Me.LinkButtonSwitch.Visible = True
        End If


    End Sub

End Class

'Gestisci Eccezione
Public Class HandlingError
    ''' <summary>
    ''' Writes an overlay positioned over the page with a very high z-index and then clears the
    ''' server error, so the request carries on. The return value is never set.
    ''' </summary>
    Function ErrorToHandle(ByVal ObjError As System.Exception) As String
        ' Response.Redirect and Response.End end the request with this exception: not an error.
        If TypeOf ObjError Is System.Threading.ThreadAbortException Then Return Nothing
        Dim sb As New System.Text.StringBuilder

        sb.Append("<p style=" & Chr(34) & "Z-INDEX: 100000000; LEFT: 25%; POSITION: absolute; TOP: 20%; font:0.9em/145% 'Trebuchet MS',helvetica,arial,verdana;color: #;" & Chr(34) & " ><b>" & "Si è verificato un Errore" & "<b/></p>")

        ' Add the main table that will hold the headings and content values
        sb.Append(" <TABLE style=" & Chr(34) & "Z-INDEX: 100000000; width:60%; LEFT: 25%; POSITION: absolute; TOP: 25%; border-collapse:collapse;background:#EFF4FB repeat-x;border-left:1px solid #686868; border-right:3px;solid #686868;border-bottom:3px; solid #686868;font:0.8em/145% 'Trebuchet MS',helvetica,arial,verdana;color: #333;" & Chr(34) & " >")

        sb.Append("<TR>")

        ' Display the exception type
        sb.Append("<TD ><b>Tipo Eccezione</b> </TD><TD>" & ObjError.GetType.ToString() & "</TD>")
        sb.Append("</TR>")
        sb.Append("<TR>")

        ' Add the exception source
        sb.Append("<TD nowrap=nowrap><b>" & "Namespace Eccezione" & "</b>  </TD><TD>" & ObjError.Source.ToString & "</TD>")
        sb.Append("</TR>")

        ' Add the short message
        sb.Append("</TR>")
        sb.Append("<TD nowrap=nowrap><b>" & "Messaggio sintetico" & "</b>  </TD><TD>" & ObjError.Message.ToString & "</TD>")
        sb.Append("</TR>")
        sb.Append("<TR>")

        ' Add the long message
        sb.Append("<TD nowrap=nowrap><b>" & "Messaggio dettagliato" & "</b>  </TD><TD align=wrap>" & ObjError.GetBaseException.ToString & "</TD>")
        sb.Append("</TR>")
        sb.Append("</TABLE>")

        ' Write the contents of the StringBuilder to the response
        System.Web.HttpContext.Current.Response.Write(sb.ToString())
        ' Clear the error from the Server
        System.Web.HttpContext.Current.ClearError()
    End Function
End Class
