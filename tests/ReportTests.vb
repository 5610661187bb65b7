''' <summary>
''' Runs the built program against a Product and checks rows queued with a report id. A working
''' exporter's PDF is mailed as Mail_&lt;id&gt;.pdf and the row ends Success. An exporter that
''' writes nothing, or is absent, leaves the row Failed and sends no mail.
''' </summary>
Public Class ReportTests
    <Fact>
    Public Sub QueuedRowWithReportId_IsSentWithTheExportedPdf()
        Using product As New Product()
            product.Queue(1, "anna@example.com", reportId:="7")
            product.StartProgram()
            Assert.True(Product.WaitUntil(Function() product.Queued() = 0, 40), product.Log)
            Dim pdf As String = Text.Encoding.ASCII.GetString(Product.Attachment(Assert.Single(product.Mails()), "Mail_7.pdf"))
            Assert.StartsWith("%PDF", pdf)
            Assert.Contains("(Report 7 - RPOS7 - MailDB)", pdf)
            Assert.Equal("Success", product.History(1))
            Assert.Contains("Mail_7.pdf,To PDF,7,RPOS7", IO.File.ReadAllText(Path.Combine(product.Binn, "Report_called.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ExporterWritesNothingOrIsMissing_RowIsFailedAndRemoved()
        Using product As New Product()
            Dim exporter As String = Path.Combine(product.Binn, "Report_exporter.exe")
            ' A shell script that exits at once stands in for an exporter that writes no file, and
            ' chmod makes it runnable.
            IO.File.WriteAllText(exporter, "#!/bin/sh" & vbLf & "exit 0" & vbLf)
            Product.Start("chmod", "+x " & exporter).WaitForExit()
            product.Queue(1, "anna@example.com", reportId:="7")
            product.StartProgram()
            Assert.True(Product.WaitUntil(Function() product.Queued() = 0, 40), product.Log)
            ' The exporter is deleted after the first row is handled, so the second row, queued
            ' while the program runs on, meets a missing exporter.
            IO.File.Delete(exporter)
            product.Queue(2, "anna@example.com", reportId:="8")
            Assert.True(Product.WaitUntil(Function() product.Queued() = 0, 40), product.Log)
            Assert.Equal({"Failed No records available", "Failed Report Exporter is missing"}, {product.History(1), product.History(2)})
            Assert.Empty(product.Mails())
        End Using
    End Sub
End Class
