''' <summary>
''' Reads an exported UBL file.
''' </summary>
Public Module Ubl
    Public ReadOnly Cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    Public ReadOnly Cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"

    ''' <summary>
    ''' The value at a path of element names below the root, such as "cac:LegalMonetaryTotal/cbc:PayableAmount".
    ''' </summary>
    Public Function Value(document As XElement, path As String) As String
        Dim element = document
        For Each name In path.Split("/"c)
            element = element.Element(If(name.StartsWith("cac:"), Cac, Cbc) + name.Substring(4))
        Next
        Return element?.Value
    End Function

    Public Function Lines(document As XElement) As List(Of XElement)
        Return document.Elements().Where(Function(e) e.Name = Cac + "InvoiceLine" OrElse e.Name = Cac + "CreditNoteLine").ToList()
    End Function
End Module
