''' <summary>
''' Checks XML signing through the token-selection dialog. EVAT_SignXMLFile and CONT_SignXml must
''' sign only with a certificate for the given tax code, leaving a signature whose Id is "seller" or
''' "buyer". The open-file dialog's OK path must sign as buyer and write XML, HTML and PDF. Every
''' call that opens Evat_TokenSelect is preceded by ChooseToken, whose timer answers the dialog on
''' the test thread, and SignedAs then verifies the result.
''' </summary>
Public Class SignTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own temporary folder.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    <Fact>
    Public Sub SignXMLFile_SignsAsSellerWithTheChosenCertificate()
        Dim input As String = Path.Combine(folder, "in.xml"), saved As String = Path.Combine(folder, "out.xml")
        File.WriteAllText(input, "<Invoice>" & vbLf & "  <InvcCode>0000001</InvcCode>" & vbLf & "</Invoice>")
        Dim serial As String = ""
        ChooseToken(SerialOf(SellerTax))
        ' On success, the serial of the chosen certificate comes back through the last argument.
        Assert.True(EVAT_SignXMLFile(SellerTax, input, saved, "C1", False, serial))
        Assert.Equal(SerialOf(SellerTax), serial)
        Assert.True(SignedAs(File.ReadAllText(saved), "seller"))
        File.Delete(saved)

        ' A tax code with no certificate makes signing fail.
        Assert.False(EVAT_SignXMLFile("0100000000", input, saved, "C1", False, serial))
        ChooseToken(SerialOf(ExpiredTax))
        ' With False as the fifth argument, the expired certificate is refused and no output file
        ' is written.
        Assert.False(EVAT_SignXMLFile(ExpiredTax, input, saved, "C1", False, serial))
        Assert.False(File.Exists(saved))
        ' Each signing call opens its own dialog, so the answer is set up again. True as the fifth
        ' argument then accepts the expired certificate.
        ChooseToken(SerialOf(ExpiredTax))
        Assert.True(EVAT_SignXMLFile(ExpiredTax, input, saved, "C1", True, serial))
        Assert.Equal(SerialOf(ExpiredTax), serial)
    End Sub

    <Fact>
    Public Sub CONT_SignXml_SignsContentOnlyForTheTokensTaxCode()
        Dim token As New SignTokenEx
        ChooseToken(SerialOf(BuyerTax))
        ' The token is chosen once here and reused by both CONT_SignXml calls.
        Assert.True(token.SelectTokenForMerchant(BuyerTax, "", False, ""))
        Dim content As String = "<Invoice><InvcCode>0000001</InvcCode></Invoice>"
        ' The content is signed in place through its ByRef argument, and "OK" is returned.
        Assert.Equal("OK", CONT_SignXml(token, content, BuyerTax, "hd/01"))
        Assert.True(SignedAs(content, "buyer"))
        Dim other As String = content
        ' A tax code that differs from the token's returns a message and sets the argument to
        ' Nothing, which is why a copy is passed.
        Assert.Equal("Không thể ký số bằng token này, vui lòng kiểm tra token.", CONT_SignXml(token, other, SellerTax, "hd02"))
        Assert.Null(other)
    End Sub

    <Fact>
    Public Sub Start_SignsTheOpenedInvoiceAsBuyerAndRendersIt()
        Dim xml As String = Path.Combine(folder, "hd01.xml"), xslt As String = Path.Combine(folder, "hd01.xslt")
        File.WriteAllText(xml, "<Invoice><InvcCode>0000007</InvcCode><Seller><Name>Công ty Bán</Name></Seller><Items><Item><ItemName>Bút bi</ItemName><Amount>33000</Amount></Item></Items></Invoice>")
        File.WriteAllText(xslt, Template)
        ' The dialog signs for the shared tax code, so the buyer's code is set first.
        Funtion.Evat_TaxNumber = BuyerTax
        Using dialog As New Evat_OpenFile
            dialog.delegOK = AddressOf Program.SignOpenedInvoice
            ' The dialog is shown because Button.PerformClick raises Click only on a control that
            ' can be selected.
            dialog.Show()
            dialog.txtXMLFile.Text = xml
            dialog.txtXsltFile.Text = xslt
            ChooseToken(SerialOf(BuyerTax))
            ' The message handler must be set up before the click; said() is read after the
            ' message box has closed.
            Dim said = AnswerMessage()
            dialog.btnOK.PerformClick()
            ' The outputs are named after the input's base name with "_buyer" added, and are
            ' written beside it.
            Dim signed As String = Path.Combine(folder, "hd01_buyer")
            Assert.Equal("Success|Đã ký hóa đơn:" & vbNewLine & signed & ".xml" & vbNewLine & signed & ".html" & vbNewLine & signed & ".pdf", said())
            Assert.True(SignedAs(File.ReadAllText(signed & ".xml"), "buyer"))
            Assert.Contains("<td>Bút bi</td><td>33000</td>", File.ReadAllText(signed & ".html"))
            Assert.StartsWith("%PDF", File.ReadAllText(signed & ".pdf"))
        End Using

        Funtion.Evat_TaxNumber = "0100000000"
        Dim refused = AnswerMessage()
        ' Called directly, without the dialog, a tax code with no certificate ends in a warning
        ' message and no signature.
        Program.SignOpenedInvoice(xml, xslt)
        Assert.StartsWith("Warning|Không chọn được chữ ký số hợp lệ", refused())
    End Sub
End Class
