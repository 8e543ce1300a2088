' Wraps a JSON HTTP API as a COM-visible class for sending UBL invoices and checking whether a
' customer is reachable. Init must run first, because it sets the base address and the supplier
' key header on the shared client. SendInvoice and IsCustomerOnPeppol both post through PostAsync,
' which waits on the response and deserializes its body. Failures are captured in _LstErrMsg or
' exceptions and exposed through ErrorMessage, while DocumentId keeps the id of the last invoice
' that was sent.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

<ComClass(Peppol.ClassId, Peppol.InterfaceId, Peppol.EventsId)>
Public Class Peppol
    Public Const ClassId As String = "280cc0b5-bac4-4d0d-9b3c-b3bb7b1e6173"
    Public Const InterfaceId As String = "94dc1caf-605c-4637-8ae3-de902d511a5a"
    Public Const EventsId As String = "9864b0ed-e464-4b7d-9d38-9582645b2cbc"
    ''' <summary>
    ''' Holds the exception message from the latest PostAsync failure and is cleared at the start of
    ''' every post.
    ''' </summary>
    Private _LstErrMsg As String = String.Empty
    Private ReadOnly _httpClient As HttpClient = New HttpClient()
    Private _DocumentId As String
    Private _ErrorMessage As String

    ReadOnly Property DocumentId() As String
        Get
            Return _DocumentId
        End Get
    End Property

    ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property

    Public Sub Init(apiHost As String, apiKey As String)
        _httpClient.BaseAddress = New Uri(apiHost)
        _httpClient.DefaultRequestHeaders.Add("x-fits-supplier", apiKey)
    End Sub

    ''' <summary>
    ''' Blocks until the reply body is read, then returns it as an already completed task; on any
    ''' exception it returns Nothing, so callers use ?. to get a null response.
    ''' </summary>
    Private Function PostAsync(Of T)(endpoint As String, request As Object) As Task(Of T)
        _LstErrMsg = String.Empty
        Dim responseTask As Task(Of HttpResponseMessage) = _httpClient.PostAsync(endpoint, New StringContent(JsonSerializer.Serialize(request), Encoding.UTF8, "application/json"))
        Try
            Dim content As Task(Of String) = responseTask.Result.Content.ReadAsStringAsync()

            Return Task.FromResult(Of T)(JsonSerializer.Deserialize(Of T)(content.Result))
        Catch ex As Exception
            _LstErrMsg = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function SendInvoice(ubl As String) As Boolean
        Dim bRetVal As Boolean = False

        Try
            Dim response As BaseResponse(Of SendInvoiceResponse) = PostAsync(Of BaseResponse(Of SendInvoiceResponse))("Peppol/Invoice", New SendInvoiceRequest() With {
                                                                                                                             .UBL = ubl,
                                                                                                                             .CallbackIdentifier = "hotel"
                                                                                                                         })?.Result

            If response Is Nothing Then
                ' A null response means PostAsync failed, so its captured message is preferred
                ' over the generic text.
                _ErrorMessage = If(String.IsNullOrWhiteSpace(_LstErrMsg), "No response from server", _LstErrMsg)

                Return False
            End If

            _DocumentId = response.Result.DocumentId
            bRetVal = True
        Catch ex As Exception
            _ErrorMessage = ex.Message
        End Try

        Return bRetVal
    End Function

    Public Function IsCustomerOnPeppol(identifier As String, code10 As String) As Boolean
        Dim scheme As ElectronicAddressScheme = New ElectronicAddressScheme(code10)
        Dim bRetVal As Boolean = False

        Try
            ' The parameters travel in the query string, and the posted JSON body is just true.
            Dim response As BaseResponse(Of Boolean) = PostAsync(Of BaseResponse(Of Boolean))($"Peppol/IsCustomerOnPeppol?identifier={identifier}&listId={scheme.Value}", True)?.Result

            If response IsNot Nothing Then
                ' A null response leaves the result False, the same value as a negative answer.
                bRetVal = response.Result
            End If
        Catch ex As Exception
            _ErrorMessage = ex.Message
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Returns the input as a quoted JSON string literal, for example abc becomes "abc" including
    ''' the quotes.
    ''' </summary>
    Public Function JsonSerialize(input As String) As String
        Return JsonSerializer.Serialize(input)
    End Function

End Class
