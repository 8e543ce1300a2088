' Stand-in for UblSharp (not served by any package source here): the UBL 2.1 Invoice and
' CreditNote documents, written by XmlSerializer with the cbc and cac prefixes.
Imports UblSharp.CommonAggregateComponents
Imports UblSharp.UnqualifiedDataTypes

Namespace UblSharp

    Friend Module Ns
        Public Const Cbc As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        Public Const Cac As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"

        Public Function Prefixes() As XmlSerializerNamespaces
            Dim names As New XmlSerializerNamespaces
            names.Add("cbc", Cbc)
            names.Add("cac", Cac)
            Return names
        End Function
    End Module

    <XmlRoot("Invoice", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")>
    Public Class InvoiceType
        <XmlNamespaceDeclarations> Public Xmlns As XmlSerializerNamespaces = Prefixes()
        <XmlElement(Namespace:=Cbc)> Public UBLVersionID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public CustomizationID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public ProfileID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public IssueDate As DateType
        <XmlElement(Namespace:=Cbc)> Public DueDate As DateType
        <XmlElement(Namespace:=Cbc)> Public InvoiceTypeCode As New CodeType
        <XmlElement(Namespace:=Cbc)> Public DocumentCurrencyCode As New CodeType
        <XmlElement(Namespace:=Cbc)> Public BuyerReference As TextType
        <XmlElement(Namespace:=Cac)> Public OrderReference As OrderReferenceType
        <XmlElement(Namespace:=Cac)> Public AdditionalDocumentReference As List(Of DocumentReferenceType)
        <XmlElement(Namespace:=Cac)> Public AccountingSupplierParty As SupplierPartyType
        <XmlElement(Namespace:=Cac)> Public AccountingCustomerParty As CustomerPartyType
        <XmlElement(Namespace:=Cac)> Public PaymentMeans As List(Of PaymentMeansType)
        <XmlElement(Namespace:=Cac)> Public PaymentTerms As List(Of PaymentTermsType)
        <XmlElement(Namespace:=Cac)> Public PrepaidPayment As List(Of PaymentType)
        <XmlElement(Namespace:=Cac)> Public TaxTotal As List(Of TaxTotalType)
        <XmlElement(Namespace:=Cac)> Public LegalMonetaryTotal As MonetaryTotalType
        <XmlElement(Namespace:=Cac)> Public InvoiceLine As New List(Of InvoiceLineType)

        Public Function ShouldSerializeInvoiceTypeCode() As Boolean
            Return InvoiceTypeCode IsNot Nothing AndAlso InvoiceTypeCode.Value IsNot Nothing
        End Function
        Public Function ShouldSerializeDocumentCurrencyCode() As Boolean
            Return DocumentCurrencyCode IsNot Nothing AndAlso DocumentCurrencyCode.Value IsNot Nothing
        End Function
    End Class

    <XmlRoot("CreditNote", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2")>
    Public Class CreditNoteType
        <XmlNamespaceDeclarations> Public Xmlns As XmlSerializerNamespaces = Prefixes()
        <XmlElement(Namespace:=Cbc)> Public UBLVersionID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public CustomizationID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public ProfileID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Cbc)> Public IssueDate As DateType
        <XmlElement(Namespace:=Cbc)> Public CreditNoteTypeCode As New CodeType
        <XmlElement(Namespace:=Cbc)> Public DocumentCurrencyCode As New CodeType
        <XmlElement(Namespace:=Cbc)> Public BuyerReference As TextType
        <XmlElement(Namespace:=Cac)> Public OrderReference As OrderReferenceType
        <XmlElement(Namespace:=Cac)> Public AdditionalDocumentReference As List(Of DocumentReferenceType)
        <XmlElement(Namespace:=Cac)> Public AccountingSupplierParty As SupplierPartyType
        <XmlElement(Namespace:=Cac)> Public AccountingCustomerParty As CustomerPartyType
        <XmlElement(Namespace:=Cac)> Public TaxTotal As List(Of TaxTotalType)
        <XmlElement(Namespace:=Cac)> Public LegalMonetaryTotal As MonetaryTotalType
        <XmlElement(Namespace:=Cac)> Public CreditNoteLine As New List(Of CreditNoteLineType)

        Public Function ShouldSerializeCreditNoteTypeCode() As Boolean
            Return CreditNoteTypeCode IsNot Nothing AndAlso CreditNoteTypeCode.Value IsNot Nothing
        End Function
        Public Function ShouldSerializeDocumentCurrencyCode() As Boolean
            Return DocumentCurrencyCode IsNot Nothing AndAlso DocumentCurrencyCode.Value IsNot Nothing
        End Function
    End Class

End Namespace
