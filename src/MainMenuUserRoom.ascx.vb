Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Public Class MainMenuUserRoom
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Per-date event descriptions, indexed directly by day, month and year as (day, month, year),
    ''' so index 0 of each dimension is never written. A fresh control instance is made for each
    ''' request, so this is rebuilt before each render.
    ''' </summary>
    Dim holidays(31, 12, 9999) As String
    ''' <summary>
    ''' Holds the EventoPubblico value of the row stored at the same (day, month, year) slot of
    ''' holidays; DayRender reads both arrays with the same indices to choose the cell colour.
    ''' </summary>
    Dim EventsType(31, 12, 9999) As String

    ''' <summary>
    ''' Shared by SelectedDayFixed and PopulateCalendarioEventi, each of which overwrites it before
    ''' building its command.
    ''' </summary>
    Dim QueryString As String
    Dim value As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Runs before the postback event handlers, so the arrays are already filled in the mode saved
    ''' in ViewState before a click on LinkButtonGenereEvento reloads them in the other mode.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CalendarioEventoSpeciale.TitleStyle.CssClass = "CapitalizeCalendar"
        ' Permissions are read only on the first request; the Visible values it sets are carried
        ' across postbacks by ViewState.
        If Not Page.IsPostBack Then
            PopulateCalendarioEventi("Pubblico")
            CheckRightUser(System.Web.HttpContext.Current.User.Identity.Name)
        Else
            ' When EventidelMese was never set, the Nothing value does not equal "Privato", so the
            ' public events are loaded.
            PopulateCalendarioEventi(IIf(Me.ViewState("EventidelMese") = "Privato", "Privato", "Pubblico"))
        End If
    End Sub
    ''' <summary>
    ''' Reads the three insert flags of the logged-in user for the room named in the session. Each
    ''' true flag shows its hyperlink and MiniAlert, and each false flag hides only its hyperlink,
    ''' so MiniAlert is never hidden here. With no matching row, every control keeps its markup
    ''' setting. With several rows, the last row decides each link.
    ''' </summary>
    Private Sub CheckRightUser(ByVal Username As String)
        Dim con As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim nomeStanzaParam, criteriaParamUsername As IDataParameter
        Dim strSQL As String = "SELECT [UtentiStanze].[AbilitatoInserimentoEventi], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"
        Dim cmd As IDbCommand
        Dim rdr As IDataReader

        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = con

        criteriaParamUsername = New SqlParameter
        criteriaParamUsername.ParameterName = "@UsernameUtente"
        criteriaParamUsername.Value = Username
        criteriaParamUsername.DbType = DbType.String
        cmd.Parameters.Add(criteriaParamUsername)


        nomeStanzaParam = New SqlParameter
        nomeStanzaParam.ParameterName = "@Stanza"
        ' Convert.ToString turns a missing session item into an empty string, so the query then
        ' matches only rows whose Stanza is empty.
        nomeStanzaParam.Value = Convert.ToString(Session.Item("NomeStanzaUserRoom"))
        nomeStanzaParam.DbType = DbType.String
        cmd.Parameters.Add(nomeStanzaParam)
        con.Open()

        ' CloseConnection ties the connection's life to the reader. Open and ExecuteReader run
        ' before the Try, so only errors raised while reading rows reach HandlingError.
        rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While rdr.Read()
                If rdr("AbilitatoInserimentoEventi") = True Then
                    Me.MiniAlert.Visible = True
                    Me.Hyperlink2.Visible = True
                Else
                    Me.Hyperlink2.Visible = False
                End If

                If rdr("AbilitatoInserimentoNews") = True Then
                    Me.MiniAlert.Visible = True
                    Me.Hyperlink3.Visible = True
                Else
                    Me.Hyperlink3.Visible = False
                End If
                If rdr("AbilitatoInserimentoDocumenti") = True Then
                    Me.MiniAlert.Visible = True
                    Me.Hyperlink4.Visible = True
                Else
                    Me.Hyperlink4.Visible = False
                End If
            End While
        Catch ex As Exception
            ' Mostro il blocco dell'errore se si verifica un'eccezione
            Dim myHand As HandlingError
            myHand = New HandlingError
            myHand.ErrorToHandle(ex)
        Finally
            ' In stile C# eseguo il Close/Dispose della connessione su Finally 

            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the arrays in the mode kept in ViewState without clearing them first, so the new
    ''' rows overwrite matching dates and other entries remain. The MonthChangedEventArgs argument
    ''' is not read.
    ''' </summary>
    Public Sub SelectedDayFixed(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs)
        ' An unset ViewState entry compares equal to "" in VB, so the first call defaults the mode
        ' to public.
        If Me.ViewState("EventidelMese") = "" Then
            Me.ViewState("EventidelMese") = "Pubblico"
        End If
        Dim objLorleNoClassLibrary As New LorleNo.LorleNoNamespace.LorleNoClassLibrary
        Dim con As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim criteriaParam1 As IDataParameter
        ' In public mode this returns every public event. In private mode it returns private
        ' events of the session's room only, because the OR still requires Stanza to match.
        QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico) AND (([Eventi].[EventoPubblico] = 'Pubblico') OR ([Eventi].[Stanza] = @Stanza))"
        Dim cmd As IDbCommand
        Dim rdr As IDataReader
        cmd = New SqlCommand
        cmd.CommandText = QueryString
        cmd.Connection = con
        criteriaParam1 = New SqlParameter
        criteriaParam1.ParameterName = "@EventoPubblico"
        criteriaParam1.Value = Me.ViewState("EventidelMese")
        criteriaParam1.DbType = DbType.String
        cmd.Parameters.Add(criteriaParam1)
        Dim stanzaParam As IDataParameter = New SqlParameter
        stanzaParam.ParameterName = "@Stanza"
        stanzaParam.Value = Convert.ToString(Session.Item("NomeStanzaUserRoom"))
        stanzaParam.DbType = DbType.String
        cmd.Parameters.Add(stanzaParam)
        con.Open()
        rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While rdr.Read()
                ' When two rows share a date, the row read last wins in both arrays. For example,
                ' a row dated day 14 of month 2 is written to holidays(14, 2, year).
                holidays(objLorleNoClassLibrary.RenderDay(rdr("DataEvento")), objLorleNoClassLibrary.RenderMonth(rdr("DataEvento")), objLorleNoClassLibrary.RenderYear(rdr("DataEvento"))) = rdr("DescrizioneEvento")
                EventsType(objLorleNoClassLibrary.RenderDay(rdr("DataEvento")), objLorleNoClassLibrary.RenderMonth(rdr("DataEvento")), objLorleNoClassLibrary.RenderYear(rdr("DataEvento"))) = rdr("EventoPubblico")
            End While
        Catch ex As Exception
            ' Mostro il blocco dell'errore se si verifica un'eccezione
            Dim myHand As HandlingError
            myHand = New HandlingError
            myHand.ErrorToHandle(ex)
        Finally
            ' In stile C# eseguo il Close/Dispose della connessione su Finally 
            con.Close()
        End Try
    End Sub
    Private Sub PopulateCalendarioEventi(ByVal value As String)
        Dim objLorleNoClassLibrary As New LorleNo.LorleNoNamespace.LorleNoClassLibrary
        Dim con As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim criteriaParam1 As IDataParameter
        Dim stanzaParam As IDataParameter
        ' For any value other than the two literals, QueryString keeps whatever text this instance
        ' set last.
        If value = "Pubblico" Then
            QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico)"
        ElseIf value = "Privato" Then
            QueryString = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[EventoPubblico] = @EventoPubblico) AND ([Eventi].[Stanza] = @Stanza)"
        End If

        Dim cmd As IDbCommand
        Dim rdr As IDataReader
        cmd = New SqlCommand
        cmd.CommandText = QueryString
        cmd.Connection = con
        criteriaParam1 = New SqlParameter
        criteriaParam1.ParameterName = "@EventoPubblico"
        criteriaParam1.Value = value
        criteriaParam1.DbType = DbType.String
        cmd.Parameters.Add(criteriaParam1)
        ' Only the private query contains @Stanza, so the parameter is added only in that mode.
        If value = "Privato" Then
            stanzaParam = New SqlParameter
            stanzaParam.ParameterName = "@Stanza"
            stanzaParam.Value = Convert.ToString(Session.Item("NomeStanzaUserRoom"))
            stanzaParam.DbType = DbType.String
            cmd.Parameters.Add(stanzaParam)
        End If
        con.Open()
        ' Clearing resets every slot to Nothing, so events from the previously shown mode do not
        ' stay coloured. DayRender treats Nothing as an empty description.
        Array.Clear(holidays, 0, holidays.Length)
        Array.Clear(EventsType, 0, EventsType.Length)
        rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While rdr.Read()
                ' Same indexing as in SelectedDayFixed: the last row for a given date overwrites
                ' earlier ones.
                holidays(objLorleNoClassLibrary.RenderDay(rdr("DataEvento")), objLorleNoClassLibrary.RenderMonth(rdr("DataEvento")), objLorleNoClassLibrary.RenderYear(rdr("DataEvento"))) = rdr("DescrizioneEvento")
                EventsType(objLorleNoClassLibrary.RenderDay(rdr("DataEvento")), objLorleNoClassLibrary.RenderMonth(rdr("DataEvento")), objLorleNoClassLibrary.RenderYear(rdr("DataEvento"))) = rdr("EventoPubblico")
            End While
        Catch ex As Exception
            Dim myHand As HandlingError
            myHand = New HandlingError
            myHand.ErrorToHandle(ex)
        Finally
            con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' For each day of the shown month, it looks up the stored event. If one exists, it adds a link
    ''' that shows a balloon tip with the description, and it colours the cell by the event type.
    ''' </summary>
    Protected Sub Calendar1_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs)
        Dim d As CalendarDay = e.Day
        Dim c As TableCell = e.Cell
        ' Pulisci la cella per itemi dei mesi diversi dal mese visualizzato
        If d.IsOtherMonth = True Then
            ' Cells of adjacent months are emptied, so their day numbers and any events are not
            ' shown.
            c.Controls.Clear()
        Else
            Try
                ' per ogni giorno cerco se è un giorno dedicato ad un evento
                Dim eventDescription As String = holidays(d.Date.Day, d.Date.Month, d.Date.Year)
                ' The description is stored HtmlEncoded: decoded once, then encoded for Tip, the script string and the attribute.
                Dim tipText As String = Server.HtmlEncode(Replace(Replace(Server.HtmlEncode(Server.HtmlDecode(eventDescription)), "\", "\\"), "'", "\'"))
                ' Builds an anchor whose onmouseover calls the client-side Tip function with the
                ' encoded text. The balloon image path is strPathHome with
                ' "APP__Code/js/tip_balloon/" appended. For example, a description "a\b" is passed
                ' to Tip as "a\\b".
                Dim myArrayEventDescription As String() = New String() {"<a href=""javascript:void(0);"" onmouseover=""Tip('", tipText, "', BALLOON, true, ABOVE, true, OFFSETX, 0, BALLOONIMGPATH, '", System.Configuration.ConfigurationSettings.AppSettings("strPathHome"), "APP__Code/js/tip_balloon/')"">&nbsp;</a>"}
                Dim eventType As String = EventsType(d.Date.Day, d.Date.Month, d.Date.Year)

                ' An empty or Nothing description adds no link and leaves the cell colour
                ' unchanged.
                If eventDescription <> "" Then
                    c.Controls.Add(New LiteralControl(String.Concat(myArrayEventDescription)))
                    ' Public events are green and private ones are red. Any other stored type
                    ' still gets the link but no colour.
                    If eventType = "Pubblico" Then
                        c.BackColor = System.Drawing.Color.Green
                    ElseIf eventType = "Privato" Then
                        c.BackColor = System.Drawing.Color.Red
                    End If

                End If
            Catch ex As Exception
                ' The exception text is written into the response, and rendering goes on with the
                ' remaining days.
                Response.Write(ex.ToString())
            End Try
        End If
    End Sub

    Private Sub LinkButtonGenereEvento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonGenereEvento.Click
        ' The button text names the mode this click loads. After loading, the text is switched to
        ' name the other mode, and the chosen mode is stored in ViewState so that Page_Load
        ' reloads the same mode on the next postback.
        If LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici" Then
            LinkButtonGenereEvento.Text = "Visualizza gli Eventi Privati"
            PopulateCalendarioEventi("Pubblico")
            Me.ViewState("EventidelMese") = "Pubblico"
        Else
            LinkButtonGenereEvento.Text = "Visualizza gli Eventi Pubblici"
            PopulateCalendarioEventi("Privato")
            Me.ViewState("EventidelMese") = "Privato"
        End If
    End Sub

    ''' <summary>
    ''' Hides the day's event grid and this button itself. Both are shown again only by a selection
    ''' that finds events.
    ''' </summary>
    Private Sub LinkButtonSwitch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButtonSwitch.Click
        DataGridEvento.Visible = False
        DataGridEvento.Dispose()
        LinkButtonSwitch.Visible = False
        LinkButtonSwitch.Dispose()
    End Sub

    ''' <summary>
    ''' Loads the events on the selected date that are either public or belong to the session's
    ''' room, and binds them to DataGridEvento.
    ''' </summary>
    Private Sub CalendarioEventoSpeciale_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalendarioEventoSpeciale.SelectionChanged
        Dim con2 As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim criteriaParam2 As IDataParameter
        Dim strSQL2 As String
        strSQL2 = "SELECT [Eventi].* FROM [Eventi] WHERE ([Eventi].[DataEvento] = @DataEvento) AND (([Eventi].[EventoPubblico] = 'Pubblico') OR ([Eventi].[Stanza] = @Stanza))"
        Dim cmdSpeciale As IDbCommand
        Dim da2 As IDbDataAdapter
        Dim ds2 As DataSet
        cmdSpeciale = New SqlCommand
        cmdSpeciale.CommandText = strSQL2
        cmdSpeciale.Connection = con2
        criteriaParam2 = New SqlParameter
        criteriaParam2.ParameterName = "@DataEvento"
        ' The date is sent as the short date string of the current culture in a parameter typed as
        ' DateTime, so the database conversion decides how that string is read.
        criteriaParam2.Value = CalendarioEventoSpeciale.SelectedDate.ToShortDateString
        criteriaParam2.DbType = DbType.DateTime
        cmdSpeciale.Parameters.Add(criteriaParam2)
        Dim stanzaParam As IDataParameter = New SqlParameter
        stanzaParam.ParameterName = "@Stanza"
        stanzaParam.Value = Convert.ToString(Session.Item("NomeStanzaUserRoom"))
        stanzaParam.DbType = DbType.String
        cmdSpeciale.Parameters.Add(stanzaParam)
        da2 = New SqlDataAdapter
        da2.SelectCommand = cmdSpeciale
        ds2 = New DataSet
        da2.Fill(ds2)
        ' With no rows, the grid is hidden but LinkButtonSwitch keeps its current visibility. With
        ' rows, both the grid and the button that hides it are shown.
        If ds2.Tables(0).Rows.Count = 0 Then
            DataGridEvento.Visible = False
        Else
            DataGridEvento.Visible = True
            DataGridEvento.DataSource = ds2
            DataGridEvento.DataBind()
            LinkButtonSwitch.Visible = True
        End If
    End Sub
End Class
