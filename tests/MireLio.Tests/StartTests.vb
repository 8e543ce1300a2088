Imports System.Diagnostics

Public Class StartTests
    ''' <summary>
    ''' Runs mono MireLio.exe (with the Outlook stand-in beside it) in a new working folder.
    ''' </summary>
    Private Shared Function Run(withAttachment As Boolean) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "mirelio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Under mono on Unix the backslashes are not separators and "C:" is not a root.
        ' Path.Combine therefore creates one file with this whole name inside the folder, holding
        ' 5 bytes.
        If withAttachment Then File.WriteAllText(Path.Combine(folder, "C:\path\to\your\attachment.txt"), "hello")
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MireLio.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = folder
        Using started = Process.Start(info)
            ' The output is read to its end before WaitForExit. Waiting first could block if the
            ' child fills the output pipe.
            Dim output = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub Main_ShowsTheMailWithItsAttachmentOrTheError()
        Dim shown = Run(True)
        Assert.Contains("To: recipient_email@example.com", shown)
        Assert.Contains("Subject: Test Subject", shown)
        Assert.Contains("Attachment: C:\path\to\your\attachment.txt (5 bytes)", shown)
        ' Without the file, the program prints only this error line and no mail.
        Assert.Equal("Error: Cannot find this file. Verify the path and file name are correct.", Run(False).Trim())
    End Sub
End Class
