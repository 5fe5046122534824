''' <summary>
''' Exercises the invoice workflow end to end against the EVAT and PVAT databases. Each test seeds
''' an invoice, then drives signing, cancelling, converting, replacing, template filling, lookups or
''' mailing. It then reads table rows, stored zipped XML and files on disk back to check the
''' outcome. The constructor sets the seller tax number, and xUnit builds a new instance for each
''' test, so a test that changes that number does not pass the change on. SignNew yields a signed
''' invoice and StoredXml unzips what a row stores for an invoice; the tests build on both.
''' </summary>
Public Class DatabaseTests
    Public Sub New()
        UseDatabases()
        ' CancelConvertReplace_ResignAndFlag overwrites this with another tax code to make a
        ' conversion fail, so each new instance sets the seller back here.
        Funtion.Evat_TaxNumber = SellerTax
    End Sub

    ' Signs the seeded invoice Oid with the seller's certificate chosen in the dialog.
    Private Function SignNew(Optional ByRef token As SignTokenEx = Nothing) As String
        ' SeedInvoice returns a bare id, and every query below builds keys from it by prefix: O
        ' for the invoice OID, S for its template and C for its company.
        Dim id As String = SeedInvoice()
        ' The certificate dialog that signing opens is answered in advance only when no token came
        ' in; the token is ByRef so a caller can hand the same variable to later EVAT_Sign calls.
        If token Is Nothing Then ChooseToken(SerialOf(SellerTax))
        Assert.True(EVAT_Sign("O" & id, token))
        Return id
    End Function

    ' The XML that the stored content of an invoice unzips to.
    Private Function StoredXml(oid As String, Optional database As String = "EVAT", Optional table As String = "Evat_Invoices where OID") As String
        Dim folder As String = NewFolder()
        ' The table argument carries its key column, so the string joins straight onto " = 'id'":
        ' StoredXml("S" & id, "PVAT", "Evat_Public where SampleID") reads InvcContent from
        ' Evat_Public where SampleID = 'S…' in PVAT.
        File.WriteAllBytes(Path.Combine(folder, "c.zip"), Query("select InvcContent from " & table & " = '" & oid & "'", database)("InvcContent"))
        ExtractZipFile(Path.Combine(folder, "c.zip"), "")
        ' Single throws unless the unzipped content holds exactly one xml file, which is why every
        ' call extracts into its own fresh folder.
        Return File.ReadAllText(Directory.GetFiles(folder, "*.xml").Single())
    End Function

    ''' <summary>
    ''' The first signing on a fresh template numbers the invoice 0000001, and the range row, store
    ''' names and published link below all reuse that number.
    ''' </summary>
    <Fact>
    Public Sub Sign_NumbersSignsStoresAndPublishesTheInvoice()
        Dim token As SignTokenEx = Nothing
        Dim id As String = SignNew(token)
        Dim invoice As DataRow = Query("select * from Evat_Invoices where OID = 'O" & id & "'")
        Assert.Equal({"0000001", SerialOf(SellerTax)}, {invoice("InvcCode"), invoice("TokenSerial")})
        Assert.True(invoice("Invc_signed"))
        Assert.True(Query("select SampleActive from Evat_Sample_Range where SampleID = 'S" & id & "' and SampleNo = '0000001'")("SampleActive"))
        Dim xml As String = StoredXml("O" & id)
        Assert.True(SignedAs(xml, "seller"))
        Assert.Contains("<Status>PREPARE</Status>", xml)
        Assert.Contains("<ItemName>Giấy A4</ItemName>", xml)
        Assert.True(SignedAs(StoredXml("S" & id, "PVAT", "Evat_Public where SampleID"), "seller"))
        ' The link joins the template symbol AA/26E with its slash dropped, the number 0000001 and
        ' the OID, then signed.html.
        Assert.Equal("AA26E_0000001_O" & id & "signed.html", Query("select LinkHtml from Evat_Public where SampleID = 'S" & id & "'", "PVAT")("LinkHtml"))
        ' Signed files are kept beside the program under EVAT, then the company folder, the
        ' template folder and a folder named after the store name.
        Dim store As String = Path.Combine(ProgramFolder, "EVAT", "C" & id, "S" & id, "AA26E_0000001_O" & id)
        Assert.True(File.Exists(Path.Combine(store, "AA26E_0000001_O" & id & "signed.xml")))
        ' Only the signed copy may remain; an unsigned xml under the same store name must not be
        ' left behind.
        Assert.False(File.Exists(Path.Combine(store, "AA26E_0000001_O" & id & ".xml")))

        ' Type 1 notes the adjustment on the referenced range; type 4 cancels the replaced invoice.
        Dim adjusting As String = SeedInvoice()
        ConnectSQL_SR.setData("update Evat_Invoices set RefInvcType = 1, RefInvcSampleID = 'S" & id & "', RefInvcCode = '0000001' where OID = 'O" & adjusting & "'", Funtion.strCn_EVAT, True)
        ' The last argument is the adjustment description, which lands in Invc_DescripDC of the
        ' range row that RefInvcSampleID and RefInvcCode point to.
        Assert.True(EVAT_Sign("O" & adjusting, token, 0, "Điều chỉnh giá"))
        Dim range As DataRow = Query("select * from Evat_Sample_Range where SampleID = 'S" & id & "' and SampleNo = '0000001'")
        Assert.Equal({"0000001", "Điều chỉnh giá"}, {range("InvcDC_By"), range("Invc_DescripDC")})
        Assert.True(range("Invc_IsDC"))

        Dim replacing As String = SeedInvoice()
        ConnectSQL_SR.setData("update Evat_Invoices set RefInvcType = 4, RefInvcOID = 'O" & id & "' where OID = 'O" & replacing & "'", Funtion.strCn_EVAT, True)
        ChooseToken(SerialOf(SellerTax))
        Assert.True(EVAT_Sign("O" & replacing, token))
        ' Signing a type 4 invoice flags the invoice named by RefInvcOID as deleted and rewrites
        ' its stored XML with status CANCELED.
        Assert.True(Query("select Invc_IsDelete from Evat_Invoices where OID = 'O" & id & "'")("Invc_IsDelete"))
        Assert.Contains("<Status>CANCELED</Status>", StoredXml("O" & id))

        ' A replaced invoice that cannot be cancelled fails the signing.
        Dim orphan As String = SeedInvoice()
        ConnectSQL_SR.setData("update Evat_Invoices set RefInvcType = 4, RefInvcOID = 'none' where OID = 'O" & orphan & "'", Funtion.strCn_EVAT, True)
        ' The OID 'none' matches no invoice, so the replaced invoice cannot be cancelled and
        ' EVAT_Sign returns False.
        Assert.False(EVAT_Sign("O" & orphan, token))
    End Sub

    <Fact>
    Public Sub CancelConvertReplace_ResignAndFlag()
        Dim id As String = SignNew()
        ChooseToken(SerialOf(SellerTax), 2)
        Assert.True(EVAT_Cancel("O" & id, "Sai thông tin"))
        Dim invoice As DataRow = Query("select * from Evat_Invoices where OID = 'O" & id & "'")
        Assert.True(invoice("Invc_IsDelete"))
        ' The cancel date must equal Today exactly, so it is stored without a time of day.
        Assert.Equal(Today, CDate(invoice("Invc_CancelDate")))
        Dim range As DataRow = Query("select * from Evat_Sample_Range where SampleID = 'S" & id & "' and SampleNo = '0000001'")
        Assert.True(range("Invc_IsDelete"))
        Assert.Equal("Sai thông tin", range("Invc_DescripDelete"))
        ' Cancelling rewrites the stored XML, and the rewritten copy still carries the seller's
        ' signature.
        Assert.True(SignedAs(StoredXml("O" & id), "seller"))

        ChooseToken(SerialOf(SellerTax), 2)
        Assert.True(EVAT_Convert("O" & id, "Chuyển đổi"))
        Assert.True(Query("select Invc_Convert from Evat_Invoices where OID = 'O" & id & "'")("Invc_Convert"))
        Assert.Equal("Chuyển đổi", Query("select Invc_DescripConvert from Evat_Sample_Range where SampleID = 'S" & id & "' and SampleNo = '0000001'")("Invc_DescripConvert"))
        Assert.Contains("<Status>CONVERTED</Status>", StoredXml("O" & id))

        ' Under a different tax code the second conversion fails, and the failure clears both the
        ' Invc_Convert flag and the description that the first conversion set.
        Funtion.Evat_TaxNumber = "0100000000"
        Assert.False(EVAT_Convert("O" & id, "Lần hai"))
        Assert.False(Query("select Invc_Convert from Evat_Invoices where OID = 'O" & id & "'")("Invc_Convert"))
        Assert.Equal("", Query("select Invc_DescripConvert from Evat_Sample_Range where SampleID = 'S" & id & "' and SampleNo = '0000001'")("Invc_DescripConvert"))

        ' Replace still succeeds under the changed tax code, and it leaves Invc_Convert unset.
        Assert.True(EVAT_Replace("O" & id, "0000001", "AA/26E", Today, "S" & id, "Thay thế", True))
        Assert.False(Query("select Invc_Convert from Evat_Invoices where OID = 'O" & id & "'")("Invc_Convert"))
    End Sub

    <Fact>
    Public Sub TemplateAndContent_AreFilledStoredAndRendered()
        Dim id As String = SignNew()
        ' GetInforVAT returns the data set that LoadInvoice fills the invoice object from.
        Dim ds As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT 'O" & id & "'", Funtion.strCn_EVAT, True)
        Dim invoice As New EInvoiceEx
        invoice.LoadInvoice(ds)
        ' With the PVAT content row gone, EVAT_Content has to write it again, which the InvcXslt
        ' query below checks.
        ConnectSQL_SR.setData("delete from Evat_Sample_Content where SampleID = 'S" & id & "'", Funtion.strCn_PVAT, True)
        Dim folder As String = NewFolder()
        ' Both paths share the store name, so the xslt and the html written later sit beside the
        ' signed xml, differing only in extension.
        Dim xml As String = Path.Combine(folder, invoice.CreateStoreName() & "signed.xml"), xslt As String = Path.ChangeExtension(xml, ".xslt")
        EVAT_Content(xslt, xml, invoice)
        ' In the written xslt the placeholders are filled with BG and LOGO, while the company
        ' template in EVAT keeps its @IMAGE_BACKGROUND@ placeholder.
        Assert.Contains("data-bg=""BG"" data-logo=""LOGO""", File.ReadAllText(xslt))
        Assert.Contains("data-bg=""BG""", Query("select InvcXslt from Evat_Sample_Content where SampleID = 'S" & id & "'", "PVAT")("InvcXslt"))
        Assert.Contains("@IMAGE_BACKGROUND@", Query("select XsltContent from EVat_Samples_ByCompanyinfo where SampleID = 'S" & id & "'")("XsltContent"))
        Assert.True(SignedAs(invoice.Evat_InvoiceXml, "seller"))
        Assert.Contains("<td>Bút bi</td><td>33000</td>", invoice.Evat_InvoiceHtml)
        ' The html rendered on the invoice object is also written beside the xml with the .html
        ' extension.
        Assert.Equal(invoice.Evat_InvoiceHtml, File.ReadAllText(Path.ChangeExtension(xml, ".html")))

        ' A failing EVAT write reaches the caller, and PVAT is not written.
        invoice.Evat_InvcCode = "0000099"
        Assert.Throws(Of SqlClient.SqlException)(Sub() EVAT_ContentPublic(invoice, "update NoSuchTable set x = 1", ""))
        ' 0000099 was set only on the object, so the database still holding 0000001 shows the
        ' failed update changed nothing.
        Assert.Equal("0000001", Query("select InvcCode from Evat_Invoices where OID = 'O" & id & "'")("InvcCode"))
        ' CLng makes the comparison with 0L independent of the integer type that count(*) comes
        ' back as.
        Assert.Equal(0L, CLng(Query("select count(*) as n from Evat_Public where SampleID = 'S" & id & "' and InvcCode = '0000099'", "PVAT")("n")))
    End Sub

    <Fact>
    Public Sub Queries_AnswerFromTheData()
        Dim id As String = SeedInvoice()
        ' Two more invoices on the same template: 0000012 and 0000003. As strings 0000012 is the
        ' highest, so only it counts as the last one.
        ConnectSQL_SR.setData("insert into Evat_Invoices (OID, CmpnID, SampleID, InvcCode) values ('P" & id & "', 'C" & id & "', 'S" & id & "', '0000012'), ('Q" & id & "', 'C" & id & "', 'S" & id & "', '0000003')", Funtion.strCn_EVAT, True)
        Assert.True(EVAT_IsLastInvoice("0000012", "S" & id))
        Assert.False(EVAT_IsLastInvoice("0000003", "S" & id))
        ' An unknown template gives False rather than an error.
        Assert.False(EVAT_IsLastInvoice("0000001", "none"))
        Assert.Equal("S" & id, EVAT_CheckInfoSample("C" & id).Rows.Cast(Of DataRow).Single()("SampleID"))
        Assert.Empty(EVAT_CheckInfoSample("none").Rows)
        ' Each query names its single result Valu, the column dbGetValue_BySQLcommand reads.
        Assert.Equal("0000012", dbGetValue_BySQLcommand("select max(InvcCode) as Valu from Evat_Invoices where SampleID = 'S" & id & "'"))
        ' No row and a SQL null both come back as Nothing.
        Assert.Null(dbGetValue_BySQLcommand("select InvcCode as Valu from Evat_Invoices where OID = 'none'"))
        Assert.Null(dbGetValue_BySQLcommand("select null as Valu", Funtion.strCn_PVAT))
        ' For the same failing query getDataDs returns Nothing while setData throws SqlException,
        ' so setData callers must handle errors themselves.
        Assert.Null(ConnectSQL_SR.getDataDs("select * from NoSuchTable", "", True))
        Assert.Throws(Of SqlClient.SqlException)(Sub() ConnectSQL_SR.setData("select * from NoSuchTable", "", True))
    End Sub

    <Fact>
    Public Sub MailSend_RefusesWithoutMailServerOrBuyerAddress()
        Dim id As String = SeedInvoice()
        ' With the merchant's mail server cleared, sending stops and writes a log row of type -1
        ' naming the function, the merchant and the reason.
        ConnectSQL_SR.setData("update Evat_Merchants set ServerMail = '' where CmpnID = 'C" & id & "'", Funtion.strCn_EVAT, True)
        Assert.False(EVAT_MailSend("O" & id, "", False, Funtion.strCn_EVAT, Funtion.strCn_PVAT))
        Dim log As DataRow = Query("select * from Evat_SQLLogs where LogOID = 'O" & id & "'")
        Assert.Equal({"-1", "EVAT_MailSend", "C" & id, "Chưa cấu hình mail server"}, {log("LogType").ToString(), log("ThID"), log("MerchantID"), log("LogInfo")})
        ' An empty OID is refused as well.
        Assert.False(EVAT_MailSend("", ""))

        id = SeedInvoice()
        ' A buyer address that is not an e-mail address also makes sending return False.
        ConnectSQL_SR.setData("update Evat_Invoices set BuyerEmail = 'không có' where OID = 'O" & id & "'", Funtion.strCn_EVAT, True)
        Assert.False(EVAT_MailSend("O" & id, "", False, Funtion.strCn_EVAT, Funtion.strCn_PVAT))
    End Sub
End Class
