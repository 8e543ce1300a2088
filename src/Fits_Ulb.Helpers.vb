' Builds and tidies data for UBL invoices and credit notes. The two ConvertToXml overloads
' serialize a UblSharp document through a Utf8StringWriter, reload the text into an XmlDocument,
' strip every line-price BaseAmount, and return the resulting markup. RecalcBTW rebalances
' TaxRecord amounts in place, rate by rate. The nested classes carry customer, company, tax and
' note values as plain fields and properties, with a few derived from others.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Serialization
Imports UblSharp
Imports UblSharp.CommonAggregateComponents

Partial Public Class Fits_Ulb

    Public Delegate Sub UBLErrorEventHandler(Number As Integer, Message As String)

    ''' <summary>
    ''' Keeps only letters and digits, so "ab-12 3" gives "ab123". Input with none of either gives
    ''' an empty string.
    ''' </summary>
    Private Function LetterAndDigitOnly(ByVal S As String) As String
        Return New String(S.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray)
    End Function
    ''' <summary>
    ''' ChildNodes(1) is taken as the root element, the node after the XML declaration that
    ''' XmlSerializer writes first.
    ''' </summary>
    Private Function ConvertToXml(Doc As UblSharp.InvoiceType) As String
        Dim xmlSerializer As New XmlSerializer(Doc.GetType)
        Dim xml As String
        Using sw As StringWriter = New Utf8StringWriter
            xmlSerializer.Serialize(sw, Doc)
            xml = sw.ToString
        End Using
        Dim xmlDoc = New XmlDocument
        xmlDoc.LoadXml(xml)

        Dim ns As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")

        ' The path is relative to the root, so only price allowances inside invoice lines lose
        ' their BaseAmount. Document-level AllowanceCharge elements are left as serialized.
        Dim allowanceCharges As XmlNodeList = xmlDoc.ChildNodes(1).SelectNodes("cac:InvoiceLine/cac:Price/cac:AllowanceCharge", ns)
        For Each allowanceCharge As XmlNode In allowanceCharges
            allowanceCharge.RemoveChild(allowanceCharge.SelectSingleNode("cbc:BaseAmount", ns))
        Next
        xml = xmlDoc.OuterXml
        Return xml
    End Function
    ''' <summary>
    ''' Mirrors the invoice overload, with the paths walking CreditNoteLine instead of InvoiceLine.
    ''' </summary>
    Private Function ConvertToXml(Doc As UblSharp.CreditNoteType) As String
        Dim xmlSerializer As New XmlSerializer(Doc.GetType)
        Dim xml As String
        Using sw As StringWriter = New Utf8StringWriter
            xmlSerializer.Serialize(sw, Doc)
            xml = sw.ToString
        End Using
        Dim xmlDoc = New XmlDocument
        xmlDoc.LoadXml(xml)

        Dim ns As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")

        Dim allowanceCharges As XmlNodeList = xmlDoc.ChildNodes(1).SelectNodes("cac:CreditNoteLine/cac:Price/cac:AllowanceCharge", ns)
        For Each allowanceCharge As XmlNode In allowanceCharges
            allowanceCharge.RemoveChild(allowanceCharge.SelectSingleNode("cbc:BaseAmount", ns))
        Next
        xml = xmlDoc.OuterXml
        Return xml
    End Function

    ''' <summary>
    ''' Gives the text that the Base64 holds, read as UTF-8.
    ''' </summary>
    Private Function Base64Decode(text As String) As String
        ' Convert.FromBase64String throws FormatException on text that is not valid Base64.
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text))
    End Function

    ''' <summary>
    ''' Sets Exclusive on every record. Per VAT rate, the exclusive sum becomes the rounded
    ''' inclusive sum divided by (1 + rate / 100); the difference from the sum of ExclusiveOld goes
    ''' onto the record of that rate with the largest absolute Inclusive, and every other record
    ''' keeps ExclusiveOld. Three lines of 10.00 at 21% (8.26 each) give 30.00 / 1.21 = 24.79, so
    ''' one line becomes 8.27.
    ''' </summary>
    Private Sub RecalcBTW(records As List(Of TaxRecord))
        For Each group In records.GroupBy(Function(r) r.BTW)
            For Each rec In group
                ' Exclusive is reset from ExclusiveOld first, so running the method again on the
                ' same list gives the same result instead of adding the correction twice.
                rec.Exclusive = rec.ExclusiveOld
            Next
            ' Math.Round without a mode uses banker's rounding, so a half cent goes to the even
            ' digit. The rate is a percentage, so 21 gives a divisor of 1.21.
            Dim target As Decimal = Math.Round(group.Sum(Function(r) r.Inclusive) / (1 + group.Key / 100), 2)
            ' OrderByDescending is a stable sort, so among equal absolute Inclusive values the
            ' earliest record in the list takes the correction.
            Dim largest = group.OrderByDescending(Function(r) Math.Abs(r.Inclusive)).First()
            largest.Exclusive += target - group.Sum(Function(r) r.ExclusiveOld)
        Next
    End Sub

    ''' <summary>
    ''' Cleanup is done by the Boolean Dispose overload. SuppressFinalize tells the runtime this
    ''' instance needs no finalization afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Class CustHeader
        Friend Property Naam As String
        Friend Property Titles As String
        Friend Property Contact As String
        Friend Property Accounting As String
        Friend Property Lang As String
        Friend Property Adres As String
        Friend Property PostCode As String
        Friend Property Stad As String
        Friend Property Code10 As String
        Friend Property Land As String
        Friend Property Telephone As String
        Friend Property Fax As String
        Friend Property Email As String
        Friend Property NoBTWPlicht As Boolean
        Friend Property IsFirm As Boolean
        Friend Property AccountingEmail As String
        Friend Property BTW As String
        Friend Property CodeID As String
        Friend Property VeniceID As Integer
        Friend Property GSM As String
        Friend Property IBAN As String
        Friend Property BIC As String
        Friend Property VATRegimeID As Integer
        Friend Property IsVat As Boolean
        Friend Property BTWNummer As String
        Friend Property EAS As String

        Friend ReadOnly Property OndernemingsNummer As String
            Get
                ' Keeps only the digits of BTW, so "BE 0123.456.789" gives "0123456789".
                Return New String(Me.BTW.Where(Function(c) Char.IsDigit(c)).ToArray())
            End Get
        End Property
    End Class
    Private Class InvoiceHeader
        Friend KlantenRef As String
    End Class
    Private Class MF_Settings
        Friend Firma As String
        Friend StreetName As String
        Friend Adres As String
        Friend Straat As String
        Friend BTW As String
        Friend Country As String
        Friend Tel As String
        Friend Fax As String
        Friend eMail As String
        Friend CompanyLegalForm As String
        Friend SchemeID As String
        Friend Identification As String

        Friend Kvk As String

        Friend ReadOnly Property Postcode As String
            Get
                ' Adres is expected to be "postcode city". The first space-separated token is the
                ' postcode, so "1000 Brussel Centrum" gives "1000".
                Return Me.Adres.Split(" "c)(0)
            End Get

        End Property
        Friend ReadOnly Property Stad As String
            Get
                ' Everything after the first token, rejoined with single spaces, so the same
                ' address gives "Brussel Centrum". An Adres without a space gives an empty Stad.
                Return String.Join(" ", Me.Adres.Split(" "c).Skip(1).ToArray)
            End Get


        End Property
        Friend ReadOnly Property OndernemingsNummer As String
            Get
                Return New String(Me.BTW.Where(Function(c) Char.IsDigit(c)).ToArray())
            End Get
        End Property

        Friend RegistrationName As String
        Friend ReadOnly Property BTWNummer As String
            Get
                ' Country is prefixed to the letters and digits of BTW, so "BE" with
                ' "0123.456.789" gives "BE0123456789".
                Return Me.Country & New String(Me.BTW.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
            End Get
        End Property
    End Class
    Private Class NoteListItem
        Friend NoteID As Integer
        Friend Sign As Integer
    End Class
    Private Class TaxDetail

        Dim _BTW As Double
        ''' <summary>
        ''' The rate can only be set. It is kept in _BTW and never read by TaxExclusive.
        ''' </summary>
        Public WriteOnly Property BTW As Double
            Set(value As Double)
                Me._BTW = value
            End Set
        End Property
        Friend TaxInclusive As Double
        Friend TaxAmount As Double
        Public ReadOnly Property TaxExclusive As Double
            Get
                ' Net amount is inclusive minus tax, rounded to four places to absorb Double
                ' error. For example, 121 and 21 give 100.
                Return Math.Round(Me.TaxInclusive - Me.TaxAmount, 4)
            End Get


        End Property
        Friend LineExtensionAmount As Double

    End Class


    ''' <summary>
    ''' Public because RecalcBTW takes a list of it. ExclusiveOld is the per-line net amount fed in,
    ''' and Exclusive is the rebalanced amount RecalcBTW writes.
    ''' </summary>
    Public Class TaxRecord
        Public Property ID As Integer
        Public Property BTW As Decimal
        Public Property Inclusive As Decimal
        Public Property ExclusiveOld As Decimal
        Public Property Exclusive As Decimal
    End Class

End Class
