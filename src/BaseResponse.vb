' BaseResponse(Of T) is a JSON-serializable, COM-visible envelope that holds a success flag with
' either a typed result or an error message. The shared factories build the failure and success
' forms, and the JSON property attributes map each field to a camel-case name.
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("B2C3D4E5-F6A7-8901-BCDE-F12345678901")>
Public Class BaseResponse(Of T)

    <JsonPropertyName("success")>
    Public Property IsSuccess As Boolean

    <JsonPropertyName("result")>
    Public Property Result As T

    <JsonPropertyName("error")>
    Public Property ErrorMessage As String

    <JsonPropertyName("clientId")>
    Public Property ClientId As Guid

    Public Shared Function [Error](message As String) As BaseResponse(Of T)
        Return New BaseResponse(Of T) With {.IsSuccess = False, .ErrorMessage = message}
    End Function

    ''' <summary>
    ''' Success declares its own type parameter G, so it returns BaseResponse(Of G) whatever T is,
    ''' and it leaves ErrorMessage and ClientId unset.
    ''' </summary>
    Public Shared Function Success(Of G)(result As G) As BaseResponse(Of G)
        Return New BaseResponse(Of G) With {.IsSuccess = True, .Result = result}
    End Function
End Class
