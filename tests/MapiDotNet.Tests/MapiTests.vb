Public Class MapiTests

    <Fact>
    Public Sub AddAttachmentRefusesMissingFileAndListsExistingOne()
        Dim message As New Mapi()
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim ex = Assert.Throws(Of MapiException)(Sub() message.AddAttachment(missing))
        Assert.Equal("File does not exist.", ex.Message)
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
