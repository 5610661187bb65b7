''' <summary>
''' Tests the program's sending of queued rows through the Product harness. Each test queues rows
''' with an id, an address and an optional file, waits for the queue to empty, and then checks the
''' captured mails and each row's History entry. MailSendingTests calls MailSending in-process after
''' pointing tmpSMTPPORT at a port from FreePort.
''' </summary>
Public Class SendTests
    <Fact>
    Public Sub QueuedRows_AreSentWithTheirFiles_RecordedAndRemoved()
        Using product As New Product()
            Dim file As String = Path.Combine(product.Folder, "invoice.txt")
            IO.File.WriteAllText(file, "Invoice 7: 42.00")
            product.StartProgram()
            product.Queue(1, "anna@example.com")
            product.Queue(2, "ben@example.com", file)
            product.Queue(3, "not an address")
            product.Queue(4, "dana@example.travel")
            ' On timeout the assertion message is the program's log.
            Assert.True(Product.WaitUntil(Function() product.Queued() = 0, 40), product.Log)
            ' Sorting on the text from "Subject: " onward orders the mails by row (1, 2, 4),
            ' whatever order they were sent in. Row 3's invalid address yields no mail.
            Dim mails As String() = product.Mails().OrderBy(Function(m) m.Substring(m.IndexOf("Subject: "))).ToArray()
            Assert.Equal(3, mails.Length)
            Assert.Contains("To: anna@example.com", mails(0))
            Assert.Contains("Subject: Subject 1", mails(0))
            Assert.Contains("Body 1", mails(0))
            Assert.Contains("To: ben@example.com", mails(1))
            ' The attachment's bytes must decode back to exactly the file's text.
            Assert.Equal("Invoice 7: 42.00", Text.Encoding.UTF8.GetString(Product.Attachment(mails(1), "invoice.txt")))
            Assert.Contains("To: dana@example.travel", mails(2))
            Assert.Equal({"Success", "Success", "Failed Not a valid Email Address", "Success"}, {product.History(1), product.History(2), product.History(3), product.History(4)})
        End Using
    End Sub

    ' Each file branch ends its tick; the row queued behind the oversized file is still sent.
    <Fact>
    Public Sub ExistingFiles_MissingOversizedOrEmpty_AreFailedAndRemoved()
        Using product As New Product()
            Dim big As String = Path.Combine(product.Folder, "big.pdf")
            Using stream As FileStream = IO.File.Create(big)
                ' SetLength makes an 11,000,000-byte file without writing data, which exceeds the
                ' 10Mb limit in the expected history.
                stream.SetLength(11000000)
            End Using
            Dim empty As String = Path.Combine(product.Folder, "empty.pdf")
            IO.File.WriteAllText(empty, "")
            product.Queue(1, "anna@example.com", Path.Combine(product.Folder, "missing.pdf"))
            product.Queue(2, "anna@example.com", big)
            product.Queue(3, "ben@example.com")
            product.Queue(4, "anna@example.com", empty)
            ' The program starts only after all four rows are queued.
            product.StartProgram()
            Assert.True(Product.WaitUntil(Function() product.Queued() = 0, 60), product.Log)
            Assert.Equal({"Failed Attachment missing", "Failed Attachment size exceeded 10Mb", "Success", "Failed File is corrupt"},
                         {product.History(1), product.History(2), product.History(3), product.History(4)})
            ' Only row 3 produced a mail.
            Assert.Contains("To: ben@example.com", Assert.Single(product.Mails()))
        End Using
    End Sub
End Class

''' <summary>
''' Tests in one xUnit collection run one after another, which matters because this test sets the
''' shared field tmpSMTPPORT.
''' </summary>
<Collection("in-process")>
Public Class MailSendingTests
    <Fact>
    Public Sub MailSending_SmtpServerRefuses_RecordsFailedWithReasonAndRemovesRow()
        Using product As New Product()
            product.Connect()
            tmpSMTPPORT = Product.FreePort()
            product.Queue(1, "anna@example.com")
            MailSending(1, "Subject 1", "Body 1", "anna@example.com")
            ' The history holds "Failed " followed by a non-empty reason.
            Assert.Matches("^Failed .+", product.History(1))
            ' The row is removed even though sending failed.
            Assert.Equal(0L, product.Queued())
        End Using
    End Sub
End Class
