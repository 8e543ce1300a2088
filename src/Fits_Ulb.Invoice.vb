Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Globalization
Imports UblSharp
Imports UblSharp.CommonAggregateComponents
Imports UblSharp.UnqualifiedDataTypes
Imports System.Data.SqlClient
Partial Public Class Fits_Ulb

#Region "Invoices"
    ''' <summary>
    ''' Builds and writes one UBL invoice. Returns 1 when a database read fails, 2 when the XML
    ''' cannot be written, and 0 otherwise. One is also returned after UBLError(1) when the PDF
    ''' cannot be attached, and in that case no lines are built and no file is written.
    ''' IsInternalExport chooses one line per account number instead of the order, note and rental
    ''' lines.
    ''' </summary>
    Private Function ExportInvoice(IsInternalExport As Boolean) As Integer

        ' Creating an invoice
        Dim invoice As New InvoiceType With
        {
            .UBLVersionID = "2.1",
            .ID = FactuurNr,
            .IssueDate = _FactDate
    }
        ' The caller's culture is saved here so that every return below can put it back. Each
        ' early Return 1 restores it first, and the final write path restores it before
        ' serializing.
        Dim myCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Amounts are formatted with Format/ToString("n2") and turned back into decimals under the
        ' thread culture. The invariant culture keeps the decimal point and group separator the
        ' same both ways, and makes "/" and ":" in the date formats print literally.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' The header DueDate is written only when a due date exists. The same nullable value also
        ' fills PaymentDueDate in the payment means further down, so both appear together or both
        ' are absent.
        If _DueDate.HasValue Then
            invoice.DueDate = _DueDate.Value
        End If
        ' These two identifiers declare the Peppol BIS Billing 3.0 specification and its billing
        ' profile. Receivers check the rest of the document against the rules these identifiers
        ' name.
        invoice.CustomizationID = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
        invoice.ProfileID = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
        ' 381 = credit note
        invoice.InvoiceTypeCode.listID = "UNCL1001"
        ' Every export is typed 380, including one built only from notes. Negative amounts are
        ' carried by signed quantities and line amounts, not by a different type code.
        invoice.InvoiceTypeCode.Value = "380"

        ' EUR is the document currency, and every amount element below sets currencyID "EUR" to
        ' match it.
        invoice.DocumentCurrencyCode.Value = "EUR"
        invoice.DocumentCurrencyCode.listID = "ISO4217"
        ' Parts of the invoice

        'INVOICE REFERENCE 
        If Not String.IsNullOrEmpty(_RefOrder) Then
            ' Only one of BuyerReference and OrderReference is filled. A non-empty order reference
            ' becomes the buyer reference; otherwise a placeholder order reference is written
            ' instead.
            invoice.BuyerReference = _RefOrder
        Else
            invoice.OrderReference = New OrderReferenceType
            ' The placeholder "NA" is written for every invoice that has no _RefOrder, so the
            ' document always carries some reference.
            invoice.OrderReference.ID = "NA"
        End If


        'FIRMA GEGEVENS
        invoice.AccountingSupplierParty = New SupplierPartyType
        With invoice.AccountingSupplierParty
            ' The supplier party is built entirely from _MF_Settings. Nothing in this block reads
            ' the database or the customer header.
            .Party = New PartyType
            ' Endpoint settings win when both are filled. Otherwise a BE company uses the
            ' enterprise number under 0208, and an NL company uses Kvk under 0106. Any other
            ' country keeps the enterprise number with no schemeID.
            If _MF_Settings.SchemeID <> "" AndAlso _MF_Settings.Identification <> "" Then
                .Party.EndpointID = New IdentifierType With {.Value = _MF_Settings.Identification}
                .Party.EndpointID.schemeID = _MF_Settings.SchemeID
            Else
                ' The value is set before the country tests, so below only the schemeID and, for
                ' NL, the value itself need changing.
                .Party.EndpointID = New IdentifierType With {.Value = _MF_Settings.OndernemingsNummer}
                If _MF_Settings.Country = "BE" Then
                    .Party.EndpointID.schemeID = "0208"
                Else
                    If _MF_Settings.Country = "NL" Then
                        .Party.EndpointID.schemeID = "0106"
                        .Party.EndpointID.Value = _MF_Settings.Kvk
                    End If
                End If
            End If

            ' The list holds a single name, so the index 0 used a few lines below always exists.
            .Party.PartyName = New List(Of PartyNameType) From {
                New PartyNameType() With {
                     .Name = _MF_Settings.Firma
                }
            }
            ' A non-blank registration name replaces the trade name here and is also written as
            ' the legal entity's RegistrationName below.
            If Not String.IsNullOrEmpty(_MF_Settings.RegistrationName.Trim) Then
                ' Only this trade-name entry is replaced. Firma is still used below as the
                ' RegistrationName of the legal entity when RegistrationName is empty.
                .Party.PartyName(0).Name = _MF_Settings.RegistrationName
            End If

            ' Street, postal zone and city are copied as stored. No field is split, trimmed or
            ' checked here.
            .Party.PostalAddress = New AddressType()
            .Party.PostalAddress.StreetName = _MF_Settings.Adres
            .Party.PostalAddress.PostalZone = _MF_Settings.Postcode
            .Party.PostalAddress.CityName = _MF_Settings.Stad
            ' The supplier country is the company's VAT country from the settings.
            .Party.PostalAddress.Country = New CountryType() With {
                .IdentificationCode = _MF_Settings.Country
            }
            .Party.PostalAddress.Country.IdentificationCode.listID = "ISO3166-1:Alpha2"

            ' One tax scheme entry carries the supplier's BTWNummer under the "VAT" scheme. It is
            ' written for every supplier country.
            .Party.PartyTaxScheme = New List(Of PartyTaxSchemeType) From {
                New PartyTaxSchemeType()
            }

            With .Party.PartyTaxScheme(0)
                .CompanyID = New IdentifierType With {.Value = _MF_Settings.BTWNummer}

                .TaxScheme = New TaxSchemeType() With {
                    .ID = New IdentifierType With {.Value = "VAT"}
                }
            End With
            ' There is one legal entity entry. Its CompanyID is the enterprise number even when
            ' the endpoint above uses Kvk or the endpoint from settings.
            .Party.PartyLegalEntity = New List(Of PartyLegalEntityType) From {
                New PartyLegalEntityType()
            }
            With .Party.PartyLegalEntity(0)
                If Not String.IsNullOrEmpty(_MF_Settings.RegistrationName) Then
                    .RegistrationName = _MF_Settings.RegistrationName
                Else
                    .RegistrationName = _MF_Settings.Firma
                End If
                ' OndernemingsNummer is used here unconditionally, so it must be filled even for a
                ' supplier whose endpoint comes from elsewhere.
                .CompanyID = New IdentifierType With {.Value = _MF_Settings.OndernemingsNummer}
                ' The legal entity scheme is fixed at 0208 for every supplier country.
                .CompanyID.schemeID = "0208"
                If Not String.IsNullOrEmpty(_MF_Settings.CompanyLegalForm.Trim) Then
                    ' The legal form is written only when it holds more than whitespace, but the
                    ' stored value is written untrimmed.
                    .CompanyLegalForm.Value = _MF_Settings.CompanyLegalForm
                End If
            End With
            ' A Contact element is created only when a phone number or an e-mail address is
            ' present, so no empty contact is written.
            If Not String.IsNullOrEmpty(_MF_Settings.Tel.Trim) OrElse Not String.IsNullOrEmpty(_MF_Settings.eMail.Trim) Then

                ' Contact is created once, so the phone and e-mail checks below can each fill
                ' their own field. Either field may stay unset.
                .Party.Contact = New ContactType()
                If Not String.IsNullOrEmpty(_MF_Settings.Tel.Trim) Then
                    .Party.Contact.Telephone = _MF_Settings.Tel
                End If
                If Not String.IsNullOrEmpty(_MF_Settings.eMail.Trim) Then
                    .Party.Contact.ElectronicMail = _MF_Settings.eMail
                End If
            End If

        End With
        ' FIRMA GEGEVENS

        '-------------------------------------------------------------------------------------

        'KLANT GEGEVENS
        invoice.AccountingCustomerParty = New CustomerPartyType
        With invoice.AccountingCustomerParty
            If IsInternalExport Then
                ' Only internal exports carry the account ID, zero-padded to six digits, e.g. 42
                ' becomes "000042".
                .SupplierAssignedAccountID = _CustHeader.VeniceID.ToString("D6")
            End If
            ' Customer data comes only from _CustHeader, except the endpoint, which may come from
            ' the two cached fields.
            .Party = New PartyType
            ' The endpoint starts as the header's BTW value. When the cache is already filled, the
            ' Else branch overwrites both the value and the scheme.
            .Party.EndpointID = New IdentifierType With {.Value = _CustHeader.BTW}
            ' The customer endpoint is worked out once and cached in these two fields. Later calls
            ' on the same instance reuse it even when _CustHeader changes, unless both fields are
            ' cleared first.
            If _CustomerPartyEndpoint = "" OrElse _CustomerPartySchemeID = "" Then
                If _CustHeader.IsVat Then
                    ' VAT-registered customers take their scheme from EAS. All others fall back to
                    ' 0208.
                    .Party.EndpointID.schemeID = _CustHeader.EAS
                Else
                    ' On first computation a customer that is not VAT-registered always gets 0208,
                    ' whatever its country.
                    .Party.EndpointID.schemeID = "0208"
                End If
                ' Both cache fields are written together from what was just placed on the
                ' endpoint. The test above uses OrElse, so if either field is empty on a later
                ' call, both are worked out again.
                _CustomerPartyEndpoint = .Party.EndpointID.Value
                _CustomerPartySchemeID = .Party.EndpointID.schemeID
            Else
                ' The cached value replaces the BTW value set a few lines above, so the header's
                ' BTW is not used for this party on a cached call.
                .Party.EndpointID.Value = _CustomerPartyEndpoint
                .Party.EndpointID.schemeID = _CustomerPartySchemeID

            End If
            .Party.PartyName = New List(Of PartyNameType) From {
               New PartyNameType() With {
                   .Name = _CustHeader.Naam
               }
           }
            ' The customer address follows the supplier layout: street, postal zone, city and
            ' country, each copied untrimmed from the header.
            .Party.PostalAddress = New AddressType()
            With .Party.PostalAddress
                .StreetName = _CustHeader.Adres
                .PostalZone = _CustHeader.PostCode
                .CityName = _CustHeader.Stad
                ' Code10 goes straight into the country identification code with no mapping.
                .Country = New CountryType() With {
                    .IdentificationCode = _CustHeader.Code10
                }
                ' The listID declares ISO 3166 alpha-2, so Code10 must hold a two-letter country
                ' code.
                .Country.IdentificationCode.listID = "ISO3166-1:Alpha2"
            End With

            ' A tax scheme with a VAT number is written only for VAT-registered customers.
            If _CustHeader.IsVat Then
                ' A customer that is not VAT-registered gets no PartyTaxScheme at all, rather than
                ' an empty one.
                .Party.PartyTaxScheme = New List(Of PartyTaxSchemeType) From {
                    New PartyTaxSchemeType()
                }
                With .Party.PartyTaxScheme(0)
                    ' The VAT number written here is BTWNummer. This is a different header field
                    ' from the BTW value used for the endpoint.
                    .CompanyID = New IdentifierType With {
                        .Value = _CustHeader.BTWNummer
                }

                    .TaxScheme = New TaxSchemeType With {
                        .ID = New IdentifierType With {
                            .Value = "VAT"
                        }
                }
                End With
            End If
            ' The legal entity is always written. It carries only the customer name, with no
            ' company ID.
            .Party.PartyLegalEntity = New List(Of PartyLegalEntityType) From {
               New PartyLegalEntityType()
           }
            With .Party.PartyLegalEntity(0)
                .RegistrationName = _CustHeader.Naam
            End With
            ' The contact element is created only for a non-blank contact name, and it holds that
            ' name alone, with no phone or e-mail.
            If Not String.IsNullOrEmpty(_CustHeader.Contact.Trim) Then
                .Party.Contact = New ContactType()
                With .Party.Contact
                    .Name = _CustHeader.Contact
                End With
            End If

        End With

        '-------------------------------------------------------------------------------------

        ' Payment information
        invoice.PaymentMeans = New List(Of PaymentMeansType) From {
    New PaymentMeansType()
}

        ' One payment means entry describes the whole payment: the means code, the due date, an
        ' optional payment ID, and the payee account with its bank.
        With invoice.PaymentMeans(0)
            ' The code value is taken from the UNCL4461 list named in listID. A different payment
            ' method means a different value here.
            .PaymentMeansCode = New CodeType With {.listID = "UNCL4461", .Value = 31}

            ' _DueDate is nullable; an empty one boxes to Nothing. When a due date exists, it is
            ' written as the payment due date.
            If Not IsNothing(_DueDate) Then

                .PaymentDueDate = _DueDate.Value
            End If
            ' The channel text matches the "IBAN" scheme used for the payee account ID below.
            .PaymentChannelCode = "IBAN"
            ' A payment ID is written only when _OGM is non-empty.
            If _OGM <> "" Then
                ' The single payment ID is _OGM exactly as stored, with no reformatting.
                .PaymentID = New List(Of IdentifierType) From {New IdentifierType With {.Value = _OGM}}
            End If

            .PayeeFinancialAccount = New FinancialAccountType
            With .PayeeFinancialAccount
                ' _IBAN is written as stored under scheme "IBAN". Nothing here checks its format.
                .ID = New IdentifierType With {.schemeID = "IBAN", .Value = _IBAN}
            End With
            ' The BIC sits two levels below the account, so the branch and the institution objects
            ' must each be created before the ID can be set.
            .PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
            .PayeeFinancialAccount.FinancialInstitutionBranch.FinancialInstitution = New FinancialInstitutionType
            .PayeeFinancialAccount.FinancialInstitutionBranch.FinancialInstitution.ID = New IdentifierType With {
            .schemeID = "BIC", .Value = _BIC
        }
        End With

        ' Prepayments
        Using DbConnection = New SqlClient.SqlConnection(_ConnectionString)
            ' The prepayment query runs on its own connection, opened and closed inside this
            ' Using, before any invoice line is built.
            Dim prepayCmd As New SqlClient.SqlCommand
            Try
                ' Open is inside the Try, so a connection failure takes the same path as a failing
                ' query: UBLError 99 and a return of 1.
                DbConnection.Open()
                With prepayCmd
                    .Parameters.Clear()
                    .Connection = DbConnection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "dbo.Acc_UBL_Prepayments"
                    ' The procedure is called with the note/invoice ID and the _IsInvoice flag.
                    ' AddWithValue takes each parameter's SQL type from the field's value.
                    .Parameters.AddWithValue("@pNoteInvoiceID", _NoteInvoiceID)
                    .Parameters.AddWithValue("@pIsInvoice", _IsInvoice)

                    ' The reader is disposed inside the connection's Using, so it closes before
                    ' the connection does.
                    Using myReader = .ExecuteReader()
                        ' Without rows PrepaidPayment stays unset rather than empty. Payment IDs
                        ' count from 1 in the order the procedure returns the rows.
                        If myReader.HasRows Then
                            invoice.PrepaidPayment = New List(Of PaymentType)
                            ' paymentNr starts at 1 on every call, so prepayment IDs run 1, 2, 3
                            ' within this invoice only.
                            Dim paymentNr As Integer = 1
                            Do While myReader.Read()
                                Dim payment As New PaymentType
                                ' The payment ID is this running number; it is not read from the
                                ' database.
                                payment.ID = paymentNr
                                ' A null Date leaves ReceivedDate unset instead of failing the
                                ' export.
                                If Not IsDBNull(myReader("Date")) Then
                                    payment.ReceivedDate = CDate(myReader("Date"))
                                End If
                                ' Format with "n2" gives a two-decimal string, e.g. 250 becomes
                                ' "250.00". That string is turned back into the decimal amount
                                ' under the invariant culture set at the start.
                                payment.PaidAmount = New AmountType() With {
                                    .currencyID = "EUR",
                                    .Value = Format(myReader("Payment"), "n2")
                                }
                                ' Prepayments are added in the order the reader returns them;
                                ' nothing sorts or merges them.
                                invoice.PrepaidPayment.Add(payment)
                                paymentNr += 1
                            Loop
                        End If
                    End Using
                End With
            Catch ex As Exception
                ' Any database failure stops the export before lines are built: UBLError 99 is
                ' raised and 1 is returned, and no file is written.
                RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
                ' The culture is reset before returning because the invariant culture set at the
                ' start would otherwise stay on the calling thread.
                Thread.CurrentThread.CurrentCulture = myCulture
                ' Returning from inside the Using still disposes the connection, so this path
                ' leaves no connection open.
                Return 1
            End Try
        End Using

        ' The payment terms carry one fixed English note. Nothing from the customer or the invoice
        ' changes it.
        invoice.PaymentTerms = New List(Of PaymentTermsType) From {
    New PaymentTermsType()
}

        With invoice.PaymentTerms(0)

            .Note = New List(Of TextType) From {
    New TextType()
}
            ' This replaces the empty TextType created just above with the fixed note text.
            .Note(0) = "Payment terms according to the general terms and conditions."

        End With

        ' A missing PDF is not an error; the invoice is written without an attachment.
        If My.Computer.FileSystem.FileExists(PdfFilename) Then
            Try
                ' FileInfo is used only for the name that becomes the reference ID. The bytes are
                ' read again by path further down.
                Dim pdfInfo As New FileInfo(PdfFilename)
                ' The list holds exactly one document reference, the PDF.
                invoice.AdditionalDocumentReference = New List(Of DocumentReferenceType) From {
    New DocumentReferenceType
                        }
                With invoice.AdditionalDocumentReference(0)
                    ' The reference ID keeps the file name as-is, while the embedded filename
                    ' drops its spaces, e.g. "Invoice 12.pdf" becomes "Invoice12.pdf".
                    .ID = Path.GetFileNameWithoutExtension(pdfInfo.Name)
                    ' The document type is the same fixed text for every export.
                    .DocumentType = "CommercialInvoice"
                    .Attachment = New AttachmentType
                    With .Attachment
                        .EmbeddedDocumentBinaryObject = New BinaryObjectType()
                        .EmbeddedDocumentBinaryObject.filename = Replace(Path.GetFileName(PdfFilename), " ", "")
                        ' mimeCode, encodingCode and filename all describe the same bytes that are
                        ' stored in Value a few lines down.
                        .EmbeddedDocumentBinaryObject.mimeCode = "application/pdf"
                        .EmbeddedDocumentBinaryObject.encodingCode = "Base64"
                        ' The PDF bytes are stored here and written as Base64 when serialized,
                        ' matching encodingCode.
                        .EmbeddedDocumentBinaryObject.Value = My.Computer.FileSystem.ReadAllBytes(PdfFilename)

                    End With
                End With
            Catch ex As Exception
                ' Error code 1 separates an attachment failure from database and write failures,
                ' which raise 99.
                RaiseEvent UBLError(1, ex.Message)
                Thread.CurrentThread.CurrentCulture = myCulture
                ' Returning here produces no lines, totals or file, even though the header,
                ' parties and payment data are already built.
                Return 1
            End Try
        End If


        ' InvoiceLine
        Dim lineId = 1
        ' Each TaxRecord shares its ID with exactly one invoice line. The recalculation and total
        ' steps at the end depend on that pairing.
        Dim NewTaxRecords As New List(Of TaxRecord)

        ' Internal exports take lines only from Acc_UBL_RekNum. The Else branch reads order lines
        ' and notes instead, and the two sources never mix in one export.
        If IsInternalExport Then

            Dim cmd As New SqlClient.SqlCommand

            Using DbConnection = New SqlClient.SqlConnection(_ConnectionString)
                ' Returning 1 from the Catch inside this Using still closes the connection.
                Try
                    DbConnection.Open()

                    With cmd
                        .Parameters.Clear()
                        .Connection = DbConnection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "dbo.Acc_UBL_RekNum"

                        ' The parameter is typed Int and filled from FactuurNr, so the invoice
                        ' number must fit in a 32-bit integer.
                        .Parameters.Add("@pFactNr", SqlDbType.Int)
                        .Parameters("@pFactNr").Value = FactuurNr

                        Using myReader = .ExecuteReader()
                            ' With no rows, no lines and no tax records are added. The totals
                            ' block at the end is then skipped because the record list is empty.
                            If myReader.HasRows Then
                                Dim subtotal As Decimal
                                Dim btw As Decimal
                                Dim rekNum As String
                                Do While myReader.Read()
                                    ' SubTotal is divided by (1 + rate) below, so it is read as a
                                    ' VAT-inclusive amount per account number and rate.
                                    subtotal = myReader.Item("SubTotal")
                                    btw = myReader.Item("BTW")
                                    ' rekNum feeds only the name and description texts.
                                    ' AccountingCostCode reads the column again through ToString.
                                    rekNum = myReader.Item("RekNum")
                                    '-------------------------------------------------------
                                    ' For each product sold
                                    Dim invoiceLine = New InvoiceLineType
                                    ' lineId starts at 1 and is shared with the tax records, so
                                    ' the first internal line and its record both get ID 1.
                                    invoiceLine.ID = lineId
                                    ' Every line uses the same unit code. Internal lines always
                                    ' have quantity 1, with the whole amount in the price.
                                    invoiceLine.InvoicedQuantity = New QuantityType With {.unitCode = "H87"}

                                    ' Quantity 1 is fixed whatever the sign of the subtotal.
                                    invoiceLine.InvoicedQuantity.Value = 1

                                    ' Example: a SubTotal of 121.00 at 21% gives 121 / 1.21 =
                                    ' 100.00, and at 6% a SubTotal of 106.00 gives 100.00.
                                    invoiceLine.LineExtensionAmount = New AmountType() With {
                                        .currencyID = "EUR",
                                        .Value = Format(Math.Round(subtotal / (1 + (btw / 100)), 2), "n2")
                                    }

                                    ' The account number appears in AccountingCostCode as well as
                                    ' in the item name and description.
                                    invoiceLine.AccountingCostCode = myReader.Item("RekNum").ToString
                                    ' ExclusiveOld holds exactly the amount written to the line,
                                    ' so a later change made by RecalcBTW can be detected.
                                    NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = subtotal, .ExclusiveOld = Math.Round(subtotal / (1 + (btw / 100.0)), 2)})
                                    ' Item (service) information
                                    invoiceLine.Item = New ItemType()

                                    With invoiceLine.Item
                                        .Description = New List(Of TextType) From {New TextType()}
                                        ' "0.##" drops trailing zeros, so a rate of 21.00 prints
                                        ' "21" and 5.50 prints "5.5". The text becomes the account
                                        ' number followed by " - (21%)".
                                        .Description(0).Value = $"{rekNum} - ({btw.ToString("0.##")}%)"
                                        .Name.Value = $"{rekNum} - ({btw.ToString("0.##")}%)"
                                        .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}
                                        With .ClassifiedTaxCategory(0)
                                            ' A zero rate gives category Z and any other rate S.
                                            ' The subtotal grouping applies the same rule.
                                            .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                            ' UNCL5305 is the code list that the Z and S category
                                            ' values come from, on every line and subtotal in this
                                            ' export.
                                            .ID.schemeID = "UNCL5305"
                                            ' Percent is the rate as read, unrounded. Only the
                                            ' subtotal percent at the end is rounded to two
                                            ' decimals.
                                            .Percent = btw
                                            .TaxScheme = New TaxSchemeType With {
                                        .ID = New IdentifierType() With {.Value = "VAT"}
                                    }
                                        End With
                                    End With
                                    invoiceLine.Price = New PriceType()

                                    With invoiceLine.Price
                                        ' The unit price is the absolute SubTotal divided by (1 +
                                        ' rate), to four decimals. For example, 121.00 at 21%
                                        ' gives "100.0000". The quantity stays 1, and only the
                                        ' line amount carries a negative sign.
                                        .PriceAmount = New AmountType() With {
                                            .currencyID = "EUR",
                                            .Value = Format(Math.Abs(myReader.Item("SubTotal")) / (1 + (btw / 100)), "n4")
                                        }
                                    End With
                                    ' Lines are added in reader order, which is also the order of
                                    ' their IDs.
                                    invoice.InvoiceLine.Add(invoiceLine)
                                    ' lineId is raised only after both the line and its record
                                    ' have used it, which keeps the two in step.
                                    lineId += 1
                                Loop
                            End If
                        End Using
                    End With
                Catch ex As Exception
                    RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
                    ' This is the same early exit as for a prepayment failure: the culture is
                    ' restored, the Using closes the connection, and no file is written.
                    Thread.CurrentThread.CurrentCulture = myCulture
                    Return 1
                End Try
            End Using

        Else


            ' create one line for each item on the order. 

            Dim myCmd As New SqlClient.SqlCommand
            ' invoiceID and InvoiceSign come from output parameters of the note-list procedure.
            ' InvoiceSign multiplies the amounts of the order lines, while note lines use each
            ' note's own sign.
            Dim invoiceID As Integer
            Dim InvoiceSign As Integer
            ' One variable is reused, but each row assigns a New InvoiceLineType before filling
            ' it, so every line added to the invoice is a separate object.
            Dim invoiceLine As InvoiceLineType
            ' btw, totalActual, itemPriceExclusive and itemCount are scratch values shared by all
            ' result sets. Every row assigns them before use, so nothing carries over from one row
            ' to the next.
            Dim btw, totalActual As Decimal
            Dim itemPriceExclusive As Decimal
            Dim itemCount As Integer
            ' noteList is filled completely before any line is read. The note procedure then runs
            ' once per collected note, after the order lines.
            Dim noteList As New List(Of NoteListItem)
            Dim sign As Integer
            ' One connection serves the note list, the order lines and all note lines. Each reader
            ' is closed before the next command runs on this connection.
            Using DbConnection = New SqlClient.SqlConnection(_ConnectionString)
                Try
                    DbConnection.Open()
                    Dim myCommand As New SqlClient.SqlCommand
                    With myCommand
                        .Parameters.Clear()
                        .Connection = DbConnection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "dbo.Acc_UBL_InvoiceAndNotesList"

                        .Parameters.Add("@pFactNr", SqlDbType.Int)
                        ' The invoice number selects both the order invoice, through the InvoiceID
                        ' output, and the notes returned as rows.
                        .Parameters("@pFactNr").Value = _FactuurNr
                        ' Both outputs come back together with the note list. An InvoiceID of 0
                        ' means only note lines are exported.
                        .Parameters.Add("@InvoiceID", SqlDbType.Int).Direction = ParameterDirection.Output
                        .Parameters.Add("@InvoiceSign", SqlDbType.Int).Direction = ParameterDirection.Output

                        ' Each returned row becomes one noteList entry. An empty result leaves the
                        ' list empty, and the note section further down is skipped.
                        Using myReader = .ExecuteReader()
                            If myReader.HasRows Then
                                Do While myReader.Read()
                                    ' Teken is the sign applied to every amount of that note,
                                    ' usually 1 or -1.
                                    noteList.Add(New NoteListItem With {.NoteID = myReader("NoteID"), .Sign = myReader("Teken")})
                                Loop
                            End If
                        End Using
                        ' Output parameters are filled only once this call's reader is closed.
                        ' These reads must stay after the End Using; inside it the parameters
                        ' would not yet hold the procedure's values.
                        invoiceID = .Parameters("@InvoiceID").Value
                        ' With -1, every Price and Total read for order lines becomes negative;
                        ' with 1 they are used unchanged.
                        InvoiceSign = .Parameters("@InvoiceSign").Value
                    End With
                    ' Zero means there is no order invoice to export, so only the note section
                    ' adds lines.
                    If invoiceID <> 0 Then
                        With myCmd
                            .Parameters.Clear()
                            .Connection = DbConnection
                            .CommandType = CommandType.StoredProcedure
                            ' This procedure is read through up to three result sets in turn; the
                            ' first set is products.
                            .CommandText = "dbo.Acc_UBL_InvoiceLines"

                            .Parameters.Add("@pInvoiceID", SqlDbType.Int)
                            .Parameters("@pInvoiceID").Value = invoiceID


                            Using myReader = .ExecuteReader()
                                If myReader.HasRows Then

                                    ' Price is multiplied by InvoiceSign and later divided by (1 +
                                    ' rate), so it is read as a signed VAT-inclusive unit price.
                                    Do While myReader.Read()
                                        ' For each product sold
                                        itemPriceExclusive = myReader.Item("Price") * InvoiceSign
                                        ' Aantal is the unsigned count. Its sign changes only when
                                        ' the signed price is negative.
                                        itemCount = myReader.Item("Aantal")

                                        btw = myReader.Item("BTW")
                                        invoiceLine = New InvoiceLineType

                                        ' The line total is computed before itemCount is negated.
                                        ' Computed afterwards, a negative price times a negative
                                        ' count would make the total positive.
                                        Dim taxLineTotal = itemPriceExclusive * itemCount
                                        ' The sign moves onto the quantity and the line amount,
                                        ' and the unit price stays positive. Example: Price -10,
                                        ' Aantal 2, 21% gives quantity -2, a line amount of
                                        ' -20/1.21 = -16.53 and a price of 8.2645, so quantity ×
                                        ' price matches the line amount.
                                        If itemPriceExclusive < 0 Then
                                            itemCount = -itemCount
                                        End If
                                        ' The line amount uses the signed total, so it agrees with
                                        ' the record added next.
                                        invoiceLine.LineExtensionAmount = New AmountType() With {
                                           .currencyID = "EUR",
                                           .Value = Format(Math.Round(taxLineTotal / (1 + (btw / 100)), 2), "n2")
                                       }
                                        ' The tax record keeps the signed total (-20 in the
                                        ' example above), so the line and its record carry the
                                        ' same sign when RecalcBTW adjusts amounts and when the
                                        ' totals are summed.
                                        NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = taxLineTotal, .ExclusiveOld = Math.Round(taxLineTotal / (1 + (btw / 100.0)), 2)})

                                        ' The line gets the same lineId as the record added just
                                        ' above; both use the value from before the increment at
                                        ' the end of the row.
                                        invoiceLine.ID = lineId
                                        invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87"}

                                        ' The quantity written is the count after any negation,
                                        ' e.g. -2 in the example above.
                                        invoiceLine.InvoicedQuantity.Value = itemCount

                                        invoiceLine.Item = New ItemType()

                                        With invoiceLine.Item
                                            .Description = New List(Of TextType) From {New TextType()}
                                            ' The description starts with that signed count and
                                            ' two spaces, then Name1, e.g. "-2  " followed by the
                                            ' product name.
                                            .Description(0).Value = $"{itemCount}  {myReader.Item("Name1")}"
                                            .Name = $"{myReader.Item("Name1")}"
                                            .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                            With .ClassifiedTaxCategory(0)
                                                ' IIf evaluates both branches, which is harmless
                                                ' here because both are string constants.
                                                .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                .ID.schemeID = "UNCL5305"
                                                .Percent = btw
                                                .TaxScheme = New TaxSchemeType With {
                                                    .ID = New IdentifierType() With {.Value = "VAT"}
                                                }
                                            End With
                                        End With
                                        invoiceLine.Price = New PriceType()

                                        With invoiceLine.Price
                                            ' The price uses the raw Price column, not the signed
                                            ' value, and Abs keeps it positive, so InvoiceSign
                                            ' never reaches the unit price.
                                            .PriceAmount = New AmountType() With {
                                            .currencyID = "EUR",
                                            .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                        }
                                        End With

                                        invoice.InvoiceLine.Add(invoiceLine)
                                        lineId += 1
                                    Loop
                                End If
                                ' Debug.Print writes only in debug builds. The labels show which
                                ' result set is read next.
                                Debug.Print("Hires")
                                ' Acc_UBL_InvoiceLines must return its result sets in this order:
                                ' products, hires, then rentals. Once NextResult returns False,
                                ' each later check also finds no set.
                                If myReader.NextResult Then
                                    ' Each set is checked with HasRows separately, so an empty
                                    ' hire set still lets the rental set after it be read.
                                    If myReader.HasRows Then

                                        ' In this set Total is already a line total. It is signed
                                        ' and split by the rate directly, and the quantity is
                                        ' ItemCount as returned, without the negation used in the
                                        ' note sets.
                                        Do While myReader.Read()
                                            ' For each product sold
                                            totalActual = myReader.Item("Total") * InvoiceSign
                                            btw = myReader.Item("BTW")
                                            itemCount = myReader.Item("ItemCount")

                                            invoiceLine = New InvoiceLineType
                                            invoiceLine.LineExtensionAmount = New AmountType() With {
                                               .currencyID = "EUR",
                                               .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                            }
                                            ' Example: a Total of 60.50 at 21% with InvoiceSign 1
                                            ' gives a line amount of 50.00 and a record with
                                            ' Inclusive 60.50.
                                            NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                            invoiceLine.ID = lineId
                                            invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87"}
                                            invoiceLine.InvoicedQuantity.Value = itemCount


                                            invoiceLine.Item = New ItemType()
                                            With invoiceLine.Item
                                                .Description = New List(Of TextType) From {New TextType()}
                                                ' "HH" is the 24-hour clock, so a 14:30 start prints
                                                ' as 14:30. MM/dd/yyyy puts the month first.
                                                .Description(0).Value = $"{itemCount}  {myReader.Item("RentalItemName")} {myReader.Item("TimeFrom"):MM/dd/yyyy} {myReader.Item("TimeFrom"):HH:mm}-{myReader.Item("TimeTo"):HH:mm}"
                                                .Name = $" {myReader.Item("RentalItemName")}"
                                                .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                With .ClassifiedTaxCategory(0)
                                                    .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                    .ID.schemeID = "UNCL5305"
                                                    .Percent = btw
                                                    .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                End With
                                            End With
                                            invoiceLine.Price = New PriceType()
                                            With invoiceLine.Price
                                                ' The price is the absolute Price column over (1 +
                                                ' rate), independent of Total and ItemCount.
                                                .PriceAmount = New AmountType() With {
                                                    .currencyID = "EUR",
                                                    .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                                }
                                            End With
                                            invoice.InvoiceLine.Add(invoiceLine)
                                            lineId += 1
                                        Loop
                                    End If
                                End If
                                Debug.Print("rentals")

                                ' Rentals are the third set. When NextResult finds no third set,
                                ' no rental lines are added.
                                If myReader.NextResult Then
                                    If myReader.HasRows Then

                                        Do While myReader.Read()
                                            ' For each product sold
                                            totalActual = myReader.Item("Price") * InvoiceSign
                                            ' Rentals are always one unit; in notes a negative
                                            ' total flips this to -1.
                                            itemCount = 1
                                            ' The amount comes from Price alone, so each rental
                                            ' row is one line.
                                            btw = myReader.Item("BTW")

                                            invoiceLine = New InvoiceLineType
                                            ' Example: a Price of 100.00 at 6% gives 100 / 1.06 =
                                            ' 94.34.
                                            invoiceLine.LineExtensionAmount = New AmountType() With {
                                               .currencyID = "EUR",
                                               .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                            }
                                            NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                            invoiceLine.ID = lineId
                                            invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87"}
                                            invoiceLine.InvoicedQuantity.Value = itemCount


                                            ' Item (service) information
                                            invoiceLine.Item = New ItemType()
                                            With invoiceLine.Item
                                                .Description = New List(Of TextType) From {New TextType()}
                                                ' The description reads room name, persons with a
                                                ' "p", the month-first date, then the start and end
                                                ' times.
                                                .Description(0).Value = $"{myReader.Item("RoomName")} ({myReader.Item("Persons")}p) {myReader.Item("TimeFrom"):MM/dd/yyyy} {myReader.Item("TimeFrom"):HH:mm}-{myReader.Item("TimeTo"):HH:mm}"
                                                .Name = $"{myReader.Item("RoomName")}"
                                                .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                With .ClassifiedTaxCategory(0)
                                                    .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                    .ID.schemeID = "UNCL5305"
                                                    .Percent = btw
                                                    .TaxScheme = New TaxSchemeType With {
                                     .ID = New IdentifierType() With {.Value = "VAT"}
                                 }
                                                End With
                                            End With
                                            invoiceLine.Price = New PriceType()
                                            With invoiceLine.Price
                                                .PriceAmount = New AmountType() With {
                                                    .currencyID = "EUR",
                                                    .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                                }
                                            End With
                                            invoice.InvoiceLine.Add(invoiceLine)
                                            lineId += 1
                                        Loop
                                    End If
                                End If
                                Debug.Print("dayrents")

                            End Using
                        End With
                    End If

                    ' Notes are handled after the order lines, so their line IDs continue from the
                    ' last order line.
                    If noteList.Count > 0 Then
                        With myCmd
                            ' Clear is needed because myCmd was just used for
                            ' Acc_UBL_InvoiceLines; without it, the leftover @pInvoiceID would
                            ' also be sent to this procedure.
                            .Parameters.Clear()
                            .Connection = DbConnection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "dbo.Acc_UBL_NoteLines"

                            .Parameters.Add("@pNoteID", SqlDbType.Int)
                            ' The @pNoteID parameter is added once and only its value changes per
                            ' note; sign is taken from the same list entry, so the lines of each
                            ' note carry that note's Teken.
                            For Each entry In noteList
                                .Parameters("@pNoteID").Value = entry.NoteID
                                ' sign stays fixed for every result set of this note, including
                                ' stays, supplements, hires, rentals, commissions and prepayment
                                ' accounts.
                                sign = entry.Sign

                                ' A connection holds one open reader here, so each note's reader
                                ' is disposed before the next ExecuteReader on the same
                                ' connection.
                                Using myReader = .ExecuteReader()
                                    ' The first result set holds stays. Each stay row can add up
                                    ' to four lines: the stay itself and its A, B and C
                                    ' supplements.
                                    If myReader.HasRows Then

                                        Do While myReader.Read()
                                            ' For each product sold
                                            itemPriceExclusive = myReader.Item("Price") * sign
                                            ' The same Aantal is read again for each supplement of
                                            ' this row.
                                            itemCount = myReader.Item("Aantal")
                                            ' A negative price times the note's sign is made
                                            ' positive and the count negated instead. Example:
                                            ' Price 50, Teken -1, Aantal 2 gives price 50,
                                            ' quantity -2 and totalActual -100.
                                            If itemPriceExclusive < 0 Then
                                                ' The price becomes positive and the count takes the
                                                ' sign, so totalActual keeps the sign of Price ×
                                                ' Teken.
                                                itemPriceExclusive = -itemPriceExclusive
                                                itemCount = -itemCount
                                            End If
                                            ' Continuing the example above, 50 × -2 gives -100,
                                            ' the VAT-inclusive amount that is split below.
                                            totalActual = itemPriceExclusive * itemCount
                                            btw = myReader.Item("BTW")
                                            invoiceLine = New InvoiceLineType
                                            invoiceLine.ID = lineId
                                            invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}

                                            invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                               }
                                            ' For that example at 6%, the record holds Inclusive
                                            ' -100 and ExclusiveOld -94.34, since -100 / 1.06 =
                                            ' -94.3396.
                                            NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})
                                            ' Item (service) information
                                            invoiceLine.Item = New ItemType()

                                            With invoiceLine.Item
                                                ' persons builds a short count summary from the
                                                ' Adults, Childern and Babies columns. Any of them
                                                ' that is zero is left out.
                                                Dim persons = ""
                                                If myReader("Adults") <> 0 Then
                                                    persons = myReader("Adults").ToString & "a "
                                                End If
                                                ' The column name is read exactly as spelled;
                                                ' renaming it in the procedure breaks this line.
                                                If myReader("Childern") <> 0 Then
                                                    persons &= myReader("Childern").ToString & "c "
                                                End If
                                                If myReader("Babies") <> 0 Then
                                                    persons &= myReader("Babies").ToString & "b "
                                                End If
                                                ' Example: 2 adults, 1 child, 0 babies gives " (2a
                                                ' 1c)". With all three at zero the suffix stays
                                                ' empty.
                                                persons = persons.Trim
                                                If Len(persons) > 0 Then
                                                    persons = " (" & persons & ")"
                                                End If

                                                ' When the suffix is present it begins with a space,
                                                ' so two spaces separate the dates from the bracket.
                                                ' When it is empty, the text ends in one trailing
                                                ' space.
                                                .Description = New List(Of TextType) From {New TextType()}
                                                ' Dates print as yyyy/MM/dd, e.g. 2024/03/05. The
                                                ' "/" is literal only because the invariant culture
                                                ' is active here.
                                                .Description(0).Value = $"{myReader("Roomtype").ToString} - {myReader("DateFrom"):yyyy/MM/dd}-{myReader("DateTo"):yyyy/MM/dd} {persons}"
                                                ' The line name is the room type alone; dates and
                                                ' persons appear only in the description.
                                                .Name = $"{myReader("Roomtype").ToString}"
                                                .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}
                                                With .ClassifiedTaxCategory(0)
                                                    .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                    .ID.schemeID = "UNCL5305"
                                                    .Percent = btw
                                                    .TaxScheme = New TaxSchemeType With {
                              .ID = New IdentifierType() With {.Value = "VAT"}
                          }
                                                End With
                                            End With
                                            invoiceLine.Price = New PriceType()
                                            With invoiceLine.Price
                                                ' The stay's unit price is the absolute Price over
                                                ' (1 + rate) to four decimals, e.g. 50 at 6% gives
                                                ' 47.1698.
                                                .PriceAmount = New AmountType() With {
                                                    .currencyID = "EUR",
                                                    .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                                }
                                            End With
                                            invoice.InvoiceLine.Add(invoiceLine)
                                            ' The stay takes its ID before any supplement, so the
                                            ' A, B and C lines follow it with the next IDs.
                                            lineId += 1
                                            ' GetOrdinal throws when a column is missing, so the
                                            ' first result set of Acc_UBL_NoteLines must always
                                            ' include Arrid, PriceA, PriceB and PriceC, even when
                                            ' they are null.
                                            Dim ordinalArrid As Integer = myReader.GetOrdinal("Arrid")
                                            ' The A supplement needs a non-null Arrid and a
                                            ' non-null, non-zero PriceA. The B and C supplements
                                            ' below only check their own price, not Arrid.
                                            If Not myReader.IsDBNull(ordinalArrid) Then
                                                ' PriceA is looked up only once Arrid is known to be
                                                ' non-null, whereas PriceB and PriceC are looked up
                                                ' on every stay row.
                                                Dim ordinalA As Integer = myReader.GetOrdinal("PriceA")
                                                If Not myReader.IsDBNull(ordinalA) Then
                                                    If myReader("PriceA") <> 0 Then
                                                        ' Supplements follow the same sign rule as the stay:
                                                        ' price times Teken, with the sign moved onto the
                                                        ' Aantal count when it is negative.
                                                        itemPriceExclusive = myReader.Item("PriceA") * sign
                                                        itemCount = myReader.Item("Aantal")
                                                        If itemPriceExclusive < 0 Then
                                                            itemPriceExclusive = -itemPriceExclusive
                                                            itemCount = -itemCount
                                                        End If
                                                        totalActual = itemPriceExclusive * itemCount
                                                        ' Each supplement line takes its own rate column
                                                        ' (ArrBTWa, ArrBTWb, ArrBTWc), so one stay can
                                                        ' spread over several VAT groups.
                                                        btw = myReader.Item("ArrBTWa")
                                                        invoiceLine = New InvoiceLineType
                                                        invoiceLine.LineExtensionAmount = New AmountType() With {
                                                           .currencyID = "EUR",
                                                           .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                                        }
                                                        NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                        invoiceLine.ID = lineId
                                                        invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}

                                                        invoiceLine.Item = New ItemType()
                                                        With invoiceLine.Item
                                                            .Description = New List(Of TextType) From {New TextType()}
                                                            ' Supplement descriptions are indented by four
                                                            ' spaces and end in (A), (B) or (C), so they read as
                                                            ' parts of the stay line above them.
                                                            .Description(0).Value = $"    {myReader.Item("Name")} (A)"
                                                            .Name = $"{myReader.Item("Name").ToString}"

                                                            .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                            With .ClassifiedTaxCategory(0)
                                                                .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                                .ID.schemeID = "UNCL5305"
                                                                .Percent = btw
                                                                .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                            End With
                                                        End With
                                                        invoiceLine.Price = New PriceType()
                                                        With invoiceLine.Price
                                                            ' The supplement price uses the absolute PriceA, so
                                                            ' a note with Teken -1 still shows a positive unit
                                                            ' price.
                                                            .PriceAmount = New AmountType() With {
                                                                .currencyID = "EUR",
                                                                .Value = Format(Math.Abs(myReader.Item("PriceA")) / (1 + (btw / 100)), "n4")
                                                            }
                                                        End With
                                                        invoice.InvoiceLine.Add(invoiceLine)
                                                        lineId += 1
                                                    End If
                                                End If
                                            End If
                                            Dim ordinalB As Integer = myReader.GetOrdinal("PriceB")
                                            ' A null or zero PriceB adds no line and leaves lineId
                                            ' unchanged, so the next line takes the following ID
                                            ' without a gap.
                                            If Not myReader.IsDBNull(ordinalB) Then
                                                If myReader.Item("PriceB") <> 0 Then
                                                    itemPriceExclusive = myReader.Item("PriceB") * sign
                                                    itemCount = myReader.Item("Aantal")
                                                    If itemPriceExclusive < 0 Then
                                                        itemPriceExclusive = -itemPriceExclusive
                                                        itemCount = -itemCount
                                                    End If
                                                    totalActual = itemPriceExclusive * itemCount
                                                    ' ArrBTWb is read only on this path, so it is needed
                                                    ' only for rows whose PriceB is non-null and
                                                    ' non-zero.
                                                    btw = myReader.Item("ArrBTWb")
                                                    invoiceLine = New InvoiceLineType
                                                    invoiceLine.LineExtensionAmount = New AmountType() With {
                                                       .currencyID = "EUR",
                                                       .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                                    }
                                                    NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                    invoiceLine.ID = lineId
                                                    invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}

                                                    invoiceLine.Item = New ItemType()
                                                    With invoiceLine.Item
                                                        .Description = New List(Of TextType) From {New TextType()}
                                                        .Description(0).Value = $"    {myReader.Item("Name")} (B)"
                                                        .Name = $"{myReader.Item("Name").ToString()}"

                                                        .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                        With .ClassifiedTaxCategory(0)
                                                            .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                            .ID.schemeID = "UNCL5305"
                                                            .Percent = btw
                                                            .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                        End With
                                                    End With
                                                    invoiceLine.Price = New PriceType()
                                                    With invoiceLine.Price
                                                        .PriceAmount = New AmountType() With {
                                                            .currencyID = "EUR",
                                                            .Value = Format(Math.Abs(myReader.Item("PriceB")) / (1 + (btw / 100)), "n4")
                                                        }
                                                    End With
                                                    invoice.InvoiceLine.Add(invoiceLine)
                                                    lineId += 1
                                                End If
                                            End If
                                            Dim ordinalC As Integer = myReader.GetOrdinal("PriceC")
                                            ' PriceC is handled exactly like PriceB, with its own
                                            ' rate column ArrBTWc and the suffix (C).
                                            If Not myReader.IsDBNull(ordinalC) Then
                                                If myReader.Item("PriceC") <> 0 Then
                                                    itemPriceExclusive = myReader.Item("PriceC") * sign
                                                    itemCount = myReader.Item("Aantal")
                                                    If itemPriceExclusive < 0 Then
                                                        itemPriceExclusive = -itemPriceExclusive
                                                        itemCount = -itemCount
                                                    End If
                                                    totalActual = itemPriceExclusive * itemCount
                                                    btw = myReader.Item("ArrBTWc")
                                                    invoiceLine = New InvoiceLineType
                                                    invoiceLine.LineExtensionAmount = New AmountType() With {
                                                           .currencyID = "EUR",
                                                           .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                                   }
                                                    NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                    invoiceLine.ID = lineId
                                                    invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}

                                                    invoiceLine.Item = New ItemType()
                                                    With invoiceLine.Item
                                                        .Description = New List(Of TextType) From {New TextType()}
                                                        .Description(0).Value = $"    {myReader.Item("Name")} (C)"
                                                        .Name = $"{myReader.Item("Name").ToString()}"

                                                        .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                        With .ClassifiedTaxCategory(0)
                                                            .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                            .ID.schemeID = "UNCL5305"
                                                            .Percent = btw
                                                            .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                        End With
                                                    End With
                                                    invoiceLine.Price = New PriceType()
                                                    With invoiceLine.Price
                                                        .PriceAmount = New AmountType() With {
                                                            .currencyID = "EUR",
                                                            .Value = Format(Math.Abs(myReader.Item("PriceC")) / (1 + (btw / 100)), "n4")
                                                        }
                                                    End With
                                                    invoice.InvoiceLine.Add(invoiceLine)
                                                    lineId += 1
                                                End If
                                            End If

                                        Loop
                                    End If

                                    ' After the stays, Acc_UBL_NoteLines returns products, hires,
                                    ' rentals, commissions and prepayment accounts, in that order.
                                    If myReader.NextResult Then
                                        ' The second set holds products. As with order products,
                                        ' the price carries the sign and Aantal the count.
                                        If myReader.HasRows Then

                                            Do While myReader.Read()
                                                ' For each product sold
                                                itemPriceExclusive = myReader.Item("Price") * sign
                                                itemCount = myReader.Item("Aantal")

                                                If itemPriceExclusive < 0 Then
                                                    itemPriceExclusive = -itemPriceExclusive
                                                    itemCount = -itemCount
                                                End If
                                                ' Example: a Price of 12.10 with Teken 1 and Aantal
                                                ' 3 at 21% gives totalActual 36.30 and a line amount
                                                ' of 30.00.
                                                totalActual = itemPriceExclusive * itemCount
                                                btw = myReader.Item("BTW")
                                                invoiceLine = New InvoiceLineType
                                                invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1.0 + (btw / 100)), 2), "n2")
                                               }
                                                NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                invoiceLine.ID = lineId
                                                invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}

                                                invoiceLine.Item = New ItemType()
                                                With invoiceLine.Item
                                                    .Description = New List(Of TextType) From {New TextType()}
                                                    .Description(0).Value = $"{itemCount}  {myReader.Item("Name1")}"
                                                    .Name = $"{myReader.Item("Name1").ToString()}"

                                                    .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = btw
                                                        .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                    End With
                                                End With
                                                invoiceLine.Price = New PriceType()

                                                With invoiceLine.Price
                                                    .PriceAmount = New AmountType() With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Abs(myReader.Item("Price")) / (1.0 + (btw / 100)), "n4")
                                                    }
                                                End With

                                                invoice.InvoiceLine.Add(invoiceLine)
                                                lineId += 1
                                            Loop
                                        End If

                                    End If


                                    ' The third set holds hires, read with the same columns as the
                                    ' order hires.
                                    If myReader.NextResult Then
                                        If myReader.HasRows Then

                                            Do While myReader.Read()
                                                ' For each product sold
                                                totalActual = myReader.Item("Total") * sign
                                                ' Here the count is negated when the signed total is
                                                ' negative, so the quantity and the line amount
                                                ' share a sign.
                                                itemCount = myReader.Item("ItemCount")
                                                If totalActual < 0 Then
                                                    itemCount = -itemCount
                                                End If
                                                btw = myReader.Item("BTW")
                                                invoiceLine = New InvoiceLineType
                                                invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                               }
                                                NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                invoiceLine.ID = lineId
                                                invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}


                                                invoiceLine.Item = New ItemType()
                                                With invoiceLine.Item
                                                    .Description = New List(Of TextType) From {New TextType()}
                                                    .Description(0).Value = $"{itemCount}  {myReader.Item("RentalItemName")} {myReader.Item("TimeFrom"):MM/dd/yyyy} {myReader.Item("TimeFrom"):HH:mm}-{myReader.Item("TimeTo"):HH:mm}"
                                                    .Name = $"{myReader.Item("RentalItemName").ToString()}"
                                                    .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = btw
                                                        .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                    End With
                                                End With
                                                invoiceLine.Price = New PriceType()
                                                With invoiceLine.Price
                                                    .PriceAmount = New AmountType() With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                                    }
                                                End With
                                                invoice.InvoiceLine.Add(invoiceLine)
                                                lineId += 1
                                            Loop
                                        End If
                                    End If

                                    ' The fourth set holds rentals: one unit per row, with the
                                    ' count becoming -1 when the signed price is negative.
                                    If myReader.NextResult Then
                                        If myReader.HasRows Then

                                            Do While myReader.Read()
                                                ' For each product sold
                                                totalActual = myReader.Item("Price") * sign
                                                itemCount = 1
                                                If totalActual < 0 Then
                                                    itemCount = -itemCount
                                                End If
                                                btw = myReader.Item("BTW")
                                                invoiceLine = New InvoiceLineType
                                                invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                                }
                                                NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                invoiceLine.ID = lineId
                                                invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}


                                                invoiceLine.Item = New ItemType()
                                                With invoiceLine.Item
                                                    .Description = New List(Of TextType) From {New TextType()}
                                                    .Description(0).Value = $"{myReader.Item("RoomName")} ({myReader.Item("Persons")}p) {myReader.Item("TimeFrom"):MM/dd/yyyy} {myReader.Item("TimeFrom"):HH:mm}-{myReader.Item("TimeTo"):HH:mm}"
                                                    .Name = $"{myReader.Item("RoomName").ToString()}"
                                                    .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = btw
                                                        .TaxScheme = New TaxSchemeType With {
                                     .ID = New IdentifierType() With {.Value = "VAT"}
                                 }
                                                    End With
                                                End With
                                                invoiceLine.Price = New PriceType()
                                                With invoiceLine.Price
                                                    .PriceAmount = New AmountType() With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Abs(myReader.Item("Price")) / (1 + (btw / 100)), "n4")
                                                    }
                                                End With
                                                invoice.InvoiceLine.Add(invoiceLine)
                                                lineId += 1
                                            Loop
                                        End If
                                    End If

                                    ' The fifth set holds commissions. Each row becomes one line
                                    ' of one unit named "Commission".
                                    If myReader.NextResult Then
                                        If myReader.HasRows Then

                                            Do While myReader.Read()
                                                ' For each product sold
                                                totalActual = myReader.Item("SubTotal") * sign
                                                ' Example: a SubTotal of 24.20 with Teken -1 at 21%
                                                ' gives totalActual -24.20, quantity -1 and a line
                                                ' amount of -20.00.
                                                itemCount = 1
                                                If totalActual < 0 Then
                                                    itemCount = -itemCount
                                                End If
                                                btw = myReader.Item("BTW")
                                                invoiceLine = New InvoiceLineType
                                                invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                                }
                                                NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                invoiceLine.ID = lineId
                                                invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}


                                                invoiceLine.Item = New ItemType()
                                                With invoiceLine.Item
                                                    .Description = New List(Of TextType) From {New TextType()}
                                                    .Description(0).Value = "Commission"
                                                    .Name = "Commission"
                                                    .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = btw
                                                        .TaxScheme = New TaxSchemeType With {
                                     .ID = New IdentifierType() With {.Value = "VAT"}
                                 }
                                                    End With
                                                End With
                                                ' The commission price is the absolute subtotal over
                                                ' (1 + rate), e.g. 24.20 at 21% gives 20.0000.
                                                invoiceLine.Price = New PriceType()
                                                With invoiceLine.Price
                                                    .PriceAmount = New AmountType() With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Abs(myReader.Item("Subtotal")) / (1 + (btw / 100)), "n4")
                                                    }
                                                End With
                                                invoice.InvoiceLine.Add(invoiceLine)
                                                lineId += 1
                                            Loop
                                        End If
                                    End If

                                    'PrePayAccountsAdd
                                    If myReader.NextResult Then
                                        ' The sixth set holds prepayment accounts. PrePayAmount is
                                        ' the VAT-inclusive amount, with one unit per row.
                                        If myReader.HasRows Then

                                            Do While myReader.Read()
                                                ' For each product sold
                                                totalActual = myReader.Item("PrePayAmount") * sign
                                                itemCount = 1
                                                If totalActual < 0 Then
                                                    itemCount = -itemCount
                                                End If
                                                btw = myReader.Item("BTW")
                                                invoiceLine = New InvoiceLineType
                                                invoiceLine.LineExtensionAmount = New AmountType() With {
                                                   .currencyID = "EUR",
                                                   .Value = Format(Math.Round(totalActual / (1 + (btw / 100)), 2), "n2")
                                               }
                                                NewTaxRecords.Add(New TaxRecord With {.ID = lineId, .BTW = btw, .Inclusive = totalActual, .ExclusiveOld = Math.Round(totalActual / (1 + (btw / 100.0)), 2)})

                                                invoiceLine.ID = lineId
                                                invoiceLine.InvoicedQuantity = New QuantityType() With {.unitCode = "H87", .Value = itemCount}


                                                invoiceLine.Item = New ItemType()
                                                With invoiceLine.Item
                                                    .Description = New List(Of TextType) From {New TextType()}
                                                    ' The Description column is assigned to the text as
                                                    ' returned by the reader.
                                                    .Description(0).Value = myReader.Item("Description")
                                                    .Name = $"{myReader.Item("Description").ToString()}"
                                                    .ClassifiedTaxCategory = New List(Of TaxCategoryType) From {New TaxCategoryType}

                                                    With .ClassifiedTaxCategory(0)
                                                        .ID = New IdentifierType With {.Value = IIf(btw = 0, "Z", "S")}
                                                        .ID.schemeID = "UNCL5305"
                                                        .Percent = btw
                                                        .TaxScheme = New TaxSchemeType With {
                                  .ID = New IdentifierType() With {.Value = "VAT"}
                              }
                                                    End With
                                                End With
                                                invoiceLine.Price = New PriceType()
                                                With invoiceLine.Price
                                                    .PriceAmount = New AmountType() With {
                                                        .currencyID = "EUR",
                                                        .Value = Format(Math.Abs(myReader.Item("PrePayAmount")) / (1 + (btw / 100)), "n4")
                                                    }
                                                End With
                                                invoice.InvoiceLine.Add(invoiceLine)
                                                lineId += 1
                                            Loop
                                        End If
                                    End If
                                End Using

                            Next
                        End With
                    End If


                Catch ex As Exception

                    ' Any failure in the note list, the order lines or the note lines ends here,
                    ' and the lines already built are dropped along with the invoice.
                    RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
                    Thread.CurrentThread.CurrentCulture = myCulture
                    Return 1
                End Try
            End Using

        End If

        ' Must run after every line source has been read and before the totals below, which use
        ' only the Exclusive value this call leaves on each record.
        RecalcBTW(NewTaxRecords)
        ' Both totals start at zero. With no records they would stay zero, but the totals block
        ' below is then skipped entirely.
        Dim totalInclusive As Decimal = 0
        Dim totalExclusive As Decimal = 0
        ' SumExclusive and totalExclusive always receive the same sums. No allowances or charges
        ' are written, so the line total and the tax-exclusive total coincide.
        Dim SumExclusive As Decimal = 0
        ' Each record adds its Inclusive and its recalculated Exclusive to the totals. Inclusive
        ' itself is never written to a line.
        For Each rec In NewTaxRecords
            ' A line amount was first written from ExclusiveOld. It is overwritten only where the
            ' recalculated Exclusive differs, so line amounts and the VAT subtotals come from the
            ' same figures.
            If rec.Exclusive <> rec.ExclusiveOld Then
                ' Lookup by ID works because lineId is one counter shared by every line source, so
                ' each TaxRecord.ID names exactly one invoice line.
                Dim invoiceLine = invoice.InvoiceLine.Find(Function(c) c.ID = rec.ID)
                ' ToString("n2") under the invariant culture gives e.g. "1,234.50", and CDec reads
                ' it back as 1234.50 under that same culture.
                invoiceLine.LineExtensionAmount.Value = CDec(rec.Exclusive.ToString("n2"))
            End If
            ' totalInclusive sums signed VAT-inclusive amounts, so note lines with a negative sign
            ' reduce it.
            totalInclusive += rec.Inclusive
            totalExclusive += rec.Exclusive
            SumExclusive += rec.Exclusive
        Next

        ' Get a list of the different TaxRates applicable 

        If NewTaxRecords.Count > 0 Then
            ' Target (inclusive ÷ (1 + rate)) is only printed for debugging. Example: 121.00 +
            ' 60.50 at 21% gives a Target of 150.00. The subtotals below use SumExclusive instead.
            Dim groups = NewTaxRecords.GroupBy(Function(r) r.BTW).Select(Function(g) New With {
                             .BTW = g.Key,
                             .SumInclusive = g.Sum(Function(r) r.Inclusive),
                             .SumExclusive = g.Sum(Function(r) r.Exclusive),
                             .Target = g.Sum(Function(r) r.Inclusive) / (1 + (g.Key / 100))
                         }).ToList()

            ' All VAT is reported in one TaxTotal, with one subtotal per distinct rate.
            invoice.TaxTotal = New List(Of TaxTotalType) From {
                            New TaxTotalType
                        }
            With invoice.TaxTotal(0)
                ' The overall VAT is inclusive minus exclusive over all records. It is derived
                ' from the same records as the per-rate subtotals, so it equals their sum before
                ' rounding to two decimals.
                .TaxAmount = New AmountType() With {
                    .currencyID = "EUR",
                    .Value = (totalInclusive - totalExclusive).ToString("N2")
                }
                .TaxSubtotal = New List(Of TaxSubtotalType)

                ' Groups are keyed by the exact rate, so 21 and 6 give two subtotals, and each
                ' line's rate falls in exactly one group.
                For Each item In groups
                    ' This output goes only to the debug listener; Target is used nowhere else.
                    Debug.Print($"BTW: {item.BTW}, SumInclusive: {item.SumInclusive}, SumExclusive: {item.SumExclusive}, Target: {item.Target}")

                    ' Example: records at 21% with Inclusive 121.00 and 60.50 and Exclusive 100.00
                    ' and 50.00 give a TaxableAmount of 150.00 and a TaxAmount of 31.50.
                    Dim subTotaal = New TaxSubtotalType()
                    ' Per rate, VAT is what remains of the inclusive sum after the recalculated
                    ' exclusive sum, e.g. 121.00 - 100.00 = 21.00. The category rounding therefore
                    ' goes into the VAT amount, not the base.
                    Dim btwBedrag = item.SumInclusive - item.SumExclusive
                    ' The taxable base is the group's SumExclusive. The same Exclusive values feed
                    ' totalExclusive and SumExclusive, so the taxable amounts add up to the
                    ' document totals.
                    Dim bedragZonderBTW = item.SumExclusive

                    subTotaal.TaxableAmount = New AmountType() With {
                        .currencyID = "EUR",
                        .Value = bedragZonderBTW.ToString("n2")
                    }
                    subTotaal.TaxAmount = New AmountType() With {
                        .currencyID = "EUR",
                        .Value = btwBedrag.ToString("n2")
                    }
                    subTotaal.TaxCategory = New TaxCategoryType()

                    With subTotaal.TaxCategory
                        ' Z for a zero rate and S otherwise, the same rule each line uses, so
                        ' every line category has a matching subtotal.
                        .ID = New IdentifierType With {.Value = IIf(item.BTW = 0, "Z", "S")}
                        .ID.schemeID = "UNCL5305"
                        ' Percent is rounded to two decimals for output, e.g. 5.5 becomes 5.50.
                        .Percent = CDec(item.BTW.ToString("N2"))
                        .TaxScheme = New TaxSchemeType()

                        ' The scheme is "VAT" on every subtotal, as on each line's tax category.
                        .TaxScheme.ID = "VAT"

                    End With

                    ' Subtotals are added in the order GroupBy first meets each rate, which
                    ' follows the order of the first line with that rate.
                    invoice.TaxTotal(0).TaxSubtotal.Add(subTotaal)
                Next
            End With
            ' Like TaxTotal, LegalMonetaryTotal is written only when at least one record exists.
            ' An export with no lines has neither.
            invoice.LegalMonetaryTotal = New MonetaryTotalType()

            ' Example for this block: an inclusive total of 181.50 with _Paid 50 gives a payable
            ' 131.50 and no rounding. An inclusive 100.01 with _Paid 100 gives a rounding amount
            ' of -0.01 and a payable 0.00.
            With invoice.LegalMonetaryTotal
                ' Sum of the invoice line item net amounts, not including VAT
                ' This should be the same as the sum of the TaxableAmounts except 
                ' if discounts or charges are available (BT-106 = BT-131 + SUM(BT-107) - SUM(BT-108))
                .LineExtensionAmount = New AmountType() With {
                    .currencyID = "EUR",
                    .Value = SumExclusive.ToString("n2")
                }
                ' Sum of amounts on tax exclusive basis
                .TaxExclusiveAmount = New AmountType() With {
                    .currencyID = "EUR",
                    .Value = totalExclusive.ToString("n2")
                }

                ' Sum of amounts on tax inclusive basis
                .TaxInclusiveAmount = New AmountType() With {
                    .currencyID = "EUR",
                    .Value = totalInclusive.ToString("n2")
                }

                ' Amount of prepayments
                If _Paid <> 0 Then
                    ' PrepaidAmount comes from _Paid, not from the Acc_UBL_Prepayments rows read
                    ' earlier; the two are set independently.
                    .PrepaidAmount = New AmountType() With {
                        .currencyID = "EUR",
                        .Value = _Paid.ToString("n2")
                        }

                End If
                'This value is the actual sum that needs to be paid
                Dim TotalToBePaid = CDec(Math.Round(totalInclusive, 2) - Math.Round(_Paid, 2))
                ' A remainder under three cents either way is written off. For 0.02 the rounding
                ' amount is -0.02 and the payable is 0, so inclusive - prepaid + rounding =
                ' payable holds. A remainder of exactly 0 also emits a rounding amount of 0.00.
                If Math.Abs(TotalToBePaid) < 0.03 Then
                    'Rounding is needed
                    Dim altered = -TotalToBePaid
                    ' Only remainders strictly between -0.03 and 0.03 reach this line; a remainder
                    ' of exactly 0.03 stays payable.
                    .PayableRoundingAmount = New AmountType() With
                        {.currencyID = "EUR",
                            .Value = altered.ToString("n2")
                            }
                    ' Setting the remainder to zero after recording the rounding makes
                    ' PayableAmount "0.00" below.
                    TotalToBePaid = 0
                End If
                ' Otherwise the payable is inclusive minus prepaid, each rounded to two decimals
                ' first, e.g. 181.504 - 50 gives 131.50.
                .PayableAmount = New AmountType() With {
                    .currencyID = "EUR",
                    .Value = (TotalToBePaid).ToString("n2")
            }
            End With
        End If

        ' The culture is restored before this block, so serialization and the file write run under
        ' the caller's culture. Failures here return 2, not 1.
        Try
            ' Restores the culture saved on entry, as each return before it does.
            Thread.CurrentThread.CurrentCulture = myCulture
            ' ConvertToXml receives the finished invoice; nothing is added to it after this point.
            Dim xmlString As String = ConvertToXml(invoice)
            ' The file name is the prefix plus an eight-digit invoice number, e.g. 1234 gives
            ' "00001234". An existing file is overwritten.
            Dim invoiceFilePath As String = Path.Combine(_ResultPath, $"{m_PrefixInvoice}{FactuurNr:00000000}.xml")

            ' The output folder is created on demand, so a missing _ResultPath is not an error; a
            ' path that cannot be created falls into the Catch.
            If Not Directory.Exists(_ResultPath) Then
                Directory.CreateDirectory(_ResultPath)
            End If
            ' WriteAllText is called without an encoding argument, so the text is written as
            ' UTF-8.
            My.Computer.FileSystem.WriteAllText(invoiceFilePath, xmlString, False)
            ' The resulting path is set only after a successful write, so callers keep the
            ' previous value on failure.
            _ResultingFile = invoiceFilePath
        Catch ex As Exception
            ' The culture was already restored before this Try, so nothing needs resetting here.
            RaiseEvent UBLError(99, ex.Message & vbCrLf & ex.StackTrace)
            ' Serialization, directory or write failures return 2 after UBLError 99 is raised; the
            ' line and tax data already built are discarded.
            Return 2
        End Try

        ' 0 is returned only after the file has been written and _ResultingFile has been set.
        Return 0
    End Function
#End Region

End Class
