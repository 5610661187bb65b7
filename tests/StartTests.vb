Public Class StartTests
    <Fact>
    Public Sub Start_WithServerAndActiveAccount_KeepsRunningWithEmptyLog()
        Using product As New Product()
            product.StartProgram()
            ' Past the first tick of the timer, which reads the queue.
            Assert.False(product.Program.WaitForExit(13000))
            Assert.Equal("", product.Log)
        End Using
    End Sub

    <Fact>
    Public Sub Start_NothingListensAtTheServerPort_EndsAndLogsWhy()
        Using product As New Product()
            Product.WriteLocalData(product.Folder, Product.FreePort())
            product.StartProgram()
            Assert.True(product.Program.WaitForExit(30000))
            Assert.Contains("initializeConnectionObject", product.Log)
        End Using
    End Sub

    ' With no product name the start fails, and the program ends rather than run without its timer.
    <Fact>
    Public Sub Start_WithoutTaccConfigOrItsProductName_LogsAndEnds()
        Using product As New Product()
            IO.File.Delete(Path.Combine(product.Binn, "TACC_Config.XML"))
            product.StartProgram()
            Assert.True(product.Program.WaitForExit(30000))
            Assert.Contains("TACC_Config.XML file is missing", product.Log)
            IO.File.WriteAllText(Path.Combine(product.Binn, "TACC_Config.XML"), "<TACC></TACC>")
            product.StartProgram()
            Assert.True(product.Program.WaitForExit(30000))
        End Using
    End Sub

    ' A product name the code does not know builds the class name with no suffix, and the dealer
    ' values come from auth.cfg in the product folder (bin/, as these tests are built in bin/binn).
    <Fact>
    Public Sub InitApplicationPrep_UnknownProduct_HandsAuthCfgDealerValuesToAppProp()
        IO.File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../auth.cfg"),
            "[dealer]" & vbLf & "DealerId=D42" & vbLf & "DealerName=Acme Dealers" & vbLf & "ContactNumber=555-0100" & vbLf &
            "ContactMailId=help@acme.example" & vbLf & "Website=acme.example" & vbLf & "ShortName=Acme" & vbLf)
        InitApplicationPrep("Unknown")
        Assert.Equal("AppPropMailService.clsInit", objAP.GetType().FullName)
        Assert.Equal({"D42", "Acme Dealers", "555-0100", "help@acme.example", "acme.example", "", "Acme"},
                     {objAP.DealerId, objAP.DealerName, objAP.ContactNumber, objAP.ContactMailId, objAP.Website, objAP.HelpDocumentLink, objAP.ShortName})
    End Sub
End Class
