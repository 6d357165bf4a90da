' Stand-in for ASB (AutoSuggestBox): a text box that, as the user types, asks DataPage for the
' suggestion menu (Keyword and the menu settings in the query string) and shows it below itself.
Namespace ASB
    Public Class ASBMenuItem
        Public Label As String
        Public Value As String
    End Class

    Public Class AutoSuggestBox
        Inherits TextBox

        Public Property DataPage As String = "Get_Username.aspx"
        Public Property DataType As String = "Username"
        Public Property NumMenuItems As Integer = 10
        Public Property IncludeMoreMenuItem As Boolean = False
        Public Property MoreMenuItemLabel As String = "..."
        Public Property MenuItemCSSClass As String = "asbMenuItem"

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            writer.AddAttribute("autocomplete", "off")
            Dim query As String = ResolveUrl(DataPage) & "?TextBoxID=" & ClientID & "&MenuDivID=" & ClientID & "_menu" & _
                "&DataType=" & HttpUtility.UrlEncode(DataType) & "&NumMenuItems=" & NumMenuItems & _
                "&IncludeMoreMenuItem=" & IncludeMoreMenuItem & "&MoreMenuItemLabel=" & HttpUtility.UrlEncode(MoreMenuItemLabel) & _
                "&MenuItemCSSClass=" & HttpUtility.UrlEncode(MenuItemCSSClass) & "&Keyword="
            writer.AddAttribute("onkeyup", "var b=this,r=new XMLHttpRequest();r.open('GET','" & query & _
                "'+encodeURIComponent(b.value));r.onload=function(){document.getElementById(b.id+'_menu').innerHTML=r.responseText;};r.send();")
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            writer.Write("<div id=""" & ClientID & "_menu""></div>")
        End Sub

        ' The HTML of the menu: one line a suggestion (at most numItems), each putting its Value in
        ' the text box when clicked, and a last "more" line when there are more items than shown.
        Public Shared Function GenMenuItemsHtml(ByVal items As ArrayList, ByVal textBoxID As String, ByVal numItems As Integer, _
                ByVal includeMore As Boolean, ByVal moreLabel As String, ByVal cssClass As String) As String
            Dim html As New System.Text.StringBuilder()
            Dim shown As Integer = Math.Min(numItems, items.Count)
            For i As Integer = 0 To shown - 1
                Dim item As ASBMenuItem = items(i)
                html.Append("<div class=""" & cssClass & """ onclick=""var t=document.getElementById('" & textBoxID & _
                    "');t.value=this.getAttribute('data-value');this.parentNode.innerHTML='';"" data-value=""" & _
                    HttpUtility.HtmlAttributeEncode(item.Value) & """>" & HttpUtility.HtmlEncode(item.Label) & "</div>")
            Next
            If includeMore AndAlso items.Count > shown Then
                html.Append("<div class=""" & cssClass & """>" & moreLabel & "</div>")
            End If
            Return html.ToString()
        End Function
    End Class
End Namespace
