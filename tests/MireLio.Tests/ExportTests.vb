''' <summary>
''' Each test exports a document from the shared SQL Server test data through StandIns.Export, reads
''' the written XML back with LINQ to XML, and checks element order, line contents, amounts,
''' endpoints and the status code that Export returns. Export returns 0 on success, 1 when the
''' database read fails and 2 when the file cannot be written, and each failure is reported as a
''' single error numbered 99. Invoices are written as INV and credit notes as CN, each followed by
''' the document number padded to eight digits. Tests that change tblParams restore it in Finally,
''' because every test of the class shares one database and one output folder.
''' </summary>
Public Class ExportTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly _standIns As StandIns

    Public Sub New(standIns As StandIns)
        _standIns = standIns
    End Sub

    ''' <summary>
    ''' This reads whatever the last Export wrote under that name in the shared out folder, so each
    ''' test runs its own Export before it reads.
    ''' </summary>
    Private Function Exported(name As String) As XElement
        Return XElement.Load(Path.Combine(_standIns.Folder, "out", name))
    End Function

    ''' <summary>
    ''' Used for quantities and cost codes as well as amounts. If a line has no such cbc element,
    ''' Element returns Nothing and .Value throws, which fails the test.
    ''' </summary>
    Private Shared Function Amounts(lines As IEnumerable(Of XElement), name As String) As String()
        Return lines.Select(Function(l) l.Element(Cbc + name).Value).ToArray()
    End Function

    <Fact>
    Public Sub Export_WritesTheGroupInvoice()
        ' With False as the second argument, the document is written as the customer's invoice;
        ' the internal, per-account form is tested separately.
        Assert.Equal(0, _standIns.Export(2001, False))
        Assert.Empty(_standIns.Errors)
        Dim invoice = Exported("INV00002001.xml")
        Assert.Equal(XName.Get("Invoice", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"), invoice.Name)
        ' Distinct keeps only the first occurrence of each name, in document order, so repeated
        ' elements such as PaymentMeans or TaxTotal count once. Take(16) stops before InvoiceLine,
        ' and the list also says that OrderReference and AdditionalDocumentReference must be
        ' absent for 2001.
        Assert.Equal({"UBLVersionID", "CustomizationID", "ProfileID", "ID", "IssueDate", "DueDate", "InvoiceTypeCode", "DocumentCurrencyCode",
                      "BuyerReference", "AccountingSupplierParty", "AccountingCustomerParty", "PaymentMeans", "PaymentTerms", "PrepaidPayment",
                      "TaxTotal", "LegalMonetaryTotal"}, invoice.Elements().Select(Function(e) e.Name.LocalName).Distinct().Take(16).ToArray())
        Assert.Equal("2026-11-30", Value(invoice, "cbc:IssueDate"))
        Assert.Equal("PO-7781", Value(invoice, "cbc:BuyerReference"))
        ' The 13 lines must be numbered 1 to 13 in the order they are written.
        Assert.Equal(Enumerable.Range(1, 13).Select(Function(i) i.ToString()), Lines(invoice).Select(Function(l) l.Element(Cbc + "ID").Value))
        ' The leading space in " Projector" is expected exactly as it is, so nothing trims item
        ' names.
        Assert.Equal({"Coffee break", "Discount", " Projector", "Meeting room Linde", "Double room", "Half board", "Half board", "Half board",
                      "Minibar", "Bicycle", "Lounge", "Commission", "Prepayment account"}, Lines(invoice).Select(Function(l) Value(l, "cac:Item/cbc:Name")))
        Assert.Equal("0123456789", Value(invoice, "cac:AccountingSupplierParty/cac:Party/cbc:EndpointID"))
        Assert.Equal("Acme NV", Value(invoice, "cac:AccountingCustomerParty/cac:Party/cac:PartyLegalEntity/cbc:RegistrationName"))
        Assert.Equal("BE68539007547034", Value(invoice, "cac:PaymentMeans/cac:PayeeFinancialAccount/cbc:ID"))
        Assert.Equal("GKCCBEBB", Value(invoice, "cac:PaymentMeans/cac:PayeeFinancialAccount/cac:FinancialInstitutionBranch/cac:FinancialInstitution/cbc:ID"))
        Assert.Equal("+++123/4567/89012+++", Value(invoice, "cac:PaymentMeans/cbc:PaymentID"))
        Assert.Equal("100.00", Value(invoice, "cac:PrepaidPayment/cbc:PaidAmount"))
        ' The subtotals are expected in this order: 21, 6, then 12 percent.
        Assert.Equal({"21.00", "6.00", "12.00"}, invoice.Element(Cac + "TaxTotal").Elements(Cac + "TaxSubtotal").Select(Function(s) Value(s, "cac:TaxCategory/cbc:Percent")))
        Assert.Equal("773.30", Value(invoice, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
        Assert.Equal("100.00", Value(invoice, "cac:LegalMonetaryTotal/cbc:PrepaidAmount"))
        ' The payable amount is the tax-inclusive amount minus the prepaid amount: 773.30 − 100.00
        ' = 673.30. Because no rounding is needed, PayableRoundingAmount is left out rather than
        ' written as zero.
        Assert.Equal("673.30", Value(invoice, "cac:LegalMonetaryTotal/cbc:PayableAmount"))
        Assert.Null(Value(invoice, "cac:LegalMonetaryTotal/cbc:PayableRoundingAmount"))
    End Sub

    <Fact>
    Public Sub Export_WritesTheInternalInvoicePerAccountAndRate()
        ' With internal set to True, the lines are grouped by ledger account and tax rate: 9 lines
        ' in place of 13. The first three are account 700000 at each rate and are named "account -
        ' (rate%)". The tax-inclusive total stays at 773.30.
        Assert.Equal(0, _standIns.Export(2001, True))
        Dim invoice = Exported("INV00002001.xml")
        Assert.Equal("000042", Value(invoice, "cac:AccountingCustomerParty/cbc:SupplierAssignedAccountID"))
        Assert.Equal({"700000", "700000", "700000", "700100", "700200", "700300", "700400", "700500", "700600"}, Amounts(Lines(invoice), "AccountingCostCode"))
        Assert.Equal({"700000 - (6%)", "700000 - (12%)", "700000 - (21%)"}, Lines(invoice).Take(3).Select(Function(l) Value(l, "cac:Item/cbc:Name")))
        Assert.Equal("773.30", Value(invoice, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
    End Sub

    <Fact>
    Public Sub Export_WritesTheCreditNote()
        Assert.Equal(0, _standIns.Export(1003, False))
        Dim creditNote = Exported("CN00001003.xml")
        Assert.Equal(XName.Get("CreditNote", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"), creditNote.Name)
        Assert.Equal("381", Value(creditNote, "cbc:CreditNoteTypeCode"))
        ' On the credit note the credited quantities are positive.
        Assert.Equal({"2", "1", "2"}, Amounts(Lines(creditNote), "CreditedQuantity"))
        Assert.Equal({"150.94", "31.25", "24.79"}, Amounts(Lines(creditNote), "LineExtensionAmount"))
        Assert.Equal("225.00", Value(creditNote, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
        ' The customer endpoint of this credit note uses scheme 9925.
        Assert.Equal("9925", creditNote.Element(Cac + "AccountingCustomerParty").Element(Cac + "Party").Element(Cbc + "EndpointID").Attribute("schemeID").Value)
    End Sub

    <Fact>
    Public Sub Export_WritesTheInternalCreditNote()
        Assert.Equal(0, _standIns.Export(1003, True))
        Dim creditNote = Exported("CN00001003.xml")
        ' The internal credit note orders its lines by account, so 31.25 (700400) moves after
        ' 24.79 (700200). The payable total of 225.00 matches the external credit note.
        Assert.Equal({"700000", "700200", "700400"}, Amounts(Lines(creditNote), "AccountingCostCode"))
        Assert.Equal({"150.94", "24.79", "31.25"}, Amounts(Lines(creditNote), "LineExtensionAmount"))
        Assert.Equal("225.00", Value(creditNote, "cac:LegalMonetaryTotal/cbc:PayableAmount"))
    End Sub

    <Fact>
    Public Sub Export_CreditsTheLinesOfACreditedGroupInvoice()
        Assert.Equal(0, _standIns.Export(2002, False))
        Dim creditNote = Exported("CN00002002.xml")
        Assert.Equal({"2", "1"}, Amounts(Lines(creditNote), "CreditedQuantity"))
        ' The two credited lines add up to 256.20 net, against 310.00 including tax.
        Assert.Equal({"49.59", "206.61"}, Amounts(Lines(creditNote), "LineExtensionAmount"))
        Assert.Equal("310.00", Value(creditNote, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
    End Sub

    <Fact>
    Public Sub Export_KeepsTheSignOfACreditedNotesLinesOnTheInvoice()
        Assert.Equal(0, _standIns.Export(2003, False))
        Dim invoice = Exported("INV00002003.xml")
        ' On an invoice, the lines of a credited note keep their minus sign. The net is 247.94 −
        ' 24.79 − 66.12 − 12.40 − 47.17 = 97.46, and the total including tax is 125.00.
        Assert.Equal({"1", "-2", "-1", "-1", "-1"}, Amounts(Lines(invoice), "InvoicedQuantity"))
        Assert.Equal({"247.94", "-24.79", "-66.12", "-12.40", "-47.17"}, Amounts(Lines(invoice), "LineExtensionAmount"))
        Assert.Equal("125.00", Value(invoice, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
    End Sub

    <Fact>
    Public Sub Export_CountsANegativeCreditNoteLineWithItsSign()
        Assert.Equal(0, _standIns.Export(1008, False))
        Dim creditNote = Exported("CN00001008.xml")
        ' Here a negative line inside a credit note is subtracted: 150.94 − 9.43 = 141.51 net.
        Assert.Equal({"150.94", "-9.43"}, Amounts(Lines(creditNote), "LineExtensionAmount"))
        Assert.Equal("150.00", Value(creditNote, "cac:LegalMonetaryTotal/cbc:TaxInclusiveAmount"))
    End Sub

    <Fact>
    Public Sub Export_PutsTheCreditNotesRoundingCentOnALineOfItsRate()
        Assert.Equal(0, _standIns.Export(1009, False))
        ' Three lines carry 8.26 and one carries 8.27, so the lines add up to 33.05. The extra
        ' cent goes on the second line.
        Assert.Equal({"8.26", "8.27", "8.26", "8.26"}, Amounts(Lines(Exported("CN00001009.xml")), "LineExtensionAmount"))
    End Sub

    <Fact>
    Public Sub Export_WritesANegativeDocumentAsCreditNote()
        Assert.Equal(0, _standIns.Export(1004, False))
        ' Document 1004 gets a CN file name and type code 381, even though it was not chosen as a
        ' credit note.
        Assert.Equal("381", Value(Exported("CN00001004.xml"), "cbc:CreditNoteTypeCode"))
    End Sub

    <Fact>
    Public Sub Export_MovesANegativePriceOntoTheQuantity()
        Assert.Equal(0, _standIns.Export(2001, False))
        ' Index 1 is the Discount line. Its minus sign moves from the price to the quantity: −2 ×
        ' 8.2645 = −16.529, which rounds to −16.53, and the price stays positive with four
        ' decimals.
        Dim discount = Lines(Exported("INV00002001.xml"))(1)
        Assert.Equal("-2", discount.Element(Cbc + "InvoicedQuantity").Value)
        Assert.Equal("-16.53", discount.Element(Cbc + "LineExtensionAmount").Value)
        Assert.Equal("8.2645", Value(discount, "cac:Price/cbc:PriceAmount"))
    End Sub

    <Fact>
    Public Sub Export_PutsTheRoundingCentOnOneLineAndWritesOffUnder3Cents()
        Assert.Equal(0, _standIns.Export(1005, False))
        Dim invoice = Exported("INV00001005.xml")
        ' The first line takes the extra cent: 8.27 + 8.26 + 8.26 = 24.79, the taxable amount. The
        ' 5.21 tax brings the total to 30.00. A difference of −0.02 goes into
        ' PayableRoundingAmount, which leaves 0.00 payable.
        Assert.Equal({"8.27", "8.26", "8.26"}, Amounts(Lines(invoice), "LineExtensionAmount"))
        Assert.Equal("24.79", Value(invoice, "cac:TaxTotal/cac:TaxSubtotal/cbc:TaxableAmount"))
        Assert.Equal("5.21", Value(invoice, "cac:TaxTotal/cac:TaxSubtotal/cbc:TaxAmount"))
        Assert.Equal("-0.02", Value(invoice, "cac:LegalMonetaryTotal/cbc:PayableRoundingAmount"))
        Assert.Equal("0.00", Value(invoice, "cac:LegalMonetaryTotal/cbc:PayableAmount"))
    End Sub

    <Fact>
    Public Sub Export_EmbedsThePdf()
        ' The test connects separately so that PdfFilename can be set before the export. The file
        ' holds only a few bytes, because the test checks just how they are embedded.
        Dim fits = _standIns.Connect()
        Dim pdf = Path.Combine(_standIns.Folder, "Invoice 1006.pdf")
        File.WriteAllBytes(pdf, {&H25, &H50, &H44, &H46, 1, 2, 3})
        fits.PdfFilename = pdf
        Assert.Equal(0, _standIns.Export(1006, False, fits))
        Dim reference = Exported("INV00001006.xml").Element(Cac + "AdditionalDocumentReference")
        Assert.Equal("Invoice 1006", Value(reference, "cbc:ID"))
        Dim binary = reference.Element(Cac + "Attachment").Element(Cbc + "EmbeddedDocumentBinaryObject")
        ' The reference ID is the file name without its extension. The filename attribute drops
        ' the space, and the content is the file's bytes in Base64.
        Assert.Equal("Invoice1006.pdf", binary.Attribute("filename").Value)
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(pdf)), binary.Value)
    End Sub

    Private Shared Function Endpoint(party As XElement) As String
        Dim id = party.Element(Cac + "Party").Element(Cbc + "EndpointID")
        ' When schemeID is missing, ?. gives Nothing, and & treats it as empty text, so the result
        ' starts with ":".
        Return id.Attribute("schemeID")?.Value & ":" & id.Value
    End Function

    <Fact>
    Public Sub Export_ChoosesTheSupplierAndCustomerEndpoints()
        Assert.Equal(0, _standIns.Export(1005, False))
        Assert.Equal("0208:0987654321", Endpoint(Exported("INV00001005.xml").Element(Cac + "AccountingCustomerParty")))
        Assert.Equal(0, _standIns.Export(1006, False))
        ' For 1006, the customer endpoint has scheme 0208 but an empty identifier. With
        ' PeppolSchemeID and PeppolIdentification empty in tblParams, the supplier endpoint comes
        ' out as 0208:0123456789.
        Assert.Equal("0208:", Endpoint(Exported("INV00001006.xml").Element(Cac + "AccountingCustomerParty")))
        Assert.Equal("0208:0123456789", Endpoint(Exported("INV00001006.xml").Element(Cac + "AccountingSupplierParty")))

        ' Once tblParams holds a scheme and an identifier, those values become the supplier
        ' endpoint. Finally empties them again, because the other tests expect the values above.
        _standIns.Execute("update tblParams set Value = case Name when 'PeppolSchemeID' then '9925' else 'BE0123456789' end where Name in ('PeppolSchemeID', 'PeppolIdentification')")
        Try
            Assert.Equal(0, _standIns.Export(1006, False))
            Assert.Equal("9925:BE0123456789", Endpoint(Exported("INV00001006.xml").Element(Cac + "AccountingSupplierParty")))
        Finally
            _standIns.Execute("update tblParams set Value = '' where Name in ('PeppolSchemeID', 'PeppolIdentification')")
        End Try
    End Sub

    <Fact>
    Public Sub Export_ReportsDatabaseAndWriteFailures()
        ' Document 1007 makes the database step fail, so Export returns 1.
        Assert.Equal(1, _standIns.Export(1007, False))
        Assert.StartsWith("99: ", _standIns.Errors.Single())

        Dim fits = _standIns.Connect()
        ' ResultPath points at an existing file instead of a folder, so writing fails. Export
        ' returns 2 and ResultingFile stays empty. StandIns.Export only fills in ResultPath when
        ' it is Nothing, so this value is kept.
        fits.ResultPath = Path.Combine(_standIns.Folder, "participants.txt")
        Assert.Equal(2, _standIns.Export(1006, False, fits))
        Assert.StartsWith("99: ", _standIns.Errors.Single())
        Assert.Equal("", fits.ResultingFile)
    End Sub
End Class
