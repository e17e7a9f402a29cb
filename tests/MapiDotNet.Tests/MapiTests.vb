''' <summary>
''' Tests how Mapi builds a message and sends it, judged by what the mail program reports back. The
''' first test points the MAPI32_OUT environment variable at a temp file before Send, then compares
''' its whole text with the expected headers, blank separator and body. The second test makes Send
''' fail twice: once through a deleted attachment, then by pointing windir at the temp folder.
''' Environment variables are process-wide, so the tests that change them restore them in Finally.
''' </summary>
Public Class MapiTests

    <Fact>
    Public Sub SendHandsEveryPartToTheMailProgram()
        Dim attachment As String = Path.GetTempFileName()
        Dim output As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("MAPI32_OUT", output)
        Try
            Dim message As New Mapi()
            message.AddToRecipient("Ann Lee", "ann@example.org")
            ' A recipient given only an address comes out with that address as its name too, as
            ' the expected bob line shows.
            message.AddToRecipient("bob@example.org")
            message.AddCcRecipient("Cy", "cy@example.org")
            message.BccRecipients.Add(New MapiRecipient("di@example.org"))
            message.Subject = "Report"
            message.Body = "Hi Ann," & vbLf & "see the report."
            message.AddAttachment(attachment)
            message.Send()

            ' The lines are joined with vbLf, and the final empty entry makes the text end in a
            ' line feed.
            Assert.Equal(String.Join(vbLf,
                "To: Ann Lee <ann@example.org>",
                "To: bob@example.org <bob@example.org>",
                "Cc: Cy <cy@example.org>",
                "Bcc: di@example.org <di@example.org>",
                "Subject: Report",
                "Attachment: " & Path.GetFileName(attachment) & " (" & attachment & ")",
                "",
                "Hi Ann,",
                "see the report.",
                ""), File.ReadAllText(output))
        Finally
            ' Setting the variable to Nothing removes it for the rest of the process.
            Environment.SetEnvironmentVariable("MAPI32_OUT", Nothing)
            File.Delete(attachment)
            File.Delete(output)
        End Try
    End Sub

    <Fact>
    Public Sub SendRaisesTheMailProgramsFailureToItsCaller()
        Dim attachment As String = Path.GetTempFileName()
        Dim message As New Mapi()
        message.AddToRecipient("ann@example.org")
        message.AddAttachment(attachment)
        ' AddAttachment already accepted the file, so only Send sees that it is gone and reports
        ' error code 11.
        File.Delete(attachment)

        Dim ex = Assert.Throws(Of MapiException)(Sub() message.Send())
        Assert.Equal("A problem occurred using MAPI. Error code is: 11", ex.Message)

        Dim windir As String = Environment.GetEnvironmentVariable("windir")
        ' With windir pointed at the temp folder, MAPISendMail cannot be loaded, which gives the
        ' second message.
        Environment.SetEnvironmentVariable("windir", Path.GetTempPath())
        Try
            ex = Assert.Throws(Of MapiException)(Sub() message.Send())
            Assert.Equal("MAPISendMail could not be loaded from mapi32.dll.", ex.Message)
        Finally
            Environment.SetEnvironmentVariable("windir", windir)
        End Try
    End Sub

    <Fact>
    Public Sub AddAttachmentRefusesMissingFileAndListsExistingOne()
        Dim message As New Mapi()
        ' A fresh GUID name under the temp folder gives a path that does not exist.
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim ex = Assert.Throws(Of MapiException)(Sub() message.AddAttachment(missing))
        Assert.Equal("File does not exist.", ex.Message)
        ' The refused file is not added to Attachments.
        Assert.Empty(message.Attachments)

        Dim existing As String = Path.GetTempFileName()
        Try
            message.AddAttachment(existing)
            Assert.Equal({existing}, message.Attachments)
        Finally
            File.Delete(existing)
        End Try
    End Sub

End Class
