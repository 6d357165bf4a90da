Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationSettings


''' <summary>
''' Lists public, active news in pages of five and shows a chosen item in a second list. The page
''' number comes from the Page query string value, so each navigation button redirects to a new URL
''' rather than changing state in place.
''' </summary>
Public Class PubblicNewsToShow
Inherits System.Web.UI.Page
#Region "Dichiarazioni"
    ''' <summary>
    ''' doPaging rebuilds this on every request that shows the list. The navigation handlers read
    ''' its CurrentPageIndex, so Page_Load must fill it before they run.
    ''' </summary>
    Private pagedData As New PagedDataSource
#End Region
Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton
Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton5 As System.Web.UI.WebControls.LinkButton
Protected WithEvents Linkbutton6 As System.Web.UI.WebControls.LinkButton
Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
Protected WithEvents Image1 As System.Web.UI.WebControls.Image
Protected WithEvents Label1 As System.Web.UI.WebControls.Label
Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
Protected WithEvents LblCountNews As System.Web.UI.WebControls.Label

#Region " Codice generato da Progettazione Web Form "

    'chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'NOTA: il passaggio successivo è richiesto da Progettazione Web Form.
    'Può essere modificata tramite Progettazione Web Form.  
    'Non modificarla nell'editor del codice.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Inizio della generazione di codice richiesta da Progettazione Web Form
        InitializeComponent()
        'Fine della generazione di codice richiesta da Progettazione Web Form
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On the first request the count query decides whether there is anything to page. With
        ' zero rows doPaging is never reached, and the page only alerts and leaves.
        If Page.IsPostBack = False Then
            MagicAjax.AjaxCallHelper.SetAjaxCallTimerInterval(60000)
            Call CountNews()
        End If

        ' Postbacks rebind the list first. Click handlers run after Load, so by then pagedData
        ' already holds the page index read from the query string.
        If Page.IsPostBack = True Then
            Call doPaging()
        End If

    End Sub

#Region "Function to Counting Number of news"

    'Funzione per contare quante news ci sono:
    Public Sub CountNews()
        ' Fill opens this connection when it is closed and closes it again afterwards. No explicit
        ' Open or Close is needed here.
        Dim cn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "SELECT [News].[IDNews] FROM [News] WHERE " & _
                            "(([News].[AreaPubblica] = 1) AND ([News].[Attiva] = 1))" & _
                            " ORDER BY [News].[IDNews] ASC"

        Dim da As IDbDataAdapter
        Dim ds As DataSet
        Dim cmd As IDbCommand = New SqlCommand

        cmd.CommandText = strSql
        cmd.Connection = cn
        da = New SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet

        da.Fill(ds)

        ' Only the row count matters here. The IDNews values read by the query are not used
        ' further.
        If ds.Tables(0).Rows.Count = 0 Then

            ' top.location replaces the outermost window, so the move to PubblicNews.aspx works
            ' even when this page sits inside a frame.
            Page.RegisterStartupScript("codice", "<script>alert('Non sono presenti News\n" & _
                            "Torna più tardi');top.location.href = ""PubblicNews.aspx""" & _
                            ";</script>")

            'Non stanza settata
        Else
            'ci stanze settate
            Call doPaging()

            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True

        End If

    End Sub

#End Region

#Region "Function to the Paging"

    ' Function to gettin the Data
    Public Function getTheData() As DataTable
        Dim cn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        'Vengono filtrate le News pubbliche e attive
        Try
            ' The DESC order puts the highest IDNews values first, so page 0 holds the five
            ' highest IDs.
            Dim strSql As String = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo], " & _
                                "[News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento]," & _
                                " [News].[LinkImmagine], [News].[Stanza] FROM [News] WHERE " & _
                                "(([News].[AreaPubblica] = 1) AND ([News].[Attiva] = 1))" & _
                                " ORDER BY [News].[IDNews] DESC"

            Dim da As IDbDataAdapter
            Dim ds As DataSet
            Dim cmd As IDbCommand = New SqlCommand

            cmd.CommandText = strSql
            cmd.Connection = cn
            da = New SqlDataAdapter
            da.SelectCommand = cmd
            ds = New DataSet

            da.Fill(ds)

            Me.ViewState("CountItems") = ds.Tables(0).Rows.Count.ToString

            ' The label text follows the count. Zero gives the empty message, one gives the
            ' singular message, and any other count such as 7 gives "Sono presenti 7 News".
            If ds.Tables(0).Rows.Count = 0 Then
                LblCountNews.Text = "Non sono presenti News"
            Else
                If ds.Tables(0).Rows.Count = 1 Then
                    LblCountNews.Text = "E' presente una sola News"
                Else
                    LblCountNews.Text = "Sono presenti " & ds.Tables(0).Rows.Count.ToString & " News"
                End If
            End If

            ' Copy detaches the table from the local DataSet. doPaging binds through its
            ' DefaultView.
            Return ds.Tables(0).Copy()

        Catch ex As Exception

            ' Errors from the query or the label update go to HandlingError, and the Finally still
            ' closes the connection.
            Dim objError As New HandlingError

            objError.ErrorToHandle(ex)

        Finally

            cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Worked example: with 12 matching rows and PageSize 5, PageCount is 3, so LastPage is stored
    ''' as 2. A request with ?Page=2 shows rows 11 and 12, and IsLastPage is true there.
    ''' </summary>
    Public Sub doPaging()

        'Useful to data bind the data'
        pagedData.DataSource = getTheData().DefaultView
        'Enabling The paged data
        pagedData.AllowPaging = True
        'Pagedata size
        pagedData.PageSize = 5

        'RetriveIng the Query String Page And check the exactly object current.
        Try

            ' A missing Page value makes Parse throw on Nothing, and a non-numeric value throws a
            ' format error. Both land in the Catch.
            pagedData.CurrentPageIndex = Int32.Parse(Request.QueryString("Page"))

        Catch ex As Exception
            ' Assigning Nothing to an Integer gives 0, so those cases show the first page.
            pagedData.CurrentPageIndex = Nothing

        End Try

        'Enabling Or disabling the buttons according to the page you are in
        btnPrev.Visible = Not (pagedData.IsFirstPage)
        btnNext.Visible = Not (pagedData.IsLastPage)
        ' Do the calculation of the last page
        ViewState("LastPage") = pagedData.PageCount - 1

        Try

            ' The DataList receives only the rows of the current page, not the whole table.
            DataList1.DataSource = pagedData
            DataList1.DataBind()
            DataList1.Visible = True
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True

        Catch err As IndexOutOfRangeException

        End Try

    End Sub

#End Region

#Region "Command Next Prev First Last e Link Pages"

    ' Prev button event
    Public Sub Prev_Click(ByVal obj As Object, ByVal e As System.EventArgs)
        ' The index is the one doPaging read from the query string during this postback's Load. On
        ' page 0 nothing happens.
        If pagedData.CurrentPageIndex > 0 Then
            Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex - 1))
        Else

        End If

    End Sub
    ' Next button event
    Public Sub Next_Click(ByVal obj As Object, ByVal e As System.EventArgs)

        ' Compares against the LastPage value doPaging saved in ViewState. From index 1 with
        ' LastPage 2 it redirects to ?Page=2; at index 2 it stays put.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
            Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex + 1))
        Else

        End If

    End Sub

    ' First button event
    Public Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The redirect makes a fresh GET request. There Page_Load runs CountNews and then doPaging
        ' with the new index taken from the query string.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=0")
    End Sub

    ' Last button event
    Public Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' doPaging set LastPage during this postback's Load, so it reflects the current number of
        ' matching rows.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & ViewState("LastPage"))

    End Sub

#End Region

#Region "Command Press Button To Show News"

    ''' <summary>
    ''' The command argument carries the IDNews of the clicked item. CDec converts it and it is sent
    ''' as a Decimal parameter, so a non-numeric argument throws before the query runs.
    ''' </summary>
    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

        Dim cn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "SELECT [News].[IDNews], [News].[Autore], [News].[Titolo]," & _
                            " [News].[SottoTitolo], [News].[Notizia], [News].[DataInserimento]," & _
                            " [News].[LinkImmagine] FROM [News]" & _
                            " WHERE (([News].[IDNews] = @IDNews) AND ([News].[Attiva] = 1))" & _
                            " ORDER BY [News].[IDNews] ASC"

        Dim da As IDbDataAdapter
        Dim ds As DataSet
        Dim cmd As IDbCommand = New SqlCommand
        Dim ParamID As IDataParameter

        cmd.CommandText = strSql
        cmd.Connection = cn
        ParamID = New SqlParameter
        ParamID.ParameterName = "@IDNews"
        ParamID.Value = CDec(e.CommandArgument)
        ParamID.DbType = DbType.Decimal

        cmd.Parameters.Add(ParamID)

        da = New SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        ' Fill runs before the Try. A failure in this query therefore does not pass through
        ' HandlingError.
        da.Fill(ds)

        Try

            ' Binding the DataSet binds its first table, which holds the active rows with this
            ' IDNews.
            DataList2.DataSource = ds
            DataList2.DataBind()
            DataList2.Visible = True

            ' With no matching row, Rows(0) throws. The error then goes to HandlingError after the
            ' list has already been bound and shown empty.
            Me.ViewState("Imagelink") = ds.Tables(0).Rows(0).Item("LinkImmagine").ToString

        Catch ex As Exception
            Dim objError As New HandlingError

            objError.ErrorToHandle(ex)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Hides the detail list only. The paged list and its buttons are left as they are.
    ''' </summary>
    Public Sub CommandBtn_Close(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

        DataList2.Visible = False
        DataList2.Dispose()

    End Sub

#End Region

End Class
