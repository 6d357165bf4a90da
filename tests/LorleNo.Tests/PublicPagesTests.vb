<Collection("Site")>
Public Class PublicPagesTests
    <Fact>
    Public Sub GenericErrorAndContractRenderThroughNginxAndMono()
        Dim browser As New Browser()
        Assert.Contains("Si &egrave; verificato un errore", browser.Get("GenericError.aspx"))
        Assert.Contains("Informativa sul trattamento dei dati personali", browser.Get("ContrattoInserimentoUtente.aspx"))
    End Sub
End Class
