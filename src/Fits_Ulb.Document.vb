' Setting the invoice number loads everything needed to build a UBL document for it from SQL
' Server into the class's private fields: the note or invoice record, the customer's Peppol scheme
' and endpoint, the bank account, the supplier contact, the customer header, the amount paid, the
' order references and whether it is a credit note. The queries run in a fixed sequence on one
' open connection and one reused SqlCommand, and later queries are keyed by IDs that earlier ones
' read. The order of the queries therefore matters. Export later chooses between the credit-note
' and invoice writers using the credit-note flag set here. Any failure raises UBLError with code 2
' and stops loading part-way.
Imports UblSharp
Imports System.Data.SqlClient

Partial Public Class Fits_Ulb

    Public Property FactuurNr() As Integer
        Get
            Return _FactuurNr
        End Get
        Set(ByVal Value As Integer)
            ' Only the result file and the two header objects are reset. Fields such as _OGM,
            ' _IBAN or _Paid are only overwritten when their query returns a row, so otherwise
            ' they keep the values from the previously loaded number.
            _ResultingFile = ""
            _FactuurNr = Value
            _InvoiceHeader = New InvoiceHeader
            _CustHeader = New CustHeader
            Dim strSQL As String

            Dim myCommand As New SqlCommand
            ' The Using block closes the connection on every exit path, including the Exit
            ' Property statements in the Catch blocks.
            Using con As New SqlConnection(_ConnectionString)
                Try
                    con.Open()

                    ' The number is looked up in both notes and invoices. The constant IsInvoice
                    ' column (0 or 1) records which table the row came from, and the later queries
                    ' use it to choose their table. With SingleRow only the first returned row is
                    ' consumed, and the query has no ORDER BY to decide which row that is when
                    ' both tables match.
                    strSQL = String.Format("select FactID, NoteID, 0 IsInvoice, FactDate, OGM, DueDate, BankAccountID, IsCredit  from tblnotes where FactNo = {0}" _
                                                & vbCrLf & "union all " _
                                                & vbCrLf & "select IFactID, InvoiceID, 1 IsInvoice, IFactDate, OGM, DueDate, BankAccountID, IsCredit from dbo.tblInvoices  where IFactNo = {1}", _FactuurNr, _FactuurNr)
                    With myCommand
                        .Connection = con
                        .CommandText = strSQL

                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    _FacturatieID = CType(reader("FactID"), Integer)
                                    _NoteInvoiceID = CType(reader("NoteID"), Integer)
                                    _IsInvoice = CType(reader("IsInvoice"), Boolean)
                                    _FactDate = CType(reader("FactDate"), Date)
                                    _IsCreditedNoteInvoice = CType(reader("IsCredit"), Boolean)
                                    If IsDBNull(reader("OGM")) Then
                                        _OGM = String.Empty
                                    Else
                                        _OGM = Trim(CType(reader("OGM"), String))
                                        ' Only a 12-character reference is reformatted into the
                                        ' structured layout. For example, 123456789012 becomes
                                        ' +++123/4567/89012+++ (first 3, then 4 from position 4,
                                        ' then the last 5). Other lengths are kept trimmed but
                                        ' unchanged.
                                        If Len(_OGM) = 12 Then
                                            _OGM = "+++" & Left(_OGM, 3) & "/" & Mid(_OGM, 4, 4) & "/" & Right(_OGM, 5) & "+++"
                                        End If
                                    End If
                                    If IsDBNull(reader("DueDate")) Then
                                        ' A NULL due date becomes an empty Nullable(Of Date)
                                        ' instead of throwing on conversion.
                                        _DueDate = New Nullable(Of Date)
                                    Else
                                        _DueDate = reader("DueDate")
                                    End If
                                    If IsDBNull(reader("BankAccountID")) Then
                                        ' A NULL bank account is stored as 0.
                                        _BankAccountID = 0
                                    Else
                                        _BankAccountID = reader("BankAccountID")
                                    End If

                                End While
                            End If
                        End Using
                    End With

                    'Get invoice/note customer SchemeID and PeppolIdentification
                    strSQL = String.Format("declare @NoteInvoiceID int =  {0}, @IsInvoice bit = {1}, @Iscredit bit= {2}" _
                                            & vbCrLf & "if @Iscredit = 0" _
                                            & vbCrLf & "BEGIN" _
                                            & vbCrLf & "if @IsInvoice = 1 " _
                                            & vbCrLf & "	select 'a' A,IFactNo, isnull(SchemeID,'') SchemeID, isnull(PeppolIdentification,'') PeppolIdentification from tblInvoices where InvoiceID = @NoteInvoiceID" _
                                            & vbCrLf & "else" _
                                            & vbCrLf & "	select 'b' A,FactNo, isnull(SchemeID,'') SchemeID, isnull(PeppolIdentification,'') PeppolIdentification from tblNotes where NoteID = @NoteInvoiceID" _
                                            & vbCrLf & "END" _
                                            & vbCrLf & "else" _
                                            & vbCrLf & "BEGIN" _
                                            & vbCrLf & "if @IsInvoice = 1 " _
                                            & vbCrLf & "	select 'c' A,IFactNo, isnull(SchemeID,'') SchemeID, isnull(PeppolIdentification,'') PeppolIdentification from tblInvoices where CreditNoteID = @NoteInvoiceID" _
                                            & vbCrLf & "else" _
                                            & vbCrLf & "	select 'd' A, FactNo, isnull(SchemeID,'') SchemeID, isnull(PeppolIdentification,'') PeppolIdentification from tblNotes where creditNoteID = @NoteInvoiceID" _
                                            & vbCrLf & "END;", _NoteInvoiceID, IIf(_IsInvoice, 1, 0), IIf(_IsCreditedNoteInvoice, 1, 0))
                    ' The batch chooses the table from IsInvoice and the key column from the
                    ' credit flag. A credited document is found through the record whose
                    ' CreditNoteID points at this ID. The literal column A ('a' to 'd') only marks
                    ' which branch ran and is not read.
                    With myCommand
                        .Connection = con
                        .CommandType = CommandType.Text
                        .CommandText = strSQL

                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    ' ISNULL in the query turns missing values into empty strings.
                                    ' If no row matches, both fields keep their earlier values.
                                    _CustomerPartySchemeID = reader("SchemeID")
                                    _CustomerPartyEndpoint = reader("PeppolIdentification")
                                End While
                            End If
                        End Using
                    End With

                    'Get Bank account
                    With myCommand
                        ' The command object is shared by every query, so earlier parameters must
                        ' be cleared before new ones are added for a stored procedure call.
                        .Parameters.Clear()
                        .Connection = con
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "dbo.BankAccount"
                        .Parameters.AddWithValue("@pNoteinvoiceID", _NoteInvoiceID)
                        .Parameters.AddWithValue("@pIsInvoice", _IsInvoice)
                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    ' Spaces are stripped so that, for example, "BE12 3456 7890"
                                    ' becomes "BE1234567890". Convert.ToString turns a DBNull into
                                    ' an empty string, so a NULL does not throw here.
                                    _IBAN = Convert.ToString(reader("IBAN")).Replace(" ", "")
                                    _BIC = Convert.ToString(reader("BIC"))

                                End While
                            End If
                        End Using
                    End With

                    'Get supplier contact
                    With myCommand
                        ' Clearing is needed again because the bank-account call left its two
                        ' parameters on the shared command.
                        .Parameters.Clear()
                        .Connection = con
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "dbo.PeppolSuppierContact"
                        .Parameters.AddWithValue("@pFactNo", _FactuurNr)
                        Dim s As String
                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    ' Convert.ToString is used only for the emptiness test. The
                                    ' configured telephone and e-mail in _MF_Settings are replaced
                                    ' only when the procedure returns a non-empty value, so blanks
                                    ' leave the existing settings in place.
                                    s = Convert.ToString(reader("COMPANY_TEL"))
                                    If Not String.IsNullOrEmpty(s) Then
                                        _MF_Settings.Tel = reader("COMPANY_TEL")
                                    End If
                                    s = Convert.ToString(reader("COMPANY_EMAIL"))
                                    If Not String.IsNullOrEmpty(s) Then
                                        _MF_Settings.eMail = reader("COMPANY_EMAIL")
                                    End If
                                End While
                            End If
                        End Using
                    End With

                    ' Every column is wrapped in ISNULL so that the direct assignments below never
                    ' receive DBNull. EAS comes from tblUBLCountries by matching the first two
                    ' characters of the VAT number to a country code, and it is empty when no
                    ' country matches.
                    strSQL = String.Format("SELECT ISNULL(Titles,'') Titles, ISNULL(Naam,'') Naam, ISNULL(Contact,'') Contact, ISNULL(Accounting,'') Accounting, ISNULL(Lang,'') Lang, ISNULL(Adres,'') Adres, " _
                                        & "ISNULL(PostCode,'') PostCode, ISNULL(Stad,'') Stad, ISNULL(f.Code10,'') Code10, ISNULL(f.Land,'') Land, ISNULL(Telephone,'') Telephone, ISNULL(Fax,'') Fax, ISNULL(Email,'') Email, " _
                                        & "ISNULL(NoBTWPlicht,0) NoBTWPlicht, ISNULL(IsFirm,0) IsFirm, ISNULL(AccountingEmail,'') AccountingEmail, ISNULL(BTW,'') BTW, ISNULL(Naam,'CodeID') CodeID, " _
                                        & "ISNULL(VeniceID,'') VeniceID, ISNULL(GSM,'') GSM, ISNULL(IBAN,'') IBAN, ISNULL(BIC,'') BIC, ISNULL(VATRegimeID,'0') VATRegimeID, isnull(u.EAS,'') EAS, " _
                                        & "isnull(IsVat,1) IsVat, isnull(SchemeID,'') SchemeID, isnull(PeppolIdentification,'') PeppolIdentification" _
                                        & vbCrLf & "FROM dbo.tblfacturatie f left join dbo.tblUBLCountries u on left(f.btw,2) = U.Code10 WHERE f.FactID = {0};", _FacturatieID)
                    With myCommand
                        .Connection = con
                        .CommandType = CommandType.Text
                        .CommandText = strSQL

                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    With _CustHeader
                                        .Naam = reader("Naam")
                                        .Titles = reader("Titles")
                                        .Contact = reader("Contact")
                                        .Accounting = reader("Accounting")
                                        .Lang = reader("Lang")
                                        .Adres = reader("Adres")
                                        .PostCode = reader("PostCode")
                                        .Stad = reader("Stad")
                                        .Code10 = reader("Code10")
                                        .Land = reader("Land")
                                        .Telephone = reader("Telephone")
                                        .Fax = reader("Fax")
                                        .Email = reader("Email")
                                        .NoBTWPlicht = CType(reader("NoBTWPlicht"), Boolean)
                                        .AccountingEmail = reader("AccountingEmail")
                                        ' Dots are removed from the VAT number, so
                                        ' "BE0123.456.789" becomes "BE0123456789".
                                        .BTW = reader("BTW").replace(".", "")
                                        .CodeID = reader("CodeID")
                                        .VeniceID = reader("VeniceID")
                                        .GSM = reader("GSM")
                                        .IBAN = reader("IBAN")
                                        .BIC = reader("BIC")
                                        .VATRegimeID = CType(reader("VATRegimeID"), Integer)
                                        .EAS = reader("EAS")
                                        .IsVat = CType(reader("IsVat"), Boolean)
                                        ' BTWNummer is built from the dot-free VAT number before
                                        ' the Peppol override below. It is therefore not affected
                                        ' when BTW is later replaced by the Peppol identification.
                                        .BTWNummer = MakeBTWNummer(.BTW, .Code10)
                                        ' When both Peppol values are present they take
                                        ' precedence: the scheme becomes EAS, the identification
                                        ' becomes BTW, and the customer is treated as
                                        ' VAT-registered regardless of the stored IsVat.
                                        If reader("SchemeID") <> "" AndAlso reader("PeppolIdentification") <> "" Then
                                            .IsVat = True
                                            .EAS = reader("SchemeID")
                                            .BTW = reader("PeppolIdentification")
                                        Else
                                            ' Without Peppol data, a customer flagged as
                                            ' VAT-registered whose country prefix found no EAS is
                                            ' downgraded to non-VAT. Only customers still marked
                                            ' VAT have BTW passed through LetterAndDigitOnly.
                                            If .IsVat And .EAS = "" Then
                                                .IsVat = False
                                            End If
                                            If .IsVat Then
                                                .BTW = LetterAndDigitOnly(.BTW)
                                            End If
                                        End If
                                    End With
                                End While
                            End If
                        End Using
                    End With

                    'Get paid amount
                    If Not _IsInvoice Then
                        ' The paid total comes from the payments table that matches the document
                        ' type. ISNULL around SUM yields 0 when there are no payments.
                        strSQL = String.Format("select isnull(sum(Total),0.) Paid from dbo.tblpayments where NoteID = {0}", _NoteInvoiceID)
                    Else
                        strSQL = String.Format("select isnull(sum(Payment),0.) Paid from dbo.tblInvoicePayments where invoiceid = {0}", _NoteInvoiceID)

                    End If
                    With myCommand
                        .Connection = con
                        .CommandType = CommandType.Text
                        .CommandText = strSQL

                        Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                            If reader.HasRows Then
                                While reader.Read
                                    _Paid = reader("Paid")
                                End While
                            End If
                        End Using
                    End With

                    ' The inner Try isolates the order-reference lookup. A SqlException from the
                    ' stored procedure falls back to the inline query, while any other exception
                    ' raises UBLError and aborts loading.
                    Try
                        'UBL_RefOrders
                        With myCommand
                            .Parameters.Clear()
                            .Connection = con
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "dbo.Acc_UBL_RefOrders"
                            .Parameters.AddWithValue("@pNoteInvoiceID", _NoteInvoiceID)
                            .Parameters.AddWithValue("@pIsInvoice", IsInvoice)
                            .Parameters.AddWithValue("@pFactuurNr", _FactuurNr)
                            Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                                If reader.HasRows Then
                                    While reader.Read
                                        _RefOrder = reader("RefOrders")
                                    End While
                                End If
                            End Using
                        End With
                    Catch ex As SqlException
                        ' The fallback joins notes to reservations and concatenates their RefOrder
                        ' values with ", ". The CASE keeps notes whose factno equals the number
                        ' when the document is a note, or notes whose GroupAccountID equals the
                        ' invoice ID when it is an invoice. The outer ISNULL gives an empty string
                        ' when nothing matches.
                        strSQL = String.Format("select ISNULL(STRING_AGG( R.RefOrder,', '),'') RefOrders from tblNotes N" _
                                                & vbCrLf & "left join tblReservations R on N.resid = r.id" _
                                                & vbCrLf & "where case when {0}=0 and  factno ={1} then 1" _
                                                & vbCrLf & "when {2}=1 and GroupAccountID = {3} then 1" _
                                                & vbCrLf & "else 0" _
                                                & vbCrLf & "end = 1", IsInvoice, _FactuurNr, IsInvoice, _NoteInvoiceID)
                        With myCommand
                            .Connection = con
                            .CommandType = CommandType.Text
                            .CommandText = strSQL

                            Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                                If reader.HasRows Then
                                    While reader.Read
                                        _RefOrder = reader("RefOrders")
                                    End While
                                End If
                            End Using
                        End With
                    Catch ex As Exception
                        ' Exiting here skips the credit-note check, so _IsCreditNote keeps
                        ' whatever value it had before this number was set.
                        RaiseEvent UBLError(2, ex.Message)
                        Exit Property
                    End Try

                    ' A document found through the credited branch is always a credit note.
                    ' Otherwise ACC_UBL_Type decides, and if it returns no row the flag is left
                    ' unchanged.
                    If _IsCreditedNoteInvoice Then
                        _IsCreditNote = True
                    Else
                        'Test if normal invoice is credit note
                        With myCommand
                            .Parameters.Clear()
                            .Connection = con
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "dbo.ACC_UBL_Type"
                            .Parameters.AddWithValue("@pFactNr", _FactuurNr)
                            Using reader As SqlDataReader = .ExecuteReader(CommandBehavior.SingleRow)
                                If reader.HasRows Then
                                    While reader.Read
                                        _IsCreditNote = reader("IsCreditNote")
                                    End While
                                End If
                            End Using
                        End With
                    End If

                Catch ex As Exception
                    ' Any failure in the sequence lands here. Fields assigned before the failing
                    ' query keep their new values, and later ones keep their old values.
                    RaiseEvent UBLError(2, ex.Message)
                    Exit Property
                End Try

            End Using

        End Set
    End Property

    ''' <summary>
    ''' This must be set before FactuurNr, because the FactuurNr setter opens its connection with
    ''' this string.
    ''' </summary>
    Friend Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property
    Public Property PdfFilename() As String
        Set(ByVal value As String)
            _pdfFilename = value
        End Set
        Get
            Return _pdfFilename
        End Get
    End Property

    Public Property ResultPath() As String
        Set(ByVal value As String)
            _ResultPath = value
        End Set
        Get
            Return _ResultPath
        End Get
    End Property

    ''' <summary>
    ''' Returns the customer scheme read by the second query in the FactuurNr setter, not
    ''' CustHeader.EAS, which may hold the country-based value.
    ''' </summary>
    Public ReadOnly Property EAS() As String
        Get
            Return _CustomerPartySchemeID
        End Get
    End Property
    ''' <summary>
    ''' Returns the customer endpoint read by the same query, which is an empty string when the
    ''' stored value was NULL.
    ''' </summary>
    Public ReadOnly Property PeppolIdentification() As String
        Get
            Return _CustomerPartyEndpoint
        End Get
    End Property

#Region " IDisposable Support "
#End Region

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A worker thread, if one was started, is aborted only on explicit disposal, not from a
        ' finalizer path.
        If disposing Then
            ' do your disposing here
            If Not IsNothing(NRThread) Then
                NRThread.Abort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the credit-note flag determined when FactuurNr was set, so FactuurNr must be
    ''' assigned first. IsInternalExport is passed through unchanged, and the chosen writer's return
    ''' value is returned as is.
    ''' </summary>
    Public Function Export(ByVal IsInternalExport As Boolean) As Integer
        If _IsCreditNote Then
            Return ExportCreditNote(IsInternalExport)
        Else
            Return ExportInvoice(IsInternalExport)
        End If
    End Function

End Class
