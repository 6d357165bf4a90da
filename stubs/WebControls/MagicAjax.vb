' Stand-in for MagicAjax (AjaxPanel, AjaxCallHelper): the panel renders its children and posts
' back the plain way; the timer makes the page post itself back after the interval.
Namespace MagicAjax.UI.Controls
    Public Class AjaxPanel
        Inherits Panel
    End Class
End Namespace

Namespace MagicAjax
    Public Class AjaxCallHelper
        Public Shared Sub SetAjaxCallTimerInterval(ByVal milliseconds As Integer)
            Dim page As Page = TryCast(HttpContext.Current.Handler, Page)
            If page Is Nothing Then Return
            Dim postBack As String = page.ClientScript.GetPostBackEventReference(page, "")
            page.ClientScript.RegisterStartupScript(GetType(AjaxCallHelper), "AjaxCallTimer", _
                "setTimeout(function(){" & postBack & ";}, " & milliseconds & ");", True)
        End Sub
    End Class
End Namespace
