Imports System.Data.SqlClient
Imports System.IO
Imports UblSharp
Imports UblSharp.UnqualifiedDataTypes

Partial Public Class Fits_Ulb


    ''' <summary>
    ''' Builds the credit note from the instance's fields (FactuurNr, _FactDate, _MF_Settings,
    ''' _CustHeader and others) and writes it to _ResultPath. Returns 0 when the file is written, 1
    ''' when reading lines from the database fails, and 2 when serializing or writing fails. A
    ''' failed PDF read also returns 1, and it stops before any line or file is made, after the
    ''' UBLError event with code 1. IsInternalExport selects one line per
    ''' account number; otherwise the lines come from the invoice and its notes.
    ''' </summary>
    Private Function ExportCreditNote(ByVal IsInternalExport As Boolean) As Integer

        ' doc is the one CreditNoteType this method fills: the header and both parties first, then
        ' the optional PDF, then the lines, then the VAT and monetary totals. It is turned into
        ' XML only at the end, after the culture is restored. Every early Return below therefore
        ' leaves without writing a file and without changing _ResultingFile.
        Dim doc As New UblSharp.CreditNoteType()
        ' ts is reused: a new TaxSubtotalType is assigned to it for each VAT rate before it is
        ' added.
        Dim ts As CommonAggregateComponents.TaxSubtotalType


        ' The caller's culture is kept here so it can be put back before the XML is produced.
        Dim OriginalCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        ' Every Format, ToString and String.Format below runs under InvariantCulture. Amounts use
        ' '.' for decimals and ',' for thousands, so 1234.5 with "n2" gives "1,234.50". A "0.##"
        ' percentage prints as "5.5", and the '/' in date patterns stays a slash on every machine.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' Everything from the header to the totals is built inside this With on doc, including all
        ' database reads. The Return statements in the Catch blocks leave from inside it, so each
        ' of them must restore the culture itself; the restore after End With is not reached on
        ' those paths.
        With doc
            ' The version, customization and profile mark the document as a Peppol BIS Billing 3.0
            ' credit note. Type code 381 is the UNCL1001 code for a credit note.
            .UBLVersionID = "2.1"
            ' FactuurNr is also padded into the output file name at the end, so the document ID
            ' and the file name carry the same number. For 1234 the ID is 1234 and the file name
            ' ends in 00001234.xml.
            .ID = FactuurNr
            ' The issue date is _FactDate exactly as set on the instance; this method neither
            ' reads nor computes a date of its own.
            .IssueDate = _FactDate
            ' These identifiers and the UBL version are fixed strings, written the same way for
            ' internal and normal exports. Only the party details and the lines below differ
            ' between the two modes.
            .CustomizationID = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
            .ProfileID = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
            .CreditNoteTypeCode.listID = "UNCL1001"
            ' The list ID names the code list the type code belongs to, so the receiver reads 381
            ' against UNCL1001.
            .CreditNoteTypeCode.Value = "381"
            ' The currency is fixed to EUR, and every amount below is written with currencyID
            ' "EUR" to match.
            .DocumentCurrencyCode.Value = "EUR"
            ' ISO4217 names the code list for the EUR value set just above.
            .DocumentCurrencyCode.listID = "ISO4217"

            ' Peppol needs either a buyer reference or an order reference. When _RefOrder is
            ' empty, an order reference "NA" is written so one of the two is always present.
            If Not String.IsNullOrEmpty(_RefOrder) Then
                ' _RefOrder is written unchanged, and no OrderReference is created in this branch,
                ' so the document carries exactly one of the two references.
                .BuyerReference = _RefOrder
            Else
                .OrderReference = New UblSharp.CommonAggregateComponents.OrderReferenceType
                ' The fixed ID "NA" is written for every credit note without an order reference,
                ' and no BuyerReference is set in this branch.
                .OrderReference.ID = "NA"
            End If

            ' The supplier party is filled only from _MF_Settings. Nothing read from the database
            ' in this method changes it, so it comes out the same for every credit note exported
            ' with the same settings.
            .AccountingSupplierParty = New UblSharp.CommonAggregateComponents.SupplierPartyType
            With .AccountingSupplierParty
                .Party = New UblSharp.CommonAggregateComponents.PartyType
                ' An explicitly configured scheme and identification pair takes priority. Both
                ' must be non-empty; with only one of them, the company number below is used
                ' instead.
                If (_MF_Settings.SchemeID <> "" AndAlso _MF_Settings.Identification <> "") Then
                    ' Identification and SchemeID are copied as they are, with no trimming or
                    ' change of format, and become the supplier's electronic address.
                    .Party.EndpointID = New UnqualifiedDataTypes.IdentifierType With {.Value = _MF_Settings.Identification}
                    .Party.EndpointID.schemeID = _MF_Settings.SchemeID
                Else

                    ' Fallback: the company number with scheme 0208 for BE. For NL the KvK number
                    ' replaces it, with scheme 0106. For any other country EndpointID is written
                    ' without a schemeID.
                    .Party.EndpointID = New UnqualifiedDataTypes.IdentifierType With {.Value = _MF_Settings.OndernemingsNummer}
                    ' For BE the OndernemingsNummer assigned just above stays as the value and
                    ' only scheme 0208 is added. Example: Country "BE" gives the company number
                    ' with scheme 0208, while Country "FR" gives the company number with no scheme
                    ' at all.
                    If _MF_Settings.Country = "BE" Then 'we asume onderneminsnummer
                        .Party.EndpointID.schemeID = "0208"
                    ElseIf _MF_Settings.Country = "NL" Then
                        ' For NL both parts change: the scheme becomes 0106 here, and the next
                        ' line replaces the company number with the Kvk value.
                        .Party.EndpointID.schemeID = "0106"
                        .Party.EndpointID.Value = _MF_Settings.Kvk
                    End If
                End If


                ' PartyName starts out as Firma. The test that follows may overwrite it, so Firma
                ' stays only when RegistrationName is empty or holds only spaces.
                .Party.PartyName = New List(Of CommonAggregateComponents.PartyNameType)({New CommonAggregateComponents.PartyNameType With {
                                                                                            .Name = _MF_Settings.Firma
                                                                                            }})
                ' Trim needs RegistrationName to be non-Nothing. A Nothing value throws a
                ' NullReferenceException, which this method does not catch. The same holds for the
                ' Trim calls on CompanyLegalForm, Tel and eMail.
                If Not String.IsNullOrEmpty(_MF_Settings.RegistrationName.Trim) Then
                    ' The untrimmed RegistrationName is stored, so any leading or trailing spaces
                    ' reach the XML even though the test above trimmed them.
                    .Party.PartyName(0).Name = _MF_Settings.RegistrationName
                End If

                ' The supplier address fields are copied unchanged from the settings, with no
                ' trimming or checking.
                .Party.PostalAddress = New CommonAggregateComponents.AddressType
                .Party.PostalAddress.StreetName = _MF_Settings.Adres
                .Party.PostalAddress.PostalZone = _MF_Settings.Postcode
                .Party.PostalAddress.CityName = _MF_Settings.Stad
                ' The supplier country code is the company's VAT country from the settings,
                ' which also steers the endpoint scheme above.
                .Party.PostalAddress.Country = New CommonAggregateComponents.CountryType With {.IdentificationCode = _MF_Settings.Country}
                ' The list ID declares the country an ISO 3166-1 alpha-2 code. The Country setting
                ' is written as is, so it has to hold such a two-letter code.
                .Party.PostalAddress.Country.IdentificationCode.listID = "ISO3166-1:Alpha2"
                ' The supplier always gets exactly one tax scheme, with BTWNummer as its company
                ' ID. Unlike the customer further down, no VAT-registration test decides whether
                ' it is written.
                .Party.PartyTaxScheme = ({New CommonAggregateComponents.PartyTaxSchemeType}).ToList
                With .Party.PartyTaxScheme(0)
                    .CompanyID = New UnqualifiedDataTypes.IdentifierType With {.Value = _MF_Settings.BTWNummer}
                    .TaxScheme = New CommonAggregateComponents.TaxSchemeType
                    With .TaxScheme
                        .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = "VAT"}
                    End With
                End With

                ' One legal entity is written, holding the legal name, the company number and,
                ' when it is filled, the legal form.
                .Party.PartyLegalEntity = ({New CommonAggregateComponents.PartyLegalEntityType}).ToList
                With .Party.PartyLegalEntity(0)
                    ' Unlike the party name above, this test does not trim. A whitespace-only
                    ' RegistrationName is therefore used as the legal name while PartyName keeps
                    ' Firma.
                    If Not String.IsNullOrEmpty(_MF_Settings.RegistrationName) Then
                        .RegistrationName = _MF_Settings.RegistrationName
                    Else
                        .RegistrationName = _MF_Settings.Firma
                    End If

                    ' The legal-entity company ID always carries scheme 0208, also when the
                    ' endpoint above used the NL scheme.
                    .CompanyID = New UnqualifiedDataTypes.IdentifierType With {.Value = _MF_Settings.OndernemingsNummer}
                    .CompanyID.schemeID = "0208"
                    If Not String.IsNullOrEmpty(_MF_Settings.CompanyLegalForm.Trim) Then
                        ' The legal form is stored untrimmed, like RegistrationName above.
                        .CompanyLegalForm.Value = _MF_Settings.CompanyLegalForm
                    End If
                End With
                ' The contact block is written only when both telephone and e-mail are filled.
                ' With only one of them, the supplier has no contact at all.
                If Not String.IsNullOrEmpty(_MF_Settings.Tel.Trim) AndAlso Not String.IsNullOrEmpty(_MF_Settings.eMail.Trim) Then
                    ' Telephone and e-mail are stored untrimmed, as they stand in the settings.
                    .Party.Contact = New UblSharp.CommonAggregateComponents.ContactType
                    If Not String.IsNullOrEmpty(_MF_Settings.Tel.Trim) Then
                        .Party.Contact.Telephone = _MF_Settings.Tel
                    End If
                    If Not String.IsNullOrEmpty(_MF_Settings.eMail.Trim) Then
                        .Party.Contact.ElectronicMail = _MF_Settings.eMail
                    End If
                End If
            End With

            ' The customer party is filled from _CustHeader, except for the endpoint, which may
            ' come from the two stored fields tested below.
            .AccountingCustomerParty = New UblSharp.CommonAggregateComponents.CustomerPartyType()
            With .AccountingCustomerParty
                ' The export mode changes only this account ID on the customer side. Everything
                ' else in the customer party is built the same way for internal and normal
                ' exports.
                If IsInternalExport Then
                    ' Internal exports carry the customer's VeniceID padded to six digits: 42
                    ' becomes "000042".
                    .SupplierAssignedAccountID = _CustHeader.VeniceID.ToString("D6")
                End If
                .Party = New UblSharp.CommonAggregateComponents.PartyType()
                With .Party
                    ' The endpoint value starts as _CustHeader.BTW. The derived branch below keeps
                    ' it, and the stored branch overwrites it.
                    .EndpointID = New UblSharp.UnqualifiedDataTypes.IdentifierType() With {
                        .Value = _CustHeader.BTW}

                    ' A customer endpoint already held in _CustomerPartyEndpoint and
                    ' _CustomerPartySchemeID takes priority over the one derived from _CustHeader.
                    ' Both fields must be non-empty for it to be used.
                    If _CustomerPartyEndpoint <> "" AndAlso _CustomerPartySchemeID <> "" Then
                        ' The stored values replace the derived ones even when _CustHeader has
                        ' changed since they were written back on an earlier export of this
                        ' instance.
                        .EndpointID.Value = _CustomerPartyEndpoint
                        .EndpointID.schemeID = _CustomerPartySchemeID
                    Else
                        ' VAT-registered customers take their EAS code as the scheme. Others get
                        ' 0208, with the BTW value as the identifier.
                        If _CustHeader.IsVat Then
                            ' EAS is used as read. If it is empty, the empty scheme is also
                            ' written back below, so the stored-pair test fails on the next export
                            ' and the pair is derived again; an empty BTW has the same effect
                            ' through the endpoint value.
                            .EndpointID.schemeID = _CustHeader.EAS
                        Else
                            .EndpointID.schemeID = "0208"
                        End If
                        ' The derived pair is written back into these fields. A later export on
                        ' the same instance then takes the branch above with these values until
                        ' the fields are cleared.
                        _CustomerPartyEndpoint = .EndpointID.Value
                        _CustomerPartySchemeID = .EndpointID.schemeID
                    End If

                    ' The customer's PartyName and its legal RegistrationName further down both
                    ' take Naam, so the two names are always the same.
                    .PartyName = New List(Of CommonAggregateComponents.PartyNameType)({New CommonAggregateComponents.PartyNameType With {
                                                                                   .Name = _CustHeader.Naam}})

                    .PostalAddress = New CommonAggregateComponents.AddressType()
                    With .PostalAddress
                        .StreetName = _CustHeader.Adres
                        .PostalZone = _CustHeader.PostCode
                        .CityName = _CustHeader.Stad
                        ' Code10 is written as the customer's country code and declared ISO 3166-1
                        ' alpha-2 on the next line; it is neither checked nor converted.
                        .Country = New CommonAggregateComponents.CountryType() With {
                            .IdentificationCode = _CustHeader.Code10}
                        .Country.IdentificationCode.listID = "ISO3166-1:Alpha2"

                    End With

                    ' The tax scheme is written only for VAT-registered customers; others get no
                    ' PartyTaxScheme.
                    If _CustHeader.IsVat Then
                        ' The company ID here is BTWNummer, a different _CustHeader field from the
                        ' BTW value used for the endpoint, so the two can hold different text.
                        .PartyTaxScheme = {New UblSharp.CommonAggregateComponents.PartyTaxSchemeType()}.ToList
                        With .PartyTaxScheme.Item(0)
                            .CompanyID = New UblSharp.UnqualifiedDataTypes.IdentifierType() With {
                                    .Value = _CustHeader.BTWNummer}
                            .TaxScheme = New CommonAggregateComponents.TaxSchemeType
                            With .TaxScheme
                                .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = "VAT"}
                            End With
                        End With
                    End If

                    ' The customer's legal entity carries only the registration name; no company
                    ' ID or legal form is written for the customer.
                    .PartyLegalEntity = {New UblSharp.CommonAggregateComponents.PartyLegalEntityType()}.ToList
                    With .PartyLegalEntity.Item(0)
                        .RegistrationName = _CustHeader.Naam

                    End With

                    ' Contact must be non-Nothing for Trim. A blank contact leaves the Contact
                    ' element out.
                    If Not String.IsNullOrEmpty(_CustHeader.Contact.Trim) Then
                        ' The contact holds only the name, stored untrimmed; no telephone or
                        ' e-mail is written for the customer.
                        .Contact = New UblSharp.CommonAggregateComponents.ContactType()
                        With .Contact
                            .Name = _CustHeader.Contact
                        End With
                    End If

                End With
            End With

            ' The attachment is optional: when no PDF exists at PdfFilename, the note is built
            ' without one.
            If My.Computer.FileSystem.FileExists(PdfFilename) Then
                ' The Try covers only reading the file and building the reference. If it fails,
                ' the header and parties built so far are dropped together with doc, because the
                ' method returns before any XML is produced.
                Try
                    ' fi is used only for its Name, which supplies the reference ID a few lines
                    ' down.
                    Dim fi As New FileInfo(PdfFilename)
                    ' Exactly one additional document reference is written, and only for this PDF.
                    .AdditionalDocumentReference = {New UblSharp.CommonAggregateComponents.DocumentReferenceType()}.ToList
                    With .AdditionalDocumentReference.Item(0)
                        ' The ID is the file name without its extension. The embedded file name
                        ' drops all spaces, so "Credit note 12.pdf" becomes "Creditnote12.pdf".
                        .ID = Path.GetFileNameWithoutExtension(fi.Name)
                        ' The document type is the fixed text "Creditnote", whatever the attached
                        ' file holds.
                        .DocumentType = "Creditnote"

                        .Attachment = New UblSharp.CommonAggregateComponents.AttachmentType()
                        With .Attachment
                            .EmbeddedDocumentBinaryObject = New UblSharp.UnqualifiedDataTypes.BinaryObjectType()
                            With .EmbeddedDocumentBinaryObject
                                ' Replace removes only the space character; tabs and every other
                                ' character stay in the embedded file name. The reference ID above
                                ' keeps its spaces.
                                .filename = Replace(System.IO.Path.GetFileName(PdfFilename), " ", "")
                                ' The MIME code is always application/pdf, since the only file
                                ' ever attached here is the one at PdfFilename.
                                .mimeCode = "application/pdf"
                                .encodingCode = "Base64"
                                ' The raw bytes are stored here; encodingCode "Base64" declares
                                ' how they appear in the XML.
                                .Value = My.Computer.FileSystem.ReadAllBytes(PdfFilename)
                            End With

                        End With

                    End With
                Catch ex As Exception
                    ' A failed read stops the whole export with error code 1, writes no XML, and
                    ' returns 1.
                    RaiseEvent UBLError(1, ex.Message)
                    ' As on every early return below, the culture is put back first, so the
                    ' caller's thread is not left on InvariantCulture after a failure.
                    Threading.Thread.CurrentThread.CurrentCulture = OriginalCulture
                    Return 1
                End Try
            End If


            ' taxRecords holds one TaxRecord per credit line, with the same ID as that line.
            ' RecalcBTW, the VAT subtotals and the document totals are computed from these records,
            ' not from the lines.
            Dim taxRecords As New List(Of TaxRecord)
            ' lineId numbers the lines from 1 and is shared by every source below. Line IDs
            ' therefore stay unique and without gaps across invoice lines, note lines and
            ' arrangement parts.
            Dim lineId As Integer = 1
            ' Internal export: one line per account number from Acc_UBL_RekNum. Each line has
            ' quantity 1 and carries that account's VAT-inclusive SubTotal.
            If IsInternalExport Then

                ' The command is created once here and receives its connection and parameters
                ' inside the Try below.
                Dim cmdSelect As New SqlCommand

                ' The connection is opened only for this query. The Using closes it both when all
                ' rows are read and when the Catch returns.
                Using localSqlConnection As New SqlConnection(_ConnectionString)
                    Try
                        ' A failed Open lands in the Catch below and is reported with code 99,
                        ' like any other error in this query.
                        localSqlConnection.Open()

                        With cmdSelect
                            .Parameters.Clear()
                            .Connection = localSqlConnection
                            .CommandType = CommandType.StoredProcedure
                            ' Only the first result set of Acc_UBL_RekNum is read, and each row
                            ' must have the columns SubTotal, BTW and RekNum.
                            .CommandText = "dbo.Acc_UBL_RekNum" 'Accounting po
                            .Parameters.Add("@pFactNr", SqlDbType.Int)
                            .Parameters("@pFactNr").Value = FactuurNr

                            ' The reader is closed by its Using before the connection closes. With
                            ' no rows, no line and no tax record is made, so the credit note ends
                            ' up with neither TaxTotal nor monetary totals.
                            Using iR As SqlDataReader = .ExecuteReader()
                                'Tests if in empty 
                                If iR.HasRows Then

                                    ' These are declared once and overwritten on each row; each of
                                    ' them is set again before it is used.
                                    Dim SubTotal, TaxPercentage As Decimal
                                    Dim ReknNum As String

                                    While iR.Read
                                        ' A DBNull in SubTotal, BTW or RekNum makes the conversion
                                        ' throw. The Catch below reports it as error 99 and
                                        ' returns 1.
                                        SubTotal = CDec(iR("SubTotal"))
                                        TaxPercentage = CDec(iR("BTW"))
                                        ReknNum = CStr(iR("RekNum"))

                                        Dim cl As New UblSharp.CommonAggregateComponents.CreditNoteLineType()

                                        With cl
                                            ' The line ID is the current lineId. The tax record
                                            ' added below gets the same value, which is how the
                                            ' adjustment loop after RecalcBTW finds this line
                                            ' again.
                                            .ID = lineId
                                            .CreditedQuantity = New UnqualifiedDataTypes.QuantityType
                                            ' H87 is the UN/ECE Recommendation 20 unit code for a
                                            ' piece; every line this method writes uses it.
                                            .CreditedQuantity.unitCode = "H87" '<unitCode listID="UNECERec20" listAgencyID="6">H87</unitCode>
                                            ' The quantity is always 1 on account lines, so a
                                            ' negative SubTotal shows up only in the line amount.
                                            ' Example: -121.00 at 21% gives quantity 1 and line
                                            ' amount -100.00.
                                            .CreditedQuantity.Value = 1
                                            ' The net line amount comes from the VAT-inclusive
                                            ' subtotal: 121.00 at 21% gives 121 / 1.21 = 100.00,
                                            ' rounded to two decimals. The sign of SubTotal is
                                            ' kept.
                                            .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                    }
                                            ' The account number is read a second time here with
                                            ' ToString and written as the cost code, besides
                                            ' appearing in the item name and description.
                                            .AccountingCostCode = iR("RekNum").ToString()

                                            ' ExclusiveOld repeats the line's division in Double.
                                            ' It must round to the same value as the line amount,
                                            ' because the adjustment loop after RecalcBTW
                                            ' rewrites a line only where Exclusive differs from it.
                                            taxRecords.Add(New TaxRecord With {
                                                                    .ID = lineId,
                                                                    .BTW = TaxPercentage,
                                                                    .Inclusive = SubTotal,
                                                                    .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                    })

                                            .Item = New UblSharp.CommonAggregateComponents.ItemType
                                            With .Item
                                                ' The description list holds a single text entry.
                                                .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                ' "0.##" drops trailing zeros, so 21 prints as "21%"
                                                ' and 5.5 as "5.5%". The same text serves as both
                                                ' name and description.
                                                .Description(0).Value = String.Format("{0} - ({1:0.##}%)", ReknNum, TaxPercentage)
                                                .Name = String.Format("{0} - ({1:0.##}%)", ReknNum, TaxPercentage)
                                                .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                With .ClassifiedTaxCategory(0)
                                                    ' A zero rate gives category Z and any other rate
                                                    ' gives S. The VAT subtotals further down use the
                                                    ' same test, so each line's category matches a
                                                    ' subtotal's category.
                                                    .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                    ' UNCL5305 is the code list the category letters S
                                                    ' and Z belong to.
                                                    .ID.schemeID = "UNCL5305"
                                                    ' Percent takes the rate as read from the row, such
                                                    ' as 21 or 5.5; the VAT subtotal for the same rate
                                                    ' is written later with two decimals.
                                                    .Percent = TaxPercentage
                                                    .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                            .ID = "VAT"
                                                        }
                                                End With
                                            End With

                                            ' Each line gets its own price element, built from the
                                            ' same row as its line amount.
                                            .Price = New UblSharp.CommonAggregateComponents.PriceType
                                            With .Price
                                                ' Peppol does not accept a negative item price, so
                                                ' the price is the absolute net amount and any sign
                                                ' stays in the line amount. Four decimals keep more
                                                ' precision than the line amount: 100 at 21% gives
                                                ' 82.6446.
                                                .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                        .currencyID = "EUR", .Value = Format(Math.Abs(iR("SubTotal")) / (1 + (TaxPercentage / 100)), "n4")
                                                                    }
                                            End With
                                        End With

                                        ' The line is added before lineId is raised, so its ID is
                                        ' still the one its tax record received.
                                        doc.CreditNoteLine.Add(cl)

                                        ' Raising lineId after each line keeps the next ID exactly
                                        ' one higher, with no gaps.
                                        lineId += 1
                                    End While
                                End If
                            End Using

                        End With

                    Catch ex As Exception
                        ' Code 99 carries the message followed by the stack trace on a new line,
                        ' while the PDF failure above sends code 1 with the message only.
                        RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
                        Threading.Thread.CurrentThread.CurrentCulture = OriginalCulture
                        Return 1
                    End Try

                End Using


            Else

                ' Normal export: lines come from the invoice found for FactuurNr, if there is one,
                ' and from every note listed for it.
                Dim TaxPercentage As Decimal
                ' These working values are shared by every invoice and note result set below. Each
                ' row sets the ones it uses before reading them, so no value carries over from one
                ' line to the next.
                Dim Amount As Decimal
                Dim Price As Decimal
                Dim Count As Integer
                Dim SubTotal As Decimal

                ' cl is declared once, but each row assigns a New line to it before filling it, so
                ' every line added to doc is a separate object.
                Dim cl As UblSharp.CommonAggregateComponents.CreditNoteLineType

                ' cmdSelect serves first the invoice-lines query and then the note-lines query;
                ' Parameters.Clear before each use removes the parameters left by the previous
                ' one.
                Dim cmdSelect As New SqlCommand

                ' Invoice ID returned by the procedure. A value of 0 means there is no invoice,
                ' and only note lines are exported.
                Dim InvoiceID As Integer
                ' Sign multiplier applied to every invoice quantity.
                Dim InvoiceSign As Integer

                ' NoteList collects every note first. By default a SqlConnection allows only one
                ' open reader at a time, so the invoice and note queries run only after the reader
                ' of cmdNote is closed; the output parameters also arrive only then.
                Dim NoteList As New List(Of NoteListItem)
                ' NoteSign holds the current note's sign while that note's result sets are read.
                Dim NoteSign As Integer

                ' One connection serves the note list, the invoice lines and every note. Any
                ' exception inside the Try reports code 99, restores the culture and returns 1,
                ' and the Using blocks close the reader and the connection.
                Using localSqlConnection As New SqlConnection(_ConnectionString) 'Retrieve list of Notes

                    Try
                        localSqlConnection.Open()

                        ' cmdNote passes the credit-note number and returns the note rows, and it
                        ' also hands back the invoice ID and its sign through the two output
                        ' parameters below.
                        Dim cmdNote As New SqlCommand
                        With cmdNote
                            .Parameters.Clear()
                            .Connection = localSqlConnection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "dbo.Acc_UBL_InvoiceAndNotesList" 'Accounting po
                            .Parameters.Add("@pFactNr", SqlDbType.Int)
                            .Parameters("@pFactNr").Value = _FactuurNr
                            ' Both output parameters are read only after the reader has been
                            ' closed, further down.
                            .Parameters.Add("@InvoiceID", SqlDbType.Int).Direction = ParameterDirection.Output
                            .Parameters.Add("@InvoiceSign", SqlDbType.Int).Direction = ParameterDirection.Output

                            ' Each row names one note and its sign (Teken). That sign multiplies
                            ' every price on the note.
                            Using iR As SqlDataReader = .ExecuteReader
                                ' With no rows, NoteList stays empty and the whole notes section
                                ' further down is skipped.
                                If iR.HasRows Then
                                    Do While iR.Read
                                        ' Notes are kept in the order the procedure returns them,
                                        ' and their lines are written in that same order.
                                        NoteList.Add(New NoteListItem With {
                                                      .NoteID = iR("NoteID"),
                                                      .Sign = iR("Teken")
                                                      })
                                    Loop
                                End If
                            End Using

                            ' Output parameters of a stored procedure are filled in only after its
                            ' data reader has been closed. These reads must therefore stay after
                            ' the Using block above; inside it the values would not yet be there.
                            ' A DBNull output makes the conversion throw, which the Catch reports
                            ' as error 99.
                            InvoiceID = CType(.Parameters("@InvoiceID").Value, Integer)
                            ' A credited invoice keeps its quantities as they are (multiplier 1).
                            ' Otherwise the sign returned in @InvoiceSign is applied, so -1 turns
                            ' every invoice quantity around.
                            If _IsCreditedInvoice Then
                                ' For a credited invoice the value of @InvoiceSign is never read.
                                InvoiceSign = 1
                            Else
                                ' This sign applies to every invoice row in the three result sets
                                ' below. With -1, a price of 50.00 and quantity 2 become a line
                                ' with quantity -2 and amount -100.00.
                                InvoiceSign = CType(.Parameters("@InvoiceSign").Value, Integer)
                            End If

                        End With

                        ' With InvoiceID 0 no invoice lines are read, and the credit note consists
                        ' of note lines only.
                        If InvoiceID <> 0 Then ' an Invoice
                            With cmdSelect
                                .Parameters.Clear()
                                .Connection = localSqlConnection
                                ' The query is a stored procedure, so only its name goes into
                                ' CommandText.
                                .CommandType = CommandType.StoredProcedure
                                ' Acc_UBL_InvoiceLines is read as up to three result sets in this
                                ' order: articles, rental items, rooms. NextResult only moves
                                ' forward, so this order must match the order in which the
                                ' procedure returns them.
                                .CommandText = "dbo.Acc_UBL_InvoiceLines" 'Accounting po
                                .Parameters.Add("@pInvoiceID", SqlDbType.Int)
                                ' The invoice lines are fetched by the invoice ID from the output
                                ' parameter, not by the credit-note number.
                                .Parameters("@pInvoiceID").Value = InvoiceID

                                Using iR As SqlDataReader = .ExecuteReader
                                    ' HasRows refers to the current result set only. An empty
                                    ' article set still lets NextResult move on to the rental
                                    ' items.
                                    If iR.HasRows Then
                                        Do While iR.Read
                                            ' Price is converted from the row as read; a DBNull in
                                            ' Price makes the conversion throw, which ends in the
                                            ' Catch with code 99.
                                            Price = iR("Price")
                                            ' Count is an Integer, so the conversion rounds a
                                            ' fractional Aantal to a whole number using banker's
                                            ' rounding: 2.5 becomes 2.
                                            Count = iR("Aantal") * InvoiceSign
                                            ' SubTotal is taken before the sign move below, so it
                                            ' keeps the sign of the original price times the
                                            ' signed quantity.
                                            SubTotal = Price * Count
                                            ' A negative price moves its sign to the quantity.
                                            ' Price -10 with quantity 2 becomes price 10 with
                                            ' quantity -2, while Amount and SubTotal both stay
                                            ' -20.
                                            If Price < 0 Then
                                                Count = -Count
                                                Price = -Price
                                            End If
                                            ' The rate is read per row, so one invoice can have
                                            ' lines at several rates, each ending up in its own
                                            ' VAT subtotal.
                                            TaxPercentage = iR("BTW")
                                            cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                            ' After the sign move, Amount equals SubTotal again:
                                            ' price 10 with quantity -2 gives -20.
                                            Amount = Price * Count

                                            With cl
                                                ' The net line amount divides the signed SubTotal by
                                                ' one plus the rate: -24.20 at 21% gives -20.00.
                                                .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                               .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                               }
                                                ' Inclusive is Amount, which here equals SubTotal,
                                                ' so the record and the line amount start from the
                                                ' same signed value.
                                                taxRecords.Add(New TaxRecord With {
                                                                    .ID = lineId,
                                                                    .BTW = TaxPercentage,
                                                                    .Inclusive = Amount,
                                                                    .ExclusiveOld = Math.Round(CDbl(Amount) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                     })
                                                .ID = lineId
                                                .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                    .unitCode = "H87",
                                                                    .Value = Count
                                                                  }

                                                .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                With .Item
                                                    .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                    ' The description starts with the signed count and
                                                    ' two spaces, so quantity -2 reads "-2" followed by
                                                    ' two spaces and the article name.
                                                    .Description(0).Value = String.Format("{0}  {1}", Count, iR("Name1"))
                                                    ' The name holds Name1 alone, without the count.
                                                    .Name = String.Format("{0}", iR("Name1").ToString())


                                                    .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = TaxPercentage
                                                        .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                           .ID = "VAT"
                                                        }
                                                    End With
                                                End With
                                                .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                With .Price
                                                    ' The unit price uses the raw Price column, not the
                                                    ' Price variable, with Abs applied and the rate
                                                    ' removed: -12.10 at 21% gives 10.0000. Because of
                                                    ' Abs, InvoiceSign has no effect on it.
                                                    .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                }
                                                End With
                                            End With


                                            ' The line goes into doc only after its tax record,
                                            ' and lineId is raised right after, so both share this
                                            ' ID.
                                            doc.CreditNoteLine.Add(cl)
                                            lineId += 1

                                        Loop
                                    End If

                                    ' Second result set: rental items. Count is ItemCount, and takes
                                    ' the sign of the total with the invoice sign applied.
                                    If iR.NextResult Then


                                        ' An empty rental set adds no lines, and the room set
                                        ' after it is still read.
                                        If iR.HasRows Then
                                            Do While iR.Read
                                                ' ItemCount is read unsigned; it takes a minus only
                                                ' through the sign move below, when the signed Total
                                                ' is negative.
                                                Count = iR("ItemCount")
                                                ' The rental line's money comes from Total, not from
                                                ' price times ItemCount. Example: Total 30.00 with
                                                ' InvoiceSign -1 gives Amount -30.00, which then
                                                ' becomes 30.00 with a negated count while SubTotal
                                                ' stays -30.00.
                                                Amount = iR("Total") * InvoiceSign
                                                SubTotal = Amount
                                                If Amount < 0 Then
                                                    Amount = -Amount
                                                    Count = -Count
                                                End If
                                                TaxPercentage = iR("BTW")
                                                cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                With cl
                                                    .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                       .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                       }
                                                    ' Inclusive is SubTotal, the signed Total, so the
                                                    ' record keeps the sign that Amount lost above.
                                                    taxRecords.Add(New TaxRecord With {
                                                                  .ID = lineId,
                                                                  .BTW = TaxPercentage,
                                                                  .Inclusive = SubTotal,
                                                                  .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                                         })
                                                    .ID = lineId
                                                    .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                        .unitCode = "H87",
                                                                        .Value = Count
                                                               }

                                                    .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                    With .Item
                                                        .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                        ' TimeFrom supplies both the date ({2}) and the
                                                        ' start time ({3}). "HH" is the 24-hour clock,
                                                        ' so 14:30 prints as 14:30.
                                                        .Description(0).Value = String.Format("{0}  {1} {2:MM/dd/yyyy} {3:HH:mm}-{4:HH:mm}", Count, iR("RentalItemName"),
                                                                                               iR("TimeFrom"), iR("TimeFrom"), iR("TimeTo"))
                                                        ' The name is the rental item name alone, without
                                                        ' the count or the times.
                                                        .Name = String.Format("{0}", iR("RentalItemName").ToString())


                                                        .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                        With .ClassifiedTaxCategory(0)
                                                            .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                            .ID.schemeID = "UNCL5305"
                                                            .Percent = TaxPercentage
                                                            .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                               .ID = "VAT"
                                                            }
                                                        End With

                                                    End With

                                                    .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                    With .Price
                                                        ' The unit price comes from the row's Price column,
                                                        ' apart from the Total that drives the line amount.
                                                        .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                      .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                              }
                                                    End With

                                                    doc.CreditNoteLine.Add(cl)
                                                    lineId += 1

                                                End With
                                            Loop
                                        End If
                                    End If
                                    ' Third result set: rooms, one unit per booking. Count takes
                                    ' the sign of the price with the invoice sign applied.
                                    If iR.NextResult Then
                                        ' An empty room set adds no lines.
                                        If iR.HasRows Then
                                            Do While iR.Read
                                                ' Count starts at 1 for each room row and becomes -1
                                                ' when the signed price is negative.
                                                Count = 1

                                                ' The room's Price column is its whole amount for
                                                ' the booking, with the invoice sign applied.
                                                Amount = iR("Price") * InvoiceSign
                                                SubTotal = Amount
                                                If Amount < 0 Then
                                                    Amount = -Amount
                                                    Count = -Count
                                                End If
                                                TaxPercentage = iR("BTW")
                                                cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                With cl
                                                    .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                              .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                              }

                                                    ' Inclusive is the signed SubTotal, as for the
                                                    ' rental lines above.
                                                    taxRecords.Add(New TaxRecord With {
                                                                            .ID = lineId,
                                                                            .BTW = TaxPercentage,
                                                                            .Inclusive = SubTotal,
                                                                            .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                             })

                                                    .ID = lineId
                                                    .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                               .unitCode = "H87",
                                                                               .Value = Count
                                                                      }

                                                    .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                    With .Item
                                                        .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                        ' The description holds the room name, the number of
                                                        ' persons followed by "p", the date, and the start
                                                        ' and end times.
                                                        .Description(0).Value = String.Format("{0} ({1}p) {2:MM/dd/yyyy} {3:HH:mm}-{4:HH:mm}", iR("RoomName"), iR("Persons"),
                                                                                iR("TimeFrom"), iR("TimeFrom"), iR("TimeTo"))
                                                        .Name = String.Format("{0}", iR("RoomName").ToString())

                                                        .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                        With .ClassifiedTaxCategory(0)
                                                            .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                            .ID.schemeID = "UNCL5305"
                                                            .Percent = TaxPercentage
                                                            .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                               .ID = "VAT"
                                                            }
                                                        End With

                                                    End With

                                                    .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                    With .Price
                                                        .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                              .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                              }
                                                    End With

                                                    doc.CreditNoteLine.Add(cl)

                                                    lineId += 1

                                                End With
                                            Loop
                                        End If

                                    End If
                                End Using
                            End With
                        End If

                        ' Notes are read after the invoice, so their lines follow the invoice
                        ' lines and continue the same numbering.
                        If NoteList.Count > 0 Then ' Notes
                            ' The note lines follow the invoice lines and continue lineId, so
                            ' their IDs pick up where the invoice stopped.
                            With cmdSelect
                                .Parameters.Clear()
                                .Connection = localSqlConnection
                                .CommandType = CommandType.StoredProcedure
                                ' One command serves every note; only @pNoteID changes per note.
                                ' Acc_UBL_NoteLines is read as up to five result sets in this
                                ' order: stays by room type with their arrangement parts,
                                ' articles, rental items, rooms, commission.
                                .CommandText = "dbo.Acc_UBL_NoteLines"
                                ' The parameter is added once, before the loop; each note only
                                ' sets its value.
                                .Parameters.Add("@pNoteID", SqlDbType.Int)

                                ' Each note runs the command again with its own reader, which its
                                ' Using closes before the next note starts.
                                For Each note As NoteListItem In NoteList
                                    .Parameters("@pNoteID").Value = note.NoteID
                                    NoteSign = note.Sign

                                    Using iR As SqlDataReader = .ExecuteReader
                                        ' This HasRows concerns the first result set of the note,
                                        ' the stays.
                                        If iR.HasRows Then
                                            Do While iR.Read
                                                ' The note's sign is applied to the price before
                                                ' anything else. A note with Teken -1 therefore
                                                ' turns all of its amounts around.
                                                Price = iR("Price") * NoteSign
                                                ' The rate read here applies to the stay line only;
                                                ' the arrangement parts below take their own rate
                                                ' columns but reuse this row's Aantal.
                                                TaxPercentage = iR("BTW")
                                                Count = iR("Aantal")
                                                ' Amount and SubTotal are price times quantity:
                                                ' 80.00 with Aantal 3 and note sign -1 gives
                                                ' -240.00.
                                                Amount = Price * Count
                                                SubTotal = Amount
                                                ' SubTotal keeps its sign for the line amount and
                                                ' the tax record. Amount is made non-negative,
                                                ' and the sign moves to Count.
                                                If Amount < 0 Then
                                                    ' Amount becomes non-negative here, but the line
                                                    ' amount and the tax record below use SubTotal,
                                                    ' which keeps the sign.
                                                    Amount = -Amount
                                                    Count = -Count
                                                End If
                                                cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                With cl
                                                    .ID = lineId
                                                    .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                        .unitCode = "H87",
                                                                        .Value = Count
                                                               }
                                                    ' The net stay amount comes from the signed
                                                    ' SubTotal: -240.00 at 6% gives -226.42.
                                                    .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                               .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                               }
                                                    taxRecords.Add(New TaxRecord With {
                                                                    .ID = lineId,
                                                                    .BTW = TaxPercentage,
                                                                    .Inclusive = SubTotal,
                                                                    .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                     })

                                                    .Item = New UblSharp.CommonAggregateComponents.ItemType
                                                    ' The ordinals are looked up by column name on every
                                                    ' row, so Arrid, PriceA, PriceB and PriceC must
                                                    ' exist in this result set even when they hold NULL;
                                                    ' GetOrdinal throws for a missing column.
                                                    Dim ArrOrdinal, PriceBOrdinal, PriceCOrdinal As Integer

                                                    With .Item
                                                        ' Builds a party size such as " (2a 1c)" for 2
                                                        ' adults, 1 child and no babies. It stays empty when
                                                        ' all three counts are 0.
                                                        Dim Persons As String = ""
                                                        If iR("Adults") <> 0 Then Persons &= iR("Adults").ToString() & "a "
                                                        If iR("Childern") <> 0 Then Persons &= iR("Childern").ToString() & "c "
                                                        If iR("Babies") <> 0 Then Persons &= iR("Babies").ToString() & "b "
                                                        ' Trim removes the space left after the last part,
                                                        ' so "2a 1c " becomes "2a 1c" before the parentheses
                                                        ' are added.
                                                        Persons = Persons.Trim
                                                        If Len(Persons) > 0 Then Persons = " (" & Persons & ")"

                                                        .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                        ' Stay dates use yyyy/MM/dd, while rental and room
                                                        ' lines use MM/dd/yyyy. Persons already starts with
                                                        ' a space, so a filled party size follows the dates
                                                        ' after two spaces, and an empty one leaves a single
                                                        ' trailing space.
                                                        .Description(0).Value = String.Format("{0} - {1:yyyy/MM/dd}-{2:yyyy/MM/dd} {3}", iR("Roomtype").ToString(), iR("DateFrom"), iR("DateTo"), Persons)
                                                        ' The name is the room type alone.
                                                        .Name = String.Format("{0}", iR("Roomtype").ToString())

                                                        .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                        With .ClassifiedTaxCategory(0)
                                                            .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                            .ID.schemeID = "UNCL5305"
                                                            .Percent = TaxPercentage
                                                            .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                               .ID = "VAT"
                                                            }
                                                        End With
                                                    End With

                                                    .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                    With .Price
                                                        ' The unit price uses the stay's raw Price column
                                                        ' with Abs, so the note sign does not affect it.
                                                        .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                }
                                                    End With

                                                    doc.CreditNoteLine.Add(cl)
                                                    ' The stay line takes its ID before its arrangement
                                                    ' parts, so parts A, B and C follow it with the next
                                                    ' consecutive IDs.
                                                    lineId += 1

                                                    ' arrangement lines
                                                    ArrOrdinal = iR.GetOrdinal("Arrid")
                                                    ' Arrid decides only whether part A is looked at;
                                                    ' parts B and C are tested further down on their
                                                    ' own.
                                                    If Not iR.IsDBNull(ArrOrdinal) Then
                                                        Dim PriceAOrdinal As Integer = iR.GetOrdinal("PriceA")
                                                        ' A part with a NULL or zero price gives no line.
                                                        If Not iR.IsDBNull(PriceAOrdinal) AndAlso iR("PriceA") <> 0 Then
                                                            ' Part A is priced from PriceA with the note sign
                                                            ' and counted with the stay's Aantal: PriceA 15.00,
                                                            ' Aantal 2 and sign -1 give -30.00, shown as
                                                            ' quantity -2.
                                                            Price = iR("PriceA") * NoteSign
                                                            Count = iR("Aantal")
                                                            Amount = Price * Count
                                                            SubTotal = Amount
                                                            If Amount < 0 Then
                                                                Amount = -Amount
                                                                Count = -Count
                                                            End If
                                                            ' Each part takes its own rate column, so one stay
                                                            ' can spread over several VAT subtotals.
                                                            TaxPercentage = iR("ArrBTWa")
                                                            cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                            With cl
                                                                .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                       .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                       }
                                                                taxRecords.Add(New TaxRecord With {
                                                                            .ID = lineId,
                                                                            .BTW = TaxPercentage,
                                                                            .Inclusive = SubTotal,
                                                                            .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                             })
                                                                .ID = lineId
                                                                .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                            .unitCode = "H87",
                                                                            .Value = Count
                                                                   }

                                                                .Item = New UblSharp.CommonAggregateComponents.ItemType
                                                                With .Item
                                                                    .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                                    ' The four leading spaces and the letter mark this
                                                                    ' line as a part of the stay line above it.
                                                                    .Description(0).Value = String.Format("    {0} (A)", iR("Name"))
                                                                    ' The name holds the part's name without the indent
                                                                    ' and the letter.
                                                                    .Name = String.Format("{0}", iR("Name").ToString())

                                                                    .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                                    With .ClassifiedTaxCategory(0)
                                                                        .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                        .ID.schemeID = "UNCL5305"
                                                                        .Percent = TaxPercentage
                                                                        .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                           .ID = "VAT"
                                                                        }
                                                                    End With
                                                                End With

                                                                .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                                With .Price
                                                                    .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                            .currencyID = "EUR", .Value = Format(Math.Abs(iR("PriceA")) / (1 + (TaxPercentage / 100)), "n4")
                                                                            }
                                                                End With
                                                            End With

                                                            doc.CreditNoteLine.Add(cl)
                                                            lineId += 1
                                                        End If
                                                    End If

                                                    ' PriceB and PriceC are tested on their own, not
                                                    ' under the Arrid check above.
                                                    PriceBOrdinal = iR.GetOrdinal("PriceB")
                                                    If Not iR.IsDBNull(PriceBOrdinal) AndAlso iR("PriceB") <> 0 Then
                                                        ' Part B repeats the calculation of part A with
                                                        ' PriceB and its own rate column ArrBTWb.
                                                        Price = iR("PriceB") * NoteSign
                                                        Count = iR("Aantal")
                                                        Amount = Price * Count
                                                        SubTotal = Amount
                                                        If Amount < 0 Then
                                                            Amount = -Amount
                                                            Count = -Count
                                                        End If
                                                        TaxPercentage = iR("ArrBTWb")
                                                        cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                        With cl
                                                            .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                   .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                   }
                                                            taxRecords.Add(New TaxRecord With {
                                                                        .ID = lineId,
                                                                        .BTW = TaxPercentage,
                                                                        .Inclusive = SubTotal,
                                                                        .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                         })
                                                            .ID = lineId
                                                            .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                        .unitCode = "H87",
                                                                        .Value = Count
                                                               }

                                                            .Item = New UblSharp.CommonAggregateComponents.ItemType
                                                            With .Item
                                                                .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                                ' The letter B marks this indented line as the
                                                                ' second part of the stay above it.
                                                                .Description(0).Value = String.Format("    {0} (B)", iR("Name"))
                                                                .Name = String.Format("{0}", iR("Name").ToString())

                                                                .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                                With .ClassifiedTaxCategory(0)
                                                                    .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                    .ID.schemeID = "UNCL5305"
                                                                    .Percent = TaxPercentage
                                                                    .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                       .ID = "VAT"
                                                                    }
                                                                End With
                                                            End With

                                                            .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                            With .Price
                                                                .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                        .currencyID = "EUR", .Value = Format(Math.Abs(iR("PriceB")) / (1 + (TaxPercentage / 100)), "n4")
                                                                        }
                                                            End With
                                                        End With

                                                        doc.CreditNoteLine.Add(cl)
                                                        lineId += 1
                                                    End If

                                                    PriceCOrdinal = iR.GetOrdinal("PriceC")
                                                    If Not iR.IsDBNull(PriceCOrdinal) AndAlso iR("PriceC") <> 0 Then
                                                        ' Part C repeats the same calculation with PriceC
                                                        ' and its own rate column ArrBTWc.
                                                        Price = iR("PriceC") * NoteSign
                                                        Count = iR("Aantal")
                                                        Amount = Price * Count
                                                        SubTotal = Amount
                                                        If Amount < 0 Then
                                                            Amount = -Amount
                                                            Count = -Count
                                                        End If
                                                        TaxPercentage = iR("ArrBTWc")
                                                        cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                        With cl
                                                            .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                   .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                   }
                                                            taxRecords.Add(New TaxRecord With {
                                                                        .ID = lineId,
                                                                        .BTW = TaxPercentage,
                                                                        .Inclusive = SubTotal,
                                                                        .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                         })
                                                            .ID = lineId
                                                            .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                        .unitCode = "H87",
                                                                        .Value = Count
                                                               }

                                                            .Item = New UblSharp.CommonAggregateComponents.ItemType
                                                            With .Item
                                                                .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                                .Description(0).Value = String.Format("    {0} (C)", iR("Name"))
                                                                .Name = String.Format("{0}", iR("Name").ToString())

                                                                .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                                With .ClassifiedTaxCategory(0)
                                                                    .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                    .ID.schemeID = "UNCL5305"
                                                                    .Percent = TaxPercentage
                                                                    .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                       .ID = "VAT"
                                                                    }
                                                                End With
                                                            End With

                                                            .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                            With .Price
                                                                .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                        .currencyID = "EUR", .Value = Format(Math.Abs(iR("PriceC")) / (1 + (TaxPercentage / 100)), "n4")
                                                                        }
                                                            End With
                                                        End With

                                                        doc.CreditNoteLine.Add(cl)
                                                        lineId += 1
                                                    End If
                                                End With
                                            Loop
                                        End If

                                        ' Second result set of the note: articles, with the same
                                        ' sign handling as the invoice articles.
                                        If iR.NextResult Then
                                            If iR.HasRows Then
                                                Do While iR.Read
                                                    ' The note sign is applied to the price before the
                                                    ' sign move, so a note with sign -1 and a positive
                                                    ' price yields a negative quantity.
                                                    Price = iR("Price") * NoteSign
                                                    Count = iR("Aantal")
                                                    ' SubTotal is taken before the move: price 5.00,
                                                    ' Aantal 4 and sign -1 give -20.00, and the line
                                                    ' then shows price 5.00 with quantity -4.
                                                    SubTotal = Price * Count
                                                    If Price < 0 Then
                                                        Price = -Price
                                                        Count = -Count
                                                    End If
                                                    TaxPercentage = iR("BTW")
                                                    cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                    ' After the move Amount equals SubTotal again, so
                                                    ' the tax record below starts from the signed value.
                                                    Amount = Price * Count

                                                    With cl
                                                        .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                   .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                   }
                                                        taxRecords.Add(New TaxRecord With {
                                                                        .ID = lineId,
                                                                        .BTW = TaxPercentage,
                                                                        .Inclusive = Amount,
                                                                        .ExclusiveOld = Math.Round(CDbl(Amount) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                         })
                                                        .ID = lineId
                                                        .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                        .unitCode = "H87",
                                                                        .Value = Count
                                                                      }

                                                        .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                        With .Item
                                                            .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                            ' The description starts with the signed count, as
                                                            ' on the invoice articles.
                                                            .Description(0).Value = String.Format("{0}  {1}", Count, iR("Name1"))
                                                            .Name = String.Format("{0}", iR("Name1").ToString())

                                                            .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                            With .ClassifiedTaxCategory(0)
                                                                .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                .ID.schemeID = "UNCL5305"
                                                                .Percent = TaxPercentage
                                                                .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                   .ID = "VAT"
                                                                }
                                                            End With
                                                        End With

                                                        .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                        With .Price
                                                            .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                    .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                    }
                                                        End With
                                                    End With

                                                    doc.CreditNoteLine.Add(cl)
                                                    lineId += 1

                                                Loop
                                            End If
                                        End If

                                        ' Third result set of the note: rental items. When Total
                                        ' ends up negative, its sign is moved to Count.
                                        If iR.NextResult Then
                                            If iR.HasRows Then
                                                Do While iR.Read
                                                    ' The note sign applies to Total, which is the
                                                    ' rental line's whole amount.
                                                    Amount = iR("Total") * NoteSign
                                                    ' ItemCount is read unsigned and takes a minus only
                                                    ' through the move below.
                                                    Count = iR("ItemCount")
                                                    SubTotal = Amount
                                                    If Amount < 0 Then
                                                        Amount = -Amount
                                                        Count = -Count
                                                    End If
                                                    TaxPercentage = iR("BTW")
                                                    cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                    With cl
                                                        .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                            .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                            }

                                                        taxRecords.Add(New TaxRecord With {
                                                                                .ID = lineId,
                                                                                .BTW = TaxPercentage,
                                                                                .Inclusive = SubTotal,
                                                                                .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                 })

                                                        .ID = lineId
                                                        .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                          .unitCode = "H87",
                                                                          .Value = Count
                                                                 }

                                                        .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                        With .Item
                                                            .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                            ' The description uses the same layout as the
                                                            ' invoice rental lines.
                                                            .Description(0).Value = String.Format("{0}  {1} {2:MM/dd/yyyy} {3:HH:mm}-{4:HH:mm}", Count, iR("RentalItemName"),
                                                                                                     iR("TimeFrom"), iR("TimeFrom"), iR("TimeTo"))
                                                            .Name = String.Format("{0}", iR("RentalItemName").ToString())

                                                            .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                            With .ClassifiedTaxCategory(0)
                                                                .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                .ID.schemeID = "UNCL5305"
                                                                .Percent = TaxPercentage
                                                                .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                   .ID = "VAT"
                                                                }
                                                            End With
                                                        End With

                                                        .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                        With .Price
                                                            .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                       .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                       }
                                                        End With

                                                        doc.CreditNoteLine.Add(cl)

                                                        lineId += 1

                                                    End With

                                                Loop
                                            End If

                                        End If

                                        ' Fourth result set of the note: rooms, one unit per
                                        ' booking.
                                        If iR.NextResult Then
                                            If iR.HasRows Then
                                                Do While iR.Read
                                                    Amount = iR("Price") * NoteSign
                                                    Count = 1
                                                    ' With Count 1, SubTotal equals Amount; it is taken
                                                    ' before the sign move, so it keeps the sign.
                                                    SubTotal = Amount * CDec(Count)
                                                    If Amount < 0 Then
                                                        Amount = -Amount
                                                        Count = -Count
                                                    End If
                                                    TaxPercentage = iR("BTW")
                                                    cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                    With cl
                                                        .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                                  .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                                  }

                                                        taxRecords.Add(New TaxRecord With {
                                                                                .ID = lineId,
                                                                                .BTW = TaxPercentage,
                                                                                .Inclusive = SubTotal,
                                                                                .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                 })

                                                        .ID = lineId
                                                        .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                                   .unitCode = "H87",
                                                                                   .Value = Count
                                                                          }

                                                        .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                        With .Item
                                                            .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                            ' The description uses the same layout as the
                                                            ' invoice room lines.
                                                            .Description(0).Value = String.Format("{0} ({1}p) {2:MM/dd/yyyy} {3:HH:mm}-{4:HH:mm}", iR("RoomName"), iR("Persons"),
                                                                                    iR("TimeFrom"), iR("TimeFrom"), iR("TimeTo"))
                                                            .Name = String.Format("{0}", iR("RoomName").ToString())

                                                            .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                            With .ClassifiedTaxCategory(0)
                                                                .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                .ID.schemeID = "UNCL5305"
                                                                .Percent = TaxPercentage
                                                                .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                   .ID = "VAT"
                                                                }
                                                            End With

                                                        End With

                                                        .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                        With .Price
                                                            .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                                  .currencyID = "EUR", .Value = Format(Math.Abs(iR("Price")) / (1 + (TaxPercentage / 100)), "n4")
                                                                                  }
                                                        End With

                                                        doc.CreditNoteLine.Add(cl)

                                                        lineId += 1

                                                    End With
                                                Loop
                                            End If

                                        End If

                                        ' Fifth result set of the note: commission. It gives one
                                        ' line with quantity 1, the amount from SubTotal and the
                                        ' fixed name "Commission".
                                        If iR.NextResult Then
                                            If iR.HasRows Then
                                                Do While iR.Read
                                                    ' The commission amount is the SubTotal column with
                                                    ' the note sign applied; this result set is read
                                                    ' without a price column.
                                                    Amount = iR("SubTotal") * NoteSign
                                                    Count = 1
                                                    SubTotal = Amount * CDec(Count)
                                                    If Amount < 0 Then
                                                        Amount = -Amount
                                                        Count = -Count
                                                    End If
                                                    TaxPercentage = iR("BTW")
                                                    cl = New UblSharp.CommonAggregateComponents.CreditNoteLineType
                                                    With cl
                                                        .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {
                                                                    .currencyID = "EUR", .Value = Format(Math.Round(SubTotal / (1 + (TaxPercentage / 100)), 2), "n2")
                                                                   }

                                                        taxRecords.Add(New TaxRecord With {
                                                                                .ID = lineId,
                                                                                .BTW = TaxPercentage,
                                                                                .Inclusive = SubTotal,
                                                                                .ExclusiveOld = Math.Round(CDbl(SubTotal) / (1 + CDbl(TaxPercentage) / 100), 2)
                                                                 })

                                                        .ID = lineId
                                                        .CreditedQuantity = New UnqualifiedDataTypes.QuantityType With {
                                                                          .unitCode = "H87",
                                                                          .Value = Count
                                                                 }

                                                        .Item = New UblSharp.CommonAggregateComponents.ItemType

                                                        With .Item
                                                            .Description = ({New UnqualifiedDataTypes.TextType}).ToList
                                                            ' The description and the name are the fixed word
                                                            ' "Commission" for every commission row; no text
                                                            ' from the row is used.
                                                            .Description(0).Value = "Commission"
                                                            .Name = "Commission"

                                                            .ClassifiedTaxCategory = {New UblSharp.CommonAggregateComponents.TaxCategoryType}.ToList
                                                            With .ClassifiedTaxCategory(0)
                                                                .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(TaxPercentage = 0, "Z", "S")}
                                                                .ID.schemeID = "UNCL5305"
                                                                .Percent = TaxPercentage
                                                                .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType With {
                                                                   .ID = "VAT"
                                                                }
                                                            End With

                                                        End With

                                                        .Price = New UblSharp.CommonAggregateComponents.PriceType
                                                        With .Price
                                                            ' The unit price is the raw SubTotal column with Abs
                                                            ' applied and the rate removed.
                                                            .PriceAmount = New UnqualifiedDataTypes.AmountType With {
                                                                    .currencyID = "EUR", .Value = Format(Math.Abs(iR("SubTotal")) / (1 + (TaxPercentage / 100)), "n4")
                                                                   }
                                                        End With

                                                        doc.CreditNoteLine.Add(cl)

                                                        lineId += 1

                                                    End With

                                                Loop
                                            End If

                                        End If
                                    End Using
                                Next
                            End With
                        End If

                    Catch ex As Exception
                        ' As in the internal branch, code 99 ends the export after the Using
                        ' blocks close the reader and the connection, and no file is written.
                        RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
                        Threading.Thread.CurrentThread.CurrentCulture = OriginalCulture
                        Return 1
                    End Try
                End Using ' - Retrieve list of Notes
            End If ' normal export

            ' Exclusive is not assigned anywhere in this method. The adjustment loop, the VAT
            ' subtotals and the totals below all rely on RecalcBTW having set it for every record
            ' in taxRecords.
            RecalcBTW(taxRecords)

            ' SumInc is the VAT-inclusive total and SumExc the net total. SubAmount adds up the
            ' same values as SumExc. No document-level allowances or charges are written, so the
            ' line total and the tax-exclusive total are equal.
            Dim SumInc As Decimal = 0
            Dim SumExc As Decimal = 0
            Dim SubAmount As Decimal = 0

            ' Each record is visited once, in the order its line was written, both to rewrite a
            ' changed line and to add to the sums.
            For Each taxRec In taxRecords
                ' Exclusive, set by RecalcBTW, is compared with ExclusiveOld, the rounded net
                ' amount computed when the line was built. Only lines whose net amount changed are
                ' rewritten; all others keep the amount they were built with.
                If taxRec.Exclusive <> taxRec.ExclusiveOld Then ' verwerk niet met 2 decimalen, maar zoek exacte enigste factuur regel met De-BTW
                    ' The changed line is found by its ID, which its record shares.
                    Dim line = doc.CreditNoteLine.Find(Function(rl) rl.ID = taxRec.ID)
                    ' The new net amount is formatted to two decimals before it is stored, as the
                    ' line amounts were when they were first written.
                    line.LineExtensionAmount.Value = CDec(taxRec.Exclusive.ToString("n2"))
                End If


                ' Verslag maken
                SumInc += taxRec.Inclusive
                ' SumExc and SubAmount add Exclusive for every record, whether its line was
                ' rewritten or not, while SumInc adds Inclusive.
                SumExc += taxRec.Exclusive
                SubAmount += taxRec.Exclusive
            Next

            ' BTW Groupering

            If taxRecords.Count > 0 Then
                ' One VAT subtotal is built per distinct rate in taxRecords.
                Dim groupTax = taxRecords _
                                .GroupBy(Function(r) r.BTW) _
                                .Select(Function(g) New With {.BTW = g.Key, .SumInclusive = g.Sum(Function(r) r.Inclusive), .SumExclusive = g.Sum(Function(r) r.Exclusive), .Target = g.Sum(Function(r) r.Inclusive) / (1 + (CDec(g.Key) / 100))}) _
                                .ToList

                ' TaxTotal and the monetary totals are written only when taxRecords has records; a
                ' credit note without lines gets neither.
                .TaxTotal = New List(Of CommonAggregateComponents.TaxTotalType)({New CommonAggregateComponents.TaxTotalType()})
                ' The document gets exactly one TaxTotal, holding the overall VAT and one subtotal
                ' per rate.
                With .TaxTotal(0)

                    ' VAT is the inclusive sum minus the exclusive sum, not rate times base.
                    ' Example: lines of 121.00 at 21% and 106.00 at 6% give 227.00 - 200.00 =
                    ' 27.00. The subtotals split this as 21.00 and 6.00. They come from the same
                    ' records, so they add up to this total before each is rounded to two
                    ' decimals.
                    .TaxAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = (SumInc - SumExc).ToString("N2")}

                    .TaxSubtotal = New List(Of CommonAggregateComponents.TaxSubtotalType)
                    For Each taxGroup In groupTax
                        ' One diagnostic line per rate goes to the console under InvariantCulture.
                        ' Target is computed only for this output and is not written into the
                        ' document.
                        Console.WriteLine(String.Format("BTW: {0}, SumInclusive: {1}, SumExclusive: {2}, Target: {3}", taxGroup.BTW, taxGroup.SumInclusive, taxGroup.SumExclusive, taxGroup.Target))
                        ' Example: one line of 10.00 inclusive at 21% with an exclusive amount of
                        ' 8.26 gives a tax of 1.74. Rate times base, 8.26 × 0.21 = 1.7346, would
                        ' round to 1.73. The difference keeps base plus tax equal to the inclusive
                        ' amount.
                        Dim TaxAmnt = taxGroup.SumInclusive - taxGroup.SumExclusive
                        ' LineAmnt is the rate group's summed Exclusive, so the subtotal bases add
                        ' up to SumExc before rounding.
                        Dim LineAmnt = taxGroup.SumExclusive
                        ts = New CommonAggregateComponents.TaxSubtotalType()
                        ts.TaxableAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = LineAmnt.ToString("n2")}
                        ts.TaxAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = TaxAmnt.ToString("n2")}
                        ts.TaxCategory = New UblSharp.CommonAggregateComponents.TaxCategoryType()
                        With ts.TaxCategory
                            ' This must stay the same Z/S test as on the lines; otherwise a
                            ' subtotal would not pair with the categories of its lines.
                            .ID = New UnqualifiedDataTypes.IdentifierType With {.Value = IIf(taxGroup.BTW = 0, "Z", "S")}
                            .ID.schemeID = "UNCL5305"
                            ' The rate is rounded to two decimals: 5.5 becomes 5.50.
                            .Percent = CDec(taxGroup.BTW.ToString("N2"))
                            .TaxScheme = New UblSharp.CommonAggregateComponents.TaxSchemeType()
                            .TaxScheme.ID = "VAT"
                        End With

                        ' Subtotals are added in the order GroupBy meets the rates, which is the
                        ' order in which each rate first appears among the lines.
                        .TaxSubtotal.Add(ts)

                    Next
                End With

                ' The monetary totals are written under the same test as the TaxTotal, so both are
                ' present or both are absent.
                doc.LegalMonetaryTotal = New UblSharp.CommonAggregateComponents.MonetaryTotalType
                With doc.LegalMonetaryTotal
                    ' The line total and the tax-exclusive total come from the same sums, so they
                    ' always print the same value.
                    .LineExtensionAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = SubAmount.ToString("n2")}


                    .TaxExclusiveAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = SumExc.ToString("n2")}
                    ' TaxInclusiveAmount is the sum of the Inclusive values, the amounts read from
                    ' the database, not SumExc plus the rounded VAT.
                    .TaxInclusiveAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = SumInc.ToString("n2")}
                    ' PrepaidAmount is written only when _Paid is nonzero.
                    If _Paid <> 0 Then
                        ' A negative _Paid is written too, since only zero is left out.
                        .PrepaidAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = _Paid.ToString("n2")}
                    End If
                    ' A difference of less than 3 cents between the rounded inclusive total and
                    ' the paid amount goes into PayableRoundingAmount, and 0.00 is left payable.
                    ' Example: total 100.00, paid 99.98 gives rounding -0.02 and payable 0.00, so
                    ' 100.00 - 99.98 - 0.02 = 0. With nothing paid, the full 100.00 is payable and
                    ' no rounding element is written.
                    Dim rounding As Decimal = Math.Round(SumInc, 2) - Math.Round(_Paid, 2)
                    ' Beyond the limit nothing is absorbed: total 100.00 with 50.00 paid gives
                    ' 50.00 payable and no rounding element. The limit also applies when nothing
                    ' is paid and the total is below three cents: 0.02 gives rounding -0.02 and
                    ' payable 0.00.
                    If Math.Abs(rounding) < 0.03 Then
                        .PayableRoundingAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = (-rounding).ToString("n2")}
                        ' Setting rounding to 0 makes the next statement write 0.00 as the payable
                        ' amount.
                        rounding = 0
                    End If

                    ' PayableAmount is the rounded total minus the rounded paid amount. With a
                    ' negative total and nothing paid it stays negative, for example -100.00.
                    .PayableAmount = New UnqualifiedDataTypes.AmountType With {.currencyID = "EUR", .Value = (rounding).ToString("n2")}

                End With ' LegalMonetarytotal
            End If

        End With ' End with doc

        ' This Try covers turning doc into XML and writing the file. A failure here reports code
        ' 99 and returns 2, which sets it apart from the reading failures that return 1.
        Try
            ' From here on, everything runs under the caller's culture again.
            Threading.Thread.CurrentThread.CurrentCulture = OriginalCulture
            ' ConvertToXml runs under the caller's culture, since the assignment just above comes
            ' first.
            Dim xmlString As String = ConvertToXml(doc)
            ' The file name is the prefix plus FactuurNr padded to eight digits, so 1234 gives the
            ' prefix followed by "00001234.xml".
            Dim creditNoteFilePath As String = IO.Path.Combine(_ResultPath, String.Format("{0}{1:00000000}.xml", m_PrefixCreditNote, FactuurNr))

            ' The result folder is created when missing. An existing file with the same name is
            ' overwritten, because append is False.
            If Not IO.Directory.Exists(_ResultPath) Then IO.Directory.CreateDirectory(_ResultPath)
            ' WriteAllText writes the whole string in one call, creating the file or replacing one
            ' of the same name.
            My.Computer.FileSystem.WriteAllText(creditNoteFilePath, xmlString, False)

            ' _ResultingFile is set only after the write succeeds; on failure it keeps its earlier
            ' value.
            _ResultingFile = creditNoteFilePath

        Catch ex As Exception
            ' The culture assignment is the first statement of this Try, so by the time this Catch
            ' runs the caller's culture is already back in place.
            RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
            Return 2
        End Try

        ' Code 0 is returned only after the file has been written and _ResultingFile points to it.
        Return 0

    End Function

End Class
