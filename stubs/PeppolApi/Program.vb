' Stand-in for the Peppol access-point API (which can't be had here): serves HTTP on 127.0.0.1 at
' the given port for the one supplier key (header x-fits-supplier). Peppol/Invoice takes a UBL 2.1
' Invoice or CreditNote and, when its receiver is a participant, stores it in the outbox under a
' new documentId; Peppol/IsCustomerOnPeppol answers from the participants file (SCHEME:ID a line).
' Usage: PeppolApi PORT KEY PARTICIPANTS.txt OUTBOX
Imports System.Net
Imports System.Text.Json

Module Program
    Private ReadOnly ClientId As Guid = Guid.NewGuid()

    Sub Main(args As String())
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: PeppolApi PORT KEY PARTICIPANTS.txt OUTBOX")
            Environment.Exit(2)
        End If
        Dim participants = File.ReadAllLines(args(2)).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToHashSet()
        Directory.CreateDirectory(args(3))
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"Peppol API stand-in listening on http://127.0.0.1:{args(0)}/")
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request
            Dim answer As Object = Nothing
            If request.Headers("x-fits-supplier") <> args(1) Then
                context.Response.StatusCode = 401
            ElseIf request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath = "/Peppol/Invoice" Then
                Using reader As New StreamReader(request.InputStream)
                    answer = SendInvoice(reader.ReadToEnd(), participants, args(3))
                End Using
            ElseIf request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath = "/Peppol/IsCustomerOnPeppol" Then
                answer = Reply(True, participants.Contains(request.QueryString("listId") & ":" & request.QueryString("identifier")), Nothing)
            Else
                context.Response.StatusCode = 404
            End If
            If answer IsNot Nothing Then
                Dim body = JsonSerializer.SerializeToUtf8Bytes(answer)
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
            context.Response.Close()
        Loop
    End Sub

    Private Function Reply(success As Boolean, result As Object, [error] As String) As Object
        Return New With {.success = success, .result = result, .error = [error], .clientId = ClientId}
    End Function

    ''' <summary>
    ''' The receiver is the EndpointID (with its schemeID) of AccountingCustomerParty.
    ''' </summary>
    Private Function SendInvoice(json As String, participants As HashSet(Of String), outbox As String) As Object
        Dim document As XDocument
        Try
            document = XDocument.Parse(JsonDocument.Parse(json).RootElement.GetProperty("ubl").GetString())
        Catch ex As Exception
            Return Reply(False, Nothing, "The request holds no UBL document: " & ex.Message)
        End Try
        Dim root = document.Root.Name
        If root <> XName.Get("Invoice", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2") AndAlso
           root <> XName.Get("CreditNote", "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2") Then
            Return Reply(False, Nothing, $"{root} is not a UBL 2.1 Invoice or CreditNote.")
        End If
        Dim cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
        Dim cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        Dim endpoint = document.Root.Element(cac + "AccountingCustomerParty")?.Element(cac + "Party")?.Element(cbc + "EndpointID")
        Dim receiver = $"{endpoint?.Attribute("schemeID")?.Value}:{endpoint?.Value}"
        If Not participants.Contains(receiver) Then
            Return Reply(False, Nothing, $"The receiver {receiver} is not on Peppol.")
        End If
        Dim documentId = Guid.NewGuid().ToString()
        document.Save(Path.Combine(outbox, documentId & ".xml"))
        Return Reply(True, New With {.documentId = documentId, .needsPolling = False, .hasBeenSent = True, .status = 3}, Nothing)
    End Function
End Module
