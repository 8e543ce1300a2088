' Does the hotel program's part: connects Fits_Ulb to the database, exports one document as UBL,
' then asks the Peppol access point whether the customer is on Peppol and sends the file.
' Usage: Example SERVER DATABASE USER PASSWORD plain|encrypted FACTUURNR RESULTFOLDER PDF|- PREFIXINVOICE PREFIXCREDITNOTE internal|normal APIHOST APIKEY
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 13 Then
            Console.Error.WriteLine("Usage: Example SERVER DATABASE USER PASSWORD plain|encrypted FACTUURNR RESULTFOLDER PDF|- PREFIXINVOICE PREFIXCREDITNOTE internal|normal APIHOST APIKEY")
            Return 2
        End If
        Dim fits As New Fits_Ulb
        AddHandler fits.UBLError, Sub(number, message) Console.WriteLine($"UBLError {number}: {message}")

        Dim connected As Boolean
        If args(4) = "encrypted" Then
            connected = fits.MyConnection(args(0), args(1), args(2), args(3))
        Else
            connected = fits.MyConnection_1(args(0), args(1), args(2), args(3))
        End If
        Console.WriteLine($"Connected: {connected}")
        If Not connected Then Return 1

        fits.PrefixInvoice = args(8)
        fits.PrefixCreditNote = args(9)
        fits.ResultPath = args(6)
        fits.PdfFilename = If(args(7) = "-", "", args(7))
        fits.FactuurNr = CInt(args(5))
        Dim result = fits.Export(args(10) = "internal")
        Console.WriteLine($"Export: {result}")
        Console.WriteLine($"ResultingFile: {fits.ResultingFile}")
        Console.WriteLine($"EAS: {fits.EAS}")
        Console.WriteLine($"PeppolIdentification: {fits.PeppolIdentification}")
        If result <> 0 OrElse String.IsNullOrEmpty(fits.ResultingFile) Then Return 1

        Dim peppol As New Peppol
        peppol.Init(args(11), args(12))
        Console.WriteLine($"IsCustomerOnPeppol: {peppol.IsCustomerOnPeppol(fits.PeppolIdentification, fits.EAS)}")
        If peppol.SendInvoice(File.ReadAllText(fits.ResultingFile)) Then
            Console.WriteLine($"Sent: DocumentId {peppol.DocumentId}")
            Return 0
        End If
        Console.WriteLine($"Not sent: {peppol.ErrorMessage}")
        Return 1
    End Function
End Module
