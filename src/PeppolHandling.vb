' These request and response types carry a Peppol invoice send operation as JSON. The request
' holds the UBL document and an optional callback identifier. The response reports the document
' id, whether the send still needs polling or has completed, and its technical status.
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("F6A7B8C9-D0E1-2345-F012-456789012345")>
Public Class SendInvoiceRequest
    <JsonPropertyName("ubl")>
    Public Property UBL As String

    <JsonPropertyName("identifier")>
    Public Property CallbackIdentifier As String

    ''' <summary>
    ''' Only UBL is checked; a null or blank CallbackIdentifier still passes.
    ''' </summary>
    Public Function IsValid() As Boolean
        Return Not String.IsNullOrWhiteSpace(UBL)
    End Function
End Class

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("A7B8C9D0-E1F2-3456-0123-567890123456")>
Public Class SendInvoiceResponse

    <JsonPropertyName("documentId")>
    Public Property DocumentId As String

    ''' <summary>
    ''' Both flags default to False, so a payload that omits them reads as not yet sent and not
    ''' needing polling.
    ''' </summary>
    <JsonPropertyName("needsPolling")>
    Public Property NeedsPolling As Boolean = False

    <JsonPropertyName("hasBeenSent")>
    Public Property HasBeenSent As Boolean = False

    <JsonPropertyName("status")>
    Public Property Status As Enums.PeppolTechnicalStatus

End Class
