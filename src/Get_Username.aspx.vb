Imports ASB
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Public Class Get_Username
	Inherits System.Web.UI.Page

	Private msTextBoxID As String
	Private msMenuDivID As String
	Private msDataType As String
	Private mnNumMenuItems As Integer
	Private mbIncludeMoreMenuItem As Boolean
	Private msMoreMenuItemLabel As String
	Private msMenuItemCSSClass As String
	Private msKeyword As String

	''' <summary>
	''' Answers one autosuggest request by writing the menu HTML straight into the response.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Put user code to initialize the page here

		Response.Cache.SetCacheability(HttpCacheability.NoCache)

		' save query parameters in more descriptive module-level variables
		msTextBoxID = HttpUtility.HtmlEncode(Request.QueryString("TextBoxID"))
		' Parameters that are missing come through as Nothing.
		msMenuDivID = Request.QueryString("MenuDivID")
		msDataType = Request.QueryString("DataType")
		' A missing count becomes 0, while text that is not a number throws FormatException.
		mnNumMenuItems = Convert.ToInt32(Request.QueryString("NumMenuItems"))
		' A missing flag becomes False, while text other than "True" or "False" throws
		' FormatException.
		mbIncludeMoreMenuItem = Convert.ToBoolean(Request.QueryString("IncludeMoreMenuItem"))
		msMoreMenuItemLabel = HttpUtility.HtmlEncode(Request.QueryString("MoreMenuItemLabel"))
		msMenuItemCSSClass = HttpUtility.HtmlEncode(Request.QueryString("MenuItemCSSClass"))
		msKeyword = Request.QueryString("Keyword")

		' this is the important part - get the menu items based on the
		' user input (in msKeyword) and the data type (in msDataType)
		Dim oItems As ArrayList = LoadMenuItems()
		' generate HTML for menu to be displayed
		Dim sHtml As String

		' pass the menu items arraylist, number of items, whether 'more
		' items link is active, the label for the more items link,
		' and the names of the textbox and CSS class to be used for the
		' menu items.
		sHtml = AutoSuggestBox.GenMenuItemsHtml( _
				oItems, _
				msTextBoxID, _
				mnNumMenuItems, _
				mbIncludeMoreMenuItem, _
				msMoreMenuItemLabel, _
				msMenuItemCSSClass)

		' Caching is turned off so every keystroke gets a fresh query result.
		Response.Write(sHtml)

	End Sub

	' title: LoadItems
	' desc: Loads the items that starts with the given keyword
	' category: CRUD - Select
	' numofparam: 1

	' Note: Methods for retrieving AutoSuggest data take keyword
	' as an argument and return an arraylist of ASBMenuItem
	' objects (defined in AutoSuggestBox.vb)
	Private Function LoadItems(ByVal sKeyword As String) As ArrayList
		' Only active users are listed. The keyword is used as a prefix, so % or _ typed by the
		' user act as LIKE wildcards, and a missing keyword matches every active username.
		Dim oItems As ArrayList = New ArrayList()
        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' --- select
        Dim sSqlSELGetMYUtenti As String
        sSqlSELGetMYUtenti = _
            "SELECT [Utenti].[Username] " + _
            "FROM [Utenti] " + _
            "WHERE (([Utenti].[Attivo] = 1) AND ([Utenti].[Username] LIKE @Keyword)) "

        Dim selCmd As IDbCommand = New SqlCommand()
		selCmd.CommandText = sSqlSELGetMYUtenti
		selCmd.Connection = co

        Dim paramKeyword As IDataParameter
        paramKeyword = New SqlParameter()
        paramKeyword.ParameterName = "@Keyword"
        paramKeyword.Value = sKeyword & "%"
        paramKeyword.DbType = DbType.String
        selCmd.Parameters.Add(paramKeyword)

		' A failure to connect is outside the Try and propagates. Errors while reading are passed
		' to HandlingError and the items read so far are returned.
		co.Open()
        Dim dr As IDataReader = selCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                Dim sDescrizione As String = Convert.ToString(dr("Username"))

                ' title: LoadItem
                ' desc: Create a new ASBMenuItem object and add to ArrayList
                ' desc: Label is shown in the menu, Value is stored in the textbox
                Dim menuItem As ASBMenuItem = New ASBMenuItem()
                menuItem.Label = sDescrizione
                menuItem.Value = sDescrizione
                oItems.Add(menuItem)
                ' endtitle


            End While
        Catch ex As Exception
            Dim handleerror As HandlingError = New HandlingError()
            handleerror.ErrorToHandle(ex)
        Finally
            co.Close()
        End Try
        Return oItems
    End Function
	Public Function LoadMenuItems() As ArrayList
		' DataType must be exactly "Username"; any other value, including a missing one, throws.
		Select Case msDataType
			Case "Username"
				Return LoadItems(msKeyword)


			Case Else
				Throw New Exception( _
					"GetAutoSuggestData  Type '" & msDataType & "' is not supported.")

		End Select
	End Function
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
End Class
