Imports System.Text.RegularExpressions

Public Class MailFtpTests
    ''' <summary>
    ''' xUnit builds a new instance per test, so every test starts with the test connection strings
    ''' and the seller tax code set in the shared Funtion state.
    ''' </summary>
    Public Sub New()
        UseDatabases()
        Funtion.Evat_TaxNumber = SellerTax
    End Sub

    ' The text of the first message received that holds marker and whose subject holds subjectPart,
    ' with its decoded subject on the first line; it waits for it up to 30 seconds.
    Private Function WaitForMail(marker As String, subjectPart As String) As String
        ' 150 passes with a 200 ms pause each bound the wait to about 30 seconds.
        For attempt As Integer = 1 To 150
            ' Every pass rereads the whole "new" folder of the maildir named by GARLAREN_MAIL_DIR,
            ' so a matching mail left by an earlier test can be returned as well.
            For Each f In Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("GARLAREN_MAIL_DIR"), "new"))
                Dim text As String = File.ReadAllText(f)
                ' The subject may be folded over several lines; the continuation lines start with
                ' a space or tab. Multiline lets ^ match at each header line.
                Dim header As String = Regex.Match(text, "^Subject:(.*(\r?\n[ \t].*)*)", RegexOptions.Multiline).Groups(1).Value
                ' Only utf-8 encoded-words are kept and concatenated, so a plain unencoded subject
                ' yields "". B words are base64. In Q words, "_" becomes a space and =XX becomes a
                ' byte; for example "H=C3=B3a_" gives bytes 48 C3 B3 61 20, which decode to "Hóa
                ' ".
                Dim subject As String = String.Concat(Regex.Matches(header, "=\?utf-8\?([BQ])\?([^?]*)\?=", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(m) System.Text.Encoding.UTF8.GetString(
                    If(m.Groups(1).Value.ToUpper() = "B", Convert.FromBase64String(m.Groups(2).Value),
                       Regex.Replace(m.Groups(2).Value.Replace("_", " "), "=([0-9A-F]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16))).Select(Function(c) CByte(AscW(c))).ToArray()))))
                ' The decoded subject goes first, so callers can search both it and the raw
                ' message text.
                If text.Contains(marker) AndAlso subject.Contains(subjectPart) Then Return subject & vbLf & text
            Next
            Threading.Thread.Sleep(200)
        Next
        Throw New TimeoutException("no mail with " & marker & ": " & subjectPart)
    End Function

    <Fact>
    Public Sub Upload_CreatesTheNestedFolders()
        ' The remote name is what follows the last backslash, so the file is given by its bare name.
        Dim file As String = Guid.NewGuid().ToString("N") & ".xml", name As String = file
        IO.File.WriteAllText(file, "<Invoice/>")
        Dim top As String = Guid.NewGuid().ToString("N")
        Assert.True(UploadFiletoServer_ByCheckFolder(file, FtpUrl, "garla", "garla", top, "2026", "12"))
        ' A second upload into folders that already exist must also succeed.
        Assert.True(UploadFiletoServer_ByCheckFolder(file, FtpUrl, "garla", "garla", top, "2026", "12"))
        Assert.Equal("<Invoice/>", IO.File.ReadAllText(Path.Combine(FtpRoot, top, "2026", "12", name)))
        ' Empty year and month folders put the file directly under the top folder.
        Assert.True(UploadFiletoServer_ByCheckFolder(file, FtpUrl, "garla", "garla", top, "", ""))
        Assert.True(IO.File.Exists(Path.Combine(FtpRoot, top, name)))
        ' An empty top folder with a blank second folder must make the upload return False rather
        ' than throw.
        Assert.False(UploadFiletoServer_ByCheckFolder(file, FtpUrl, "garla", "garla", "", " ", ""))
    End Sub

    <Fact>
    Public Sub TemplateAndContent_AreFetchedFromFtpWhenMissing()
        Dim id As String = SeedInvoice()
        ' Clearing the stored template forces EVAT_TemplateExecute to fetch it from FTP.
        ConnectSQL_SR.setData("update EVat_Samples_ByCompanyinfo set XsltContent = null where SampleID = 'S" & id & "'", Funtion.strCn_EVAT, True)
        ConnectSQL_SR.setData("update Evat_Invoices set Invc_signed = 1, InvcCode = '0000005' where OID = 'O" & id & "'", Funtion.strCn_EVAT, True)
        Dim invoice As New EInvoiceEx
        invoice.LoadInvoice(ConnectSQL_SR.getDataDs("exec GetInforVAT 'O" & id & "'", Funtion.strCn_EVAT, True))
        ' The merchant's own template folder on FTP is C plus id, then Template.
        Directory.CreateDirectory(Path.Combine(FtpRoot, "C" & id, "Template"))
        File.WriteAllText(Path.Combine(FtpRoot, "C" & id, "Template", "S" & id & ".xslt"), Template)
        Dim xslt As String = Path.Combine(Path.GetTempPath(), id & ".xslt")
        EVAT_TemplateExecute(invoice, xslt)
        ' The sample's BackgroundBase64 and LogoBase64, seeded as 'BG' and 'LOGO', replace the two
        ' @...@ placeholders in the written file.
        Assert.Contains("data-bg=""BG"" data-logo=""LOGO""", File.ReadAllText(xslt))
        ' The fetched template is stored back in EVAT with its placeholders unfilled, while the
        ' PVAT copy checked next has them filled.
        Assert.Equal(Template, Query("select XsltContent from EVat_Samples_ByCompanyinfo where SampleID = 'S" & id & "'")("XsltContent"))
        Assert.Contains("data-logo=""LOGO""", Query("select InvcXslt from Evat_Sample_Content where SampleID = 'S" & id & "'", "PVAT")("InvcXslt"))

        ' The shared Template folder serves what the merchant's lacks.
        Directory.CreateDirectory(Path.Combine(FtpRoot, "Template"))
        File.WriteAllText(Path.Combine(FtpRoot, "Template", "shared" & id & ".xslt"), Template.Replace("HÓA ĐƠN", "CHUNG"))
        ' Clearing the loaded template and naming a file that the merchant folder lacks forces a
        ' second fetch, this time from the shared folder.
        invoice.Evat_InvoiceXslt = ""
        invoice.Evat_XsltFile = "shared" & id & ".xslt"
        EVAT_TemplateExecute(invoice, xslt)
        Assert.Contains("CHUNG", File.ReadAllText(xslt))

        ' A signed invoice with no stored content and no local files is fetched from its FTP folder.
        Dim store As String = invoice.CreateStoreName()
        ' The remote folder mirrors the local one: merchant, then sample, then store name. The
        ' local file below does not exist, which forces the download.
        Dim remote As String = Directory.CreateDirectory(Path.Combine(FtpRoot, "C" & id, "S" & id, store)).FullName
        File.WriteAllText(Path.Combine(remote, store & "signed.xml"), "<Invoice>ftp</Invoice>")
        File.WriteAllText(Path.Combine(remote, store & "signed.html"), "<p>ftp</p>")
        Dim local As String = Path.Combine(ProgramFolder, "EVAT", "C" & id, "S" & id, store, store & "signed.xml")
        EVAT_Content(xslt, local, invoice)
        Assert.Equal({"<Invoice>ftp</Invoice>", "<p>ftp</p>"}, {invoice.Evat_InvoiceXml, invoice.Evat_InvoiceHtml})
        ' DownloadAll returns False when the remote folder does not exist.
        Assert.False(DownloadAll("garla", "garla", FtpUrl & "/none" & id, Path.GetTempPath()))
    End Sub

    <Fact>
    Public Sub MailSend_MailsTheSignedInvoiceWithItsFilesOrAPreview()
        Dim id As String = SeedInvoice()
        ' EVAT_Sign opens the token dialog on this thread, so the timer answering it must be set
        ' up first.
        ChooseToken(SerialOf(SellerTax))
        Assert.True(EVAT_Sign("O" & id, Nothing))
        ' The invoice was seeded with code 0000000, and after signing it is mailed as 0000001.
        Dim store As String = "AA26E_0000001_O" & id
        ' The subject comes from the merchant's Title, with @So_Hoa_Don and @Cong_ty_Ban replaced
        ' by the invoice code and the merchant name.
        Dim mail As String = WaitForMail(store & "signed.pdf", "Hóa đơn 0000001 của Công ty Bán")
        ' Both CC addresses come from the semicolon-separated CCMail, and the signed XML and XSLT
        ' go along with the PDF.
        For Each part In {"<invoice@seller.vn>", "buyer@buyer.vn", "cc1@seller.vn", "cc2@seller.vn", store & "signed.xml", store & "signed.xslt"}
            Assert.Contains(part, mail)
        Next
        ' The BCC address must reach the mail as a recipient without showing up as a Bcc header.
        Assert.Matches("X-RcptTo: .*bcc@seller.vn", mail)
        Assert.DoesNotContain("Bcc:", mail)
        ' IsMail may be set after the mail arrives, so it is polled for up to 10 seconds (50 × 200
        ' ms).
        For attempt As Integer = 1 To 50
            If Query("select IsMail from Evat_Invoices where OID = 'O" & id & "'")("IsMail") Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.True(Query("select IsMail from Evat_Invoices where OID = 'O" & id & "'")("IsMail"))

        ConnectSQL_SR.setData("update Evat_Invoices set Invc_IsDelete = 1 where OID = 'O" & id & "'", Funtion.strCn_EVAT, True)
        Assert.True(EVAT_MailSend("O" & id, "", False, Funtion.strCn_EVAT, Funtion.strCn_PVAT))
        ' A deleted invoice is mailed again with a deletion prefix in front of the usual subject.
        WaitForMail(store & "signed.pdf", "HÓA ĐƠN XÓA - Hóa đơn 0000001 của Công ty Bán")

        Dim unsigned As String = SeedInvoice()
        ' An unsigned invoice gets a preview PDF named after its still-zero code instead of the
        ' signed files.
        Assert.True(EVAT_MailSend("O" & unsigned, "", False, Funtion.strCn_EVAT, Funtion.strCn_PVAT))
        WaitForMail("0000000_preview_mail.pdf", "HÓA ĐƠN XEM TRƯỚC - Công ty Bán")
        ' The preview leaves no template file in the program's EVAT/Template folder and does not
        ' set IsMail.
        Assert.False(File.Exists(Path.Combine(ProgramFolder, "EVAT", "Template", "S" & unsigned & ".xslt")))
        Assert.False(Query("select IsMail from Evat_Invoices where OID = 'O" & unsigned & "'")("IsMail"))
    End Sub

    <Fact>
    Public Sub SendMail_DeliversWithCcAndAttachment()
        ' The random suffix makes the attachment name unique, so WaitForMail matches only this
        ' run's message.
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "hoadon" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".pdf")
        File.WriteAllText(attachment, "%PDF-1.4")
        Util.SendMail("127.0.0.1", SmtpPort, False, "user@seller.vn", "pw", "to@buyer.vn", "Thông báo hóa đơn", "Nội dung", {"cc@buyer.vn"}, attachment, "from@seller.vn", "Công ty Bán")
        Dim mail As String = WaitForMail(Path.GetFileName(attachment), "Thông báo hóa đơn")
        Assert.Contains("to@buyer.vn", mail)
        Assert.Contains("cc@buyer.vn", mail)
        Assert.Contains("from@seller.vn", mail)
        ' SendMail must let SmtpException through when the port cannot be reached.
        Assert.Throws(Of Net.Mail.SmtpException)(Sub() Util.SendMail("127.0.0.1", 1, False, "u@x.vn", "p", "to@buyer.vn", "x", "y"))
    End Sub
End Class
