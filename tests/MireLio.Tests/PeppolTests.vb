Public Class PeppolTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly _standIns As StandIns

    Public Sub New(standIns As StandIns)
        _standIns = standIns
    End Sub

    ''' <summary>
    ''' A Nothing host falls back to the fixture's API host through If, so only tests that need a
    ''' bad host or a bad key pass one.
    ''' </summary>
    Private Function NewPeppol(Optional apiHost As String = Nothing, Optional apiKey As String = StandIns.ApiKey) As Peppol
        Dim peppol As New Peppol
        peppol.Init(If(apiHost, _standIns.ApiHost), apiKey)
        Return peppol
    End Function

    <Fact>
    Public Sub SendInvoice_DeliversTheExportedInvoice()
        Assert.Equal(0, _standIns.Export(2001, False))
        Dim peppol = NewPeppol()
        Assert.True(peppol.SendInvoice(File.ReadAllText(Path.Combine(_standIns.Folder, "out", "INV00002001.xml"))))
        Assert.True(File.Exists(Path.Combine(_standIns.Folder, "outbox", peppol.DocumentId & ".xml")))
    End Sub

    <Fact>
    Public Sub SendInvoice_ReportsRefusalsAndUnreachableHosts()
        Assert.Equal(0, _standIns.Export(1006, False))
        Dim ubl = File.ReadAllText(Path.Combine(_standIns.Folder, "out", "INV00001006.xml"))
        ' The customer endpoint of invoice 1006 has no identifier, so no listed participant
        ' receives it.
        Dim notOnPeppol = NewPeppol()
        Assert.False(notOnPeppol.SendInvoice(ubl))
        Assert.NotEmpty(notOnPeppol.ErrorMessage)
        Dim wrongKey = NewPeppol(apiKey:="wrong")
        Assert.False(wrongKey.SendInvoice(ubl))
        Assert.NotEmpty(wrongKey.ErrorMessage)
        ' Nothing listens on loopback port 1, so the connection is refused and that text ends up
        ' in ErrorMessage.
        Dim nobody = NewPeppol("http://127.0.0.1:1/")
        Assert.False(nobody.SendInvoice(ubl))
        Assert.Contains("Connection refused", nobody.ErrorMessage)
    End Sub

    <Fact>
    Public Sub IsCustomerOnPeppol_MapsTheCountryToItsScheme()
        Dim peppol = NewPeppol()
        Assert.True(peppol.IsCustomerOnPeppol("BE0987654321", "BE"))
        ' Both "BE" and "9925" lead to the listed scheme 9925. "BE_OND" maps to 0208, which is not
        ' listed.
        Assert.True(peppol.IsCustomerOnPeppol("BE0987654321", "9925"))
        Assert.False(peppol.IsCustomerOnPeppol("BE0987654321", "BE_OND"))
        Assert.False(NewPeppol("http://127.0.0.1:1/").IsCustomerOnPeppol("BE0987654321", "BE"))
    End Sub

    <Fact>
    Public Sub Helpers_WorkAsTheirCommentsSay()
        Assert.Equal("""abc""", New Peppol().JsonSerialize("abc"))
        Dim failed = BaseResponse(Of Boolean).Error("down")
        Assert.False(failed.IsSuccess)
        Assert.Equal("down", failed.ErrorMessage)
        Assert.Equal("x", BaseResponse(Of Boolean).Success("x").Result)
        Assert.False(New SendInvoiceRequest With {.UBL = " "}.IsValid())
        ' DE maps to 9930 and BE_OND to 0208. A code that is already a scheme number passes
        ' through unchanged, and so does "fi", in lowercase.
        Assert.Equal({"9930", "0208", "9930", "fi"}, {"DE", "BE_OND", "9930", "fi"}.Select(Function(code) New ElectronicAddressScheme(code).Value))
    End Sub
End Class
