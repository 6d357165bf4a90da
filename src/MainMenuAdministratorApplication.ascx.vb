Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class MainMenuAdministratorApplication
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

    'VERSIONE AJAX DEL CALENDARIO
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents Ajaxpanel2 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents Legenda As System.Web.UI.WebControls.Image
    Protected WithEvents Hyperlink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Hyperlink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Image2 As System.Web.UI.WebControls.Image

    'NOTA: il segnaposto di progettazione Web Form richiesto dalla chiamata
    'All'interno dell'area del codice modificabile utilizzando l'editor del codice.
    Private designerPlaceholderDeclaration As System.Object

    '<summary> 
    '    Metodo necessario per il supporto di Progettazione. Non modificare 
    '    il contenuto del metodo con l'editor del codice.
    '</summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form.
        'Non modificare utilizzando l'editor del codice.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' VB array bounds are inclusive, so each index runs 0..31 by 0..12 by 0..9999, taking day,
    ''' month and year as they are. That is 32 * 13 * 10000 = 4,160,000 slots per array, allocated
    ''' with every instance of the control.
    ''' </summary>
    Dim holidays(31, 12, 9999) As String
    Dim EventsType(31, 12, 9999) As String
    Dim QueryString As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The class comes from Stili.css and makes the month name in the title upper case.
        CalendarioEventoSpeciale.TitleStyle.CssClass = "CapitalizeCalendar" 'stile css contenuto in Stili.css
        'nome del mese maiuscolo
        'personalizza il calendario

        'Gestione del caricamento del calendario
        'nella prima pagina viene mostrat
        'il calendario delle Campagne Pubbliche
        ' Every request fills the arrays, postbacks too, with the set shown: public until the
        ' button below switches it.
        PopulateCalendarioEventi(IIf(Me.ViewState("EventidelMese") = "", "Pubblico", Me.ViewState("EventidelMese")))
        'qui termina il codice della prima pagina
    End Sub
   
    'funzione di gestione dell'Evento che rivisualizza
    'gli eventi relativi al mese cui si è cambiato
    'esempio: si cambia da Gennaio a Marzo
    'attiva l'evento e ricarica nel Day Render Event gli
    'eventi di quel mese
    Public Sub SelectedDayFixed(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs)
        ' A missing ViewState entry compares equal to "", so before the button is used this falls
        ' back to public events, as on the first load.
        If (Me.ViewState("EventidelMese") = "") Then ViewState("EventidelMese") = "Pubblico"
        Dim objLorleNoClassLibrary As New LorleNo.LorleNoNamespace.LorleNoClassLibrary
        Dim objRiferimento As IDbConnection
        objRiferimento = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand
        QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico)"
        myCommand = New SqlClient.SqlCommand
        myCommand.CommandText = QueryString
        myCommand.Connection = objRiferimento
        Dim objParam As IDataParameter
        objParam = New SqlClient.SqlParameter
        objParam.ParameterName = "@EventoPubblico"
        objParam.Value = Me.ViewState("EventidelMese")
        objParam.DbType = DbType.String
        myCommand.Parameters.Add(objParam)
        objRiferimento.Open()
        Dim objDR As IDataReader
        objDR = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While objDR.Read
                ' Each date holds a single slot, so when several events fall on the same day, the
                ' last row read wins.
                holidays(objLorleNoClassLibrary.RenderDay((objDR("DataEvento"))), objLorleNoClassLibrary.RenderMonth((objDR("DataEvento"))), objLorleNoClassLibrary.RenderYear((objDR("DataEvento")))) = objDR("DescrizioneEvento")
                EventsType(objLorleNoClassLibrary.RenderDay((objDR("DataEvento"))), objLorleNoClassLibrary.RenderMonth((objDR("DataEvento"))), objLorleNoClassLibrary.RenderYear((objDR("DataEvento")))) = objDR("EventoPubblico")
            End While
        Catch ex As Exception
            Dim obj As New HandlingError
            obj.ErrorToHandle(ex)
        Finally
            objRiferimento.Close()
        End Try

    End Sub
    Private Sub PopulateCalendarioEventi(ByVal value As String)
        Dim objLorleNoClassLibrary As New LorleNo.LorleNoNamespace.LorleNoClassLibrary
        Dim objRiferimento As IDbConnection
        objRiferimento = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand
        QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico)"
        myCommand = New SqlClient.SqlCommand
        myCommand.CommandText = QueryString
        myCommand.Connection = objRiferimento
        Dim objParam As IDataParameter
        objParam = New SqlClient.SqlParameter
        objParam.ParameterName = "@EventoPubblico"
        objParam.Value = value
        objParam.DbType = DbType.String
        myCommand.Parameters.Add(objParam)
        objRiferimento.Open()
        Dim objDR As IDataReader
        objDR = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While objDR.Read
                holidays(objLorleNoClassLibrary.RenderDay((objDR("DataEvento"))), objLorleNoClassLibrary.RenderMonth((objDR("DataEvento"))), objLorleNoClassLibrary.RenderYear((objDR("DataEvento")))) = objDR("DescrizioneEvento")
                EventsType(objLorleNoClassLibrary.RenderDay((objDR("DataEvento"))), objLorleNoClassLibrary.RenderMonth((objDR("DataEvento"))), objLorleNoClassLibrary.RenderYear((objDR("DataEvento")))) = objDR("EventoPubblico")
            End While
        Catch ex As Exception
            Dim obj As New HandlingError
            obj.ErrorToHandle(ex)
        Finally
            objRiferimento.Close()
        End Try
    End Sub

    'in questa parte viene costruita la tavola del calendario
    Protected Sub Calendar1_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs)
        Dim ss As CalendarDay = e.Day
        Dim cl As TableCell = e.Cell
        ' Cells of the neighbouring months are left empty, so only the current month shows days
        ' and events.
        If ss.IsOtherMonth Then
            cl.Controls.Clear()
            Exit Sub
        End If

        Dim sdesc, sType As String
        Try
            sdesc = holidays(ss.Date.Day, ss.Date.Month, ss.Date.Year)
            sType = EventsType(ss.Date.Day, ss.Date.Month, ss.Date.Year)
            ' A day with an empty description gets neither a tooltip link nor a colour.
            If sdesc <> "" Then
                cl.Controls.Add(New LiteralControl("<a href=" & ChrW(34) & "javascript:void(0);" & ChrW(34) & " onmouseover=" & ChrW(34) & "Tip('" & TestoPerTooltip(sdesc) & "', BALLOON, true, ABOVE, true, OFFSETX, 0, BALLOONIMGPATH, '" & System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "APP__Code/js/tip_balloon/')" & ChrW(34) & ">&nbsp;</>"))
                ' A type other than "Pubblico" or "Privato" still gets the tooltip link but no
                ' colour.
                If sType = "Pubblico" Then
                    CType(cl, System.Web.UI.WebControls.WebControl).BackColor = System.Drawing.Color.Green
                ElseIf sType = "Privato" Then
                    CType(cl, System.Web.UI.WebControls.WebControl).BackColor = System.Drawing.Color.Red
                End If

            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub
   
    'prepara la descrizione come testo del tooltip, come stringa javascript
    'e come valore di attributo html
    Private Function TestoPerTooltip(ByVal testo As String) As String
        ' CreateEvents stores the description HtmlEncoded, so it is decoded once here.
        Dim s As String = Server.HtmlEncode(Server.HtmlDecode(testo))
        ' The first encoding makes Tip show the description as literal text. Backslash is escaped
        ' first so the escapes added after it are not doubled. The quote becomes \x27 because the
        ' string is single-quoted.
        s = s.Replace("\", "\\").Replace("'", "\x27").Replace(vbCr, "\r").Replace(vbLf, "\n")
        ' U+2028 and U+2029 are line terminators in JavaScript and would end the string literal.
        s = s.Replace(ChrW(&H2028), "\u2028").Replace(ChrW(&H2029), "\u2029")
        ' The final encoding is for the double-quoted onmouseover attribute, and the browser
        ' undoes it before the script runs. Example: "<b>" becomes "&lt;b&gt;", then
        ' "&amp;lt;b&amp;gt;" in the page, so Tip receives "&lt;b&gt;" and displays "<b>".
        Return Server.HtmlEncode(s)
    End Function

    Private Sub LinkButtonGenereEvento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonGenereEvento.Click
        ' The button text records which set is shown, because it always names the other set.
        ' Clicking it loads the set it named, in place of the one Page_Load loaded, and then
        ' flips the text.
        Array.Clear(holidays, 0, holidays.Length)
        Array.Clear(EventsType, 0, EventsType.Length)
        If LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici" Then
            LinkButtonGenereEvento.Text = "Visualizza gli Eventi Privati"
            'pubblica i dati 
            PopulateCalendarioEventi("Pubblico")
            'memorizzo i valori di tutto il mese in modo tale da renderli persistenti
            ViewState("EventidelMese") = "Pubblico"
        Else
            LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici"
            'pubblica i dati 
            PopulateCalendarioEventi("Privato")
            'memorizzo i valori di tutto il mese in modo tale da renderli persistenti
            ViewState("EventidelMese") = "Privato"
        End If
    End Sub

   
    Private Sub LinkButtonSwitch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonSwitch.Click
        DataGridEvento.Visible = False
        DataGridEvento.Dispose()
        LinkButtonSwitch.Visible = False
        LinkButtonSwitch.Dispose()
    End Sub

    Private Sub CalendarioEventoSpeciale_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalendarioEventoSpeciale.SelectionChanged
        'implementazione dell'elenco dettagliato degli eventi che si verificano
        'in un mese
        'in base alla seggestione in esso contenuta
        Dim objRiferimento As IDbConnection
        objRiferimento = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand
        ' ToShortDateString drops the time, so only rows whose DataEvento equals the selected day
        ' at midnight match.
        Dim mySelectQuery As String = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[DataEvento] = @DataEvento)"
        myCommand = New SqlClient.SqlCommand
        myCommand.CommandText = mySelectQuery
        myCommand.Connection = objRiferimento

        Dim objParameter As IDataParameter
        objParameter = New SqlClient.SqlParameter
        objParameter.ParameterName = "@DataEvento"
        objParameter.Value = CalendarioEventoSpeciale.SelectedDate.ToShortDateString
        objParameter.DbType = DbType.DateTime
        myCommand.Parameters.Add(objParameter)
        'dichiaro un adattatore sql
        Dim myDataAdapter As IDbDataAdapter
        myDataAdapter = New SqlClient.SqlDataAdapter()
        'popolo la proprietà SelectCommand dell'adattatore
        myDataAdapter.SelectCommand = myCommand

        'inizializzo un DataSet vuoto che verrà usato dall'adattatore
        'per popolare di dati il DataSet
        Dim dsAct As New DataSet()
        myDataAdapter.Fill(dsAct)
        'verifica il riempimento del dataset con i dati

        If dsAct.Tables(0).Rows.Count = 0 Then
            DataGridEvento.Visible = False
        Else
            DataGridEvento.Visible = True
            'definisco la sorgente dati del Controllo
            DataGridEvento.DataSource = dsAct
            DataGridEvento.DataBind()
            ' This button hides the grid again when clicked.
            LinkButtonSwitch.Visible = True
        End If
    End Sub
    Dim value As String

   
End Class
