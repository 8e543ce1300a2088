' Stand-in for UblSharp (not served by any package source here): the UBL 2.1 aggregate
' components that MireLio uses, each with only the members it sets, in the order of the UBL 2.1
' schema. Members left Nothing are not written.
Imports UblSharp.UnqualifiedDataTypes

Namespace UblSharp.CommonAggregateComponents

    Public Class SupplierPartyType
        <XmlElement(Namespace:=Ns.Cac)> Public Party As PartyType
    End Class

    Public Class CustomerPartyType
        <XmlElement(Namespace:=Ns.Cbc)> Public SupplierAssignedAccountID As IdentifierType
        <XmlElement(Namespace:=Ns.Cac)> Public Party As PartyType
    End Class

    Public Class PartyType
        <XmlElement(Namespace:=Ns.Cbc)> Public EndpointID As IdentifierType
        <XmlElement(Namespace:=Ns.Cac)> Public PartyName As List(Of PartyNameType)
        <XmlElement(Namespace:=Ns.Cac)> Public PostalAddress As AddressType
        <XmlElement(Namespace:=Ns.Cac)> Public PartyTaxScheme As List(Of PartyTaxSchemeType)
        <XmlElement(Namespace:=Ns.Cac)> Public PartyLegalEntity As List(Of PartyLegalEntityType)
        <XmlElement(Namespace:=Ns.Cac)> Public Contact As ContactType
    End Class

    Public Class PartyNameType
        <XmlElement(Namespace:=Ns.Cbc)> Public Name As NameType
    End Class

    Public Class AddressType
        <XmlElement(Namespace:=Ns.Cbc)> Public StreetName As NameType
        <XmlElement(Namespace:=Ns.Cbc)> Public CityName As NameType
        <XmlElement(Namespace:=Ns.Cbc)> Public PostalZone As TextType
        <XmlElement(Namespace:=Ns.Cac)> Public Country As CountryType
    End Class

    Public Class CountryType
        <XmlElement(Namespace:=Ns.Cbc)> Public IdentificationCode As CodeType
    End Class

    Public Class PartyTaxSchemeType
        <XmlElement(Namespace:=Ns.Cbc)> Public CompanyID As IdentifierType
        <XmlElement(Namespace:=Ns.Cac)> Public TaxScheme As TaxSchemeType
    End Class

    Public Class TaxSchemeType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
    End Class

    Public Class PartyLegalEntityType
        <XmlElement(Namespace:=Ns.Cbc)> Public RegistrationName As NameType
        <XmlElement(Namespace:=Ns.Cbc)> Public CompanyID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public CompanyLegalForm As New TextType

        Public Function ShouldSerializeCompanyLegalForm() As Boolean
            Return CompanyLegalForm IsNot Nothing AndAlso CompanyLegalForm.Value IsNot Nothing
        End Function
    End Class

    Public Class ContactType
        <XmlElement(Namespace:=Ns.Cbc)> Public Name As NameType
        <XmlElement(Namespace:=Ns.Cbc)> Public Telephone As TextType
        <XmlElement(Namespace:=Ns.Cbc)> Public ElectronicMail As TextType
    End Class

    Public Class PaymentMeansType
        <XmlElement(Namespace:=Ns.Cbc)> Public PaymentMeansCode As CodeType
        <XmlElement(Namespace:=Ns.Cbc)> Public PaymentDueDate As DateType
        <XmlElement(Namespace:=Ns.Cbc)> Public PaymentChannelCode As CodeType
        <XmlElement(Namespace:=Ns.Cbc)> Public PaymentID As List(Of IdentifierType)
        <XmlElement(Namespace:=Ns.Cac)> Public PayeeFinancialAccount As FinancialAccountType
    End Class

    Public Class FinancialAccountType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cac)> Public FinancialInstitutionBranch As BranchType
    End Class

    Public Class BranchType
        <XmlElement(Namespace:=Ns.Cac)> Public FinancialInstitution As FinancialInstitutionType
    End Class

    Public Class FinancialInstitutionType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
    End Class

    Public Class PaymentType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public PaidAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public ReceivedDate As DateType
    End Class

    Public Class PaymentTermsType
        <XmlElement(Namespace:=Ns.Cbc)> Public Note As List(Of TextType)
    End Class

    Public Class DocumentReferenceType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public DocumentType As TextType
        <XmlElement(Namespace:=Ns.Cac)> Public Attachment As AttachmentType
    End Class

    Public Class AttachmentType
        <XmlElement(Namespace:=Ns.Cbc)> Public EmbeddedDocumentBinaryObject As BinaryObjectType
    End Class

    Public Class OrderReferenceType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
    End Class

    Public Class InvoiceLineType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public InvoicedQuantity As QuantityType
        <XmlElement(Namespace:=Ns.Cbc)> Public LineExtensionAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public AccountingCostCode As CodeType
        <XmlElement(Namespace:=Ns.Cac)> Public Item As ItemType
        <XmlElement(Namespace:=Ns.Cac)> Public Price As PriceType
    End Class

    Public Class CreditNoteLineType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public CreditedQuantity As QuantityType
        <XmlElement(Namespace:=Ns.Cbc)> Public LineExtensionAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public AccountingCostCode As CodeType
        <XmlElement(Namespace:=Ns.Cac)> Public Item As ItemType
        <XmlElement(Namespace:=Ns.Cac)> Public Price As PriceType
    End Class

    Public Class ItemType
        <XmlElement(Namespace:=Ns.Cbc)> Public Description As List(Of TextType)
        <XmlElement(Namespace:=Ns.Cbc)> Public Name As New NameType
        <XmlElement(Namespace:=Ns.Cac)> Public ClassifiedTaxCategory As List(Of TaxCategoryType)

        Public Function ShouldSerializeName() As Boolean
            Return Name IsNot Nothing AndAlso Name.Value IsNot Nothing
        End Function
    End Class

    Public Class TaxCategoryType
        <XmlElement(Namespace:=Ns.Cbc)> Public ID As IdentifierType
        <XmlElement(Namespace:=Ns.Cbc)> Public Percent As PercentType
        <XmlElement(Namespace:=Ns.Cac)> Public TaxScheme As TaxSchemeType
    End Class

    Public Class PriceType
        <XmlElement(Namespace:=Ns.Cbc)> Public PriceAmount As AmountType
    End Class

    Public Class TaxTotalType
        <XmlElement(Namespace:=Ns.Cbc)> Public TaxAmount As AmountType
        <XmlElement(Namespace:=Ns.Cac)> Public TaxSubtotal As List(Of TaxSubtotalType)
    End Class

    Public Class TaxSubtotalType
        <XmlElement(Namespace:=Ns.Cbc)> Public TaxableAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public TaxAmount As AmountType
        <XmlElement(Namespace:=Ns.Cac)> Public TaxCategory As TaxCategoryType
    End Class

    Public Class MonetaryTotalType
        <XmlElement(Namespace:=Ns.Cbc)> Public LineExtensionAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public TaxExclusiveAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public TaxInclusiveAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public PrepaidAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public PayableRoundingAmount As AmountType
        <XmlElement(Namespace:=Ns.Cbc)> Public PayableAmount As AmountType
    End Class

End Namespace
