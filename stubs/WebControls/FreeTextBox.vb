' Stand-in for FreeTextBoxControls.FreeTextBox: a multi-line text box whose Text is the HTML typed.
Namespace FreeTextBoxControls
    Public Class FreeTextBox
        Inherits TextBox

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
            Rows = 12
            Columns = 70
        End Sub
    End Class
End Namespace
