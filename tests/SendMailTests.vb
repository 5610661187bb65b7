' Mail.sendMail, the module's second way to send, as it offers itself: nothing in the program calls it.
<Collection("in-process")>
Public Class SendMailTests
    <Fact>
    Public Sub SendMail_QueuedRowWithPdf_ArrivesFromAccountNameWithAttachment()
        Using product As New Product()
            ' sendMail is called directly in this process, not through StartProgram, so Connect
            ' must set up the connection and mail settings first.
            product.Connect()
            Dim pdf As String = Path.Combine(product.Folder, "report.pdf")
            IO.File.WriteAllText(pdf, "%PDF-1.4 report")
            product.Queue(1, "anna@example.com", pdf)
            ' No wait follows: the assertions expect the mail stored and the row handled by the
            ' time sendMail returns.
            sendMail(1, "Subject 1", "Body 1", "anna@example.com", pdf)
            Dim mail As String = Assert.Single(product.Mails())
            Assert.Contains("From: ""Mail Service"" <mailservice@example.com>", mail)
            Assert.Contains("To: anna@example.com", mail)
            Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Body 1")), mail) ' the UTF-8 body, base64
            Assert.Matches("content-type: application/pdf; name=""?report.pdf", mail)
            Assert.Equal("%PDF-1.4 report", Text.Encoding.ASCII.GetString(Product.Attachment(mail, "report.pdf")))
            Assert.Equal("Success", product.History(1))
            Assert.Equal(0L, product.Queued())
        End Using
    End Sub

    <Fact>
    Public Sub SendMail_InvalidToAddress_RecordsFailedAndRemovesRow()
        Using product As New Product()
            product.Connect()
            product.Queue(1, "not an address")
            sendMail(1, "Subject 1", "Body 1", "not an address")
            ' The bad address leaves the row marked Failed with this description and removed from
            ' the queue, and the SMTP server stores nothing.
            Assert.Equal("Failed invalid ""to"" mailid", product.History(1))
            Assert.Equal(0L, product.Queued())
            Assert.Empty(product.Mails())
        End Using
    End Sub
End Class
