' Stand-in for UblSharp (not served by any package source here): the UBL 2.1 unqualified data
' types that MireLio uses. Each holds its value as XML text and its attributes; plain values
' convert to them, so `.ID = 12` or `.Name = "Hotel"` work as with the real library.
Namespace UblSharp.UnqualifiedDataTypes

    ''' <summary>
    ''' Only schemeID is kept as an attribute. The UBL 2.1 identifier type that UblSharp models also
    ''' has schemeName, schemeAgencyID and further scheme attributes, which cannot be set or written
    ''' here.
    ''' </summary>
    Public Class IdentifierType
        <XmlAttribute> Public schemeID As String
        <XmlText> Public Value As String

        Public Shared Widening Operator CType(value As String) As IdentifierType
            Return New IdentifierType With {.Value = value}
        End Operator
        Public Shared Widening Operator CType(value As Integer) As IdentifierType
            Return New IdentifierType With {.Value = value.ToString()}
        End Operator
        Public Shared Operator =(left As IdentifierType, right As String) As Boolean
            Return left IsNot Nothing AndAlso left.Value = right
        End Operator
        Public Shared Operator <>(left As IdentifierType, right As String) As Boolean
            Return Not left = right
        End Operator
    End Class

    ''' <summary>
    ''' Only listID is kept. The UBL code type also has listAgencyID, listName and other list
    ''' attributes.
    ''' </summary>
    Public Class CodeType
        <XmlAttribute> Public listID As String
        <XmlText> Public Value As String

        Public Shared Widening Operator CType(value As String) As CodeType
            Return New CodeType With {.Value = value}
        End Operator
    End Class

    Public Class TextType
        <XmlText> Public Value As String

        Public Shared Widening Operator CType(value As String) As TextType
            Return New TextType With {.Value = value}
        End Operator
    End Class

    Public Class NameType
        <XmlText> Public Value As String

        Public Shared Widening Operator CType(value As String) As NameType
            Return New NameType With {.Value = value}
        End Operator
    End Class

    Public Class AmountType
        <XmlAttribute> Public currencyID As String
        <XmlText> Public Value As Decimal

        Public Shared Operator =(left As AmountType, right As Decimal) As Boolean
            Return left IsNot Nothing AndAlso left.Value = right
        End Operator
        Public Shared Operator <>(left As AmountType, right As Decimal) As Boolean
            Return Not left = right
        End Operator
    End Class

    Public Class QuantityType
        <XmlAttribute> Public unitCode As String
        <XmlText> Public Value As Decimal
    End Class

    Public Class PercentType
        <XmlText> Public Value As Decimal

        Public Shared Widening Operator CType(value As Decimal) As PercentType
            Return New PercentType With {.Value = value}
        End Operator
    End Class

    Public Class DateType
        <XmlText(DataType:="date")> Public Value As Date

        Public Shared Widening Operator CType(value As Date) As DateType
            Return New DateType With {.Value = value}
        End Operator
    End Class

    ''' <summary>
    ''' The bytes are written as Base64 text.
    ''' </summary>
    Public Class BinaryObjectType
        <XmlAttribute> Public mimeCode As String
        <XmlAttribute> Public filename As String
        <XmlAttribute> Public encodingCode As String
        <XmlText> Public Value As Byte()
    End Class

End Namespace
