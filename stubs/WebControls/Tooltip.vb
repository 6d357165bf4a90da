' Stand-in for the outside tooltip script whose Tip(text, BALLOON, true, ABOVE, true, OFFSETX, 0,
' BALLOONIMGPATH, path) the menus' calendars call on a day with events: placed in a menu, it writes a
' script whose Tip shows its first argument (HTML) in a box above the pointer, and hides the box when
' the pointer leaves the link. The other arguments are ignored; their names are declared so that the
' calls can be evaluated.
Namespace Tooltip
    Public Class TipScript
        Inherits Control

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<script type=""text/javascript"">" & _
                "var BALLOON, ABOVE, OFFSETX, BALLOONIMGPATH;" & _
                "function Tip(text) {" & _
                " var e = window.event, link = e.currentTarget, box = document.getElementById('TipBox');" & _
                " if (!box) {" & _
                "  box = document.createElement('div'); box.id = 'TipBox';" & _
                "  box.style.cssText = 'position:absolute;z-index:100;max-width:250px;padding:4px 8px;border:1px solid #555;border-radius:6px;background:#ffffe1';" & _
                "  document.body.appendChild(box);" & _
                " }" & _
                " box.innerHTML = text; box.style.display = 'block';" & _
                " box.style.left = e.pageX + 'px';" & _
                " box.style.top = Math.max(0, e.pageY - box.offsetHeight - 12) + 'px';" & _
                " link.onmouseout = function () { box.style.display = 'none'; };" & _
                "}</script>")
        End Sub
    End Class
End Namespace
