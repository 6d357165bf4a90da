' Stand-in for WebControlCaptcha.CaptchaControl: shows a random code and a box to type it in;
' UserValidated is True only when the text posted matches the code it showed.
Namespace WebControlCaptcha
    Public Class CaptchaControl
        Inherits WebControl
        Implements IPostBackDataHandler

        Private _userValidated As Boolean = False

        Public ReadOnly Property UserValidated As Boolean
            Get
                Return _userValidated
            End Get
        End Property

        Private Property Code As String
            Get
                Return CStr(Page.Session(UniqueID & "_captcha"))
            End Get
            Set(ByVal value As String)
                Page.Session(UniqueID & "_captcha") = value
            End Set
        End Property

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As Specialized.NameValueCollection) As Boolean _
                Implements IPostBackDataHandler.LoadPostData
            Dim typed As String = postCollection(UniqueID)
            _userValidated = Code <> "" AndAlso String.Equals(typed, Code, StringComparison.OrdinalIgnoreCase)
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Page.RegisterRequiresPostBack(Me)
            Dim chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
            Dim code As New System.Text.StringBuilder()
            Dim random As New Random()
            For i As Integer = 1 To 5
                code.Append(chars(random.Next(chars.Length)))
            Next
            Me.Code = code.ToString()
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' This stub writes the code into the page as plain text, whereas the library's
            ' CaptchaControl shows it as a distorted image rather than readable text.
            writer.Write("<span class=""captcha""><b id=""" & ClientID & "_code"" style=""letter-spacing:4px"">" & Code & _
                "</b> <input type=""text"" name=""" & UniqueID & """ id=""" & ClientID & """ autocomplete=""off"" /></span>")
        End Sub
    End Class
End Namespace
