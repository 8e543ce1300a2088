''' <summary>
''' Main uses late-bound COM automation to start Outlook and create a mail item. It fills in the
''' recipient, subject and body, and it adds the attachment only when a path is given. It then shows
''' the message modally with Display(True). Any exception is written to the console. The Finally
''' block forces a collection and waits for finalizers, which releases the runtime's references to
''' the Outlook objects.
''' </summary>
Module Module1
    Sub Main()
        ' Email details
        Dim recipientEmail As String = "recipient_email@example.com"
        Dim subject As String = "Test Subject"
        Dim body As String = "This is a test email with an attachment."
        Dim attachmentPath As String = "C:\path\to\your\attachment.txt"

        Try
            ' Create Outlook application
            Dim outlookApp = CreateObject("Outlook.Application")
            Dim mailItem = outlookApp.CreateItem(0) ' olMailItem

            ' Set email details
            mailItem.To = recipientEmail
            mailItem.Subject = subject
            mailItem.Body = body

            ' Add attachment if specified
            If Not String.IsNullOrEmpty(attachmentPath) Then
                mailItem.Attachments.Add(attachmentPath)
            End If

            ' Display the email
            mailItem.Display(True)

        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
        Finally
            ' Clean up
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Module
