' Stand-in for Outlook (which can't be had here): the application object that
' CreateObject("Outlook.Application") gives, with only what MireLio's Sub Main calls. Display shows
' the mail as text on the console instead of opening a window.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ProgId("Outlook.Application")>
Public Class Application

    ''' <summary>
    ''' Item type 0 is a mail item, the only kind the stand-in makes.
    ''' </summary>
    Public Function CreateItem(itemType As Integer) As MailItem
        If itemType <> 0 Then Throw New ArgumentException("Only mail items (0) can be created.")
        Return New MailItem
    End Function
End Class

Public Class MailItem
    Public Property [To] As String
    Public Property Subject As String
    Public Property Body As String
    Public ReadOnly Property Attachments As New Attachments

    Public Sub Display(modal As Boolean)
        Console.WriteLine("To: " & [To])
        Console.WriteLine("Subject: " & Subject)
        Console.WriteLine()
        Console.WriteLine(Body)
        For Each attachment In Attachments.Files
            Console.WriteLine($"Attachment: {attachment.Name} ({attachment.Length} bytes)")
        Next
    End Sub
End Class

Public Class Attachments
    Public ReadOnly Files As New List(Of FileInfo)

    ''' <summary>
    ''' Raises, as Outlook does, when the file does not exist.
    ''' </summary>
    Public Sub Add(path As String)
        Dim file As New FileInfo(path)
        If Not file.Exists Then Throw New FileNotFoundException("Cannot find this file. Verify the path and file name are correct.", path)
        Files.Add(file)
    End Sub
End Class
