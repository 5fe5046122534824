''' <summary>
''' Checks that EInvoiceEx, filled by LoadInvoice from a DataSet shaped like the invoice query
''' result, exposes the invoice row's fields, its merchant, FTP and mail settings, and a store name.
''' It also checks that CreateXMLData followed by GenHtml renders that invoice through its XSLT
''' template. InvoiceData builds the DataSet in memory, so no database is needed: table 0 holds one
''' invoice row and table 1 its lines. Each test makes its own EInvoiceEx and calls LoadInvoice
''' before anything else reads it.
''' </summary>
Public Class InvoiceTests
    ' What GetInforVAT hands back: the invoice row and its lines.
    Private Function InvoiceData() As DataSet
        Dim ds As New DataSet
        Dim invoice = ds.Tables.Add()
        ' Rows.Add below fills columns by position, so this list of text columns and the five
        ' typed columns after it must keep the same order as the values given there.
        For Each column In {"OID", "SampleID", "SampleCode", "InvcCode", "InvcSign", "CmpnID", "TaxNumber", "MerchantName", "PaymObjcName", "BuyerLegalName", "BuyerEmail", "XsltFile", "UploadAddress", "ServerMail", "CCMail"}
            invoice.Columns.Add(column)
        Next
        invoice.Columns.Add("InvcDate", GetType(Date))
        invoice.Columns.Add("PortEmail", GetType(Integer))
        invoice.Columns.Add("Invc_signed", GetType(Boolean))
        invoice.Columns.Add("Invc_IsDelete", GetType(Boolean))
        invoice.Columns.Add("InvcContent", GetType(Byte()))
        ' CCMail is DBNull and there is no buyer tax column, and the test expects both to come
        ' back as empty strings. InvcContent is DBNull and must come back as Nothing.
        invoice.Rows.Add("O1", "S1", "01GTKT", "0000012", "AA/26E", "C1", SellerTax, "Công ty Bán", "Nguyễn Văn Mua", "Công ty Mua", "buyer@buyer.vn", "mau.xslt", "ftp://127.0.0.1", "127.0.0.1", DBNull.Value, New Date(2026, 12, 1), 25, True, True, DBNull.Value)
        ' The lines table is tied to the invoice by OID "O1". Amount is Double, so the rendered
        ' HTML shows 33000 and 55000 without decimals.
        Dim lines = ds.Tables.Add()
        lines.Columns.Add("OID")
        lines.Columns.Add("ItemName")
        lines.Columns.Add("Amount", GetType(Double))
        lines.Rows.Add("O1", "Bút bi", 33000)
        lines.Rows.Add("O1", "Giấy A4", 55000)
        Return ds
    End Function

    <Fact>
    Public Sub LoadInvoice_FillsFieldsLinesAndSettings()
        Dim invoice As New EInvoiceEx
        Assert.True(invoice.LoadInvoice(InvoiceData()))
        ' The expected display name is the PaymObjcName value, not BuyerLegalName.
        Assert.Equal({"O1", "S1", "0000012", "AA/26E", "Nguyễn Văn Mua", "buyer@buyer.vn", "", ""}, {invoice.OID, invoice.Evat_SampleID, invoice.Evat_InvcCode, invoice.Evat_InvcSign, invoice.Evat_buyerDisplayName, invoice.Evat_buyerEmail, invoice.Evat_buyerTaxCode, invoice.sendMailConfig.Evat_CCMail})
        Assert.Equal(New Date(2026, 12, 1), invoice.Evat_InvcDate)
        Assert.Equal({"C1", SellerTax, "Công ty Bán"}, {invoice.MerchantInfo.Evat_MerchantID, invoice.MerchantInfo.Evat_TaxNumber, invoice.MerchantInfo.Evat_MerchantName})
        Assert.True(invoice.IsSigned)
        ' Invc_IsDelete is True, so the status is CANCELED even though Invc_signed is also True.
        Assert.Equal(EInvoiceEx.InvStatus.CANCELED, invoice.status)
        Assert.Null(invoice.Evat_InvcContent)
        Assert.Equal("ftp://127.0.0.1", invoice.ftpConfig.Evat_UploadAddress)
        Assert.True(invoice.sendMailConfig.IsValidMailServer)
        ' The expected name is InvcSign with its slash removed, then InvcCode, then OID, joined by
        ' underscores: "AA/26E", "0000012" and "O1" give "AA26E_0000012_O1".
        Assert.Equal("AA26E_0000012_O1", invoice.CreateStoreName())
        ' Two calls must agree, so the name cannot carry a time or counter.
        Assert.Equal(invoice.CreateStoreName(), invoice.CreateStoreName())

        Dim empty = InvoiceData()
        empty.Tables(0).Rows.Clear()
        ' An invoice table with no rows makes LoadInvoice return False, just as Nothing does.
        Assert.False(New EInvoiceEx().LoadInvoice(empty))
        Assert.False(New EInvoiceEx().LoadInvoice(Nothing))
    End Sub

    <Fact>
    Public Sub CreateXMLData_ThenGenHtml_ShowsTheInvoiceThroughItsTemplate()
        Dim folder As String = NewFolder()
        ' The template is named after the row's XsltFile and placed in the folder given to
        ' CreateXMLData as its template source.
        File.WriteAllText(Path.Combine(folder, "mau.xslt"), Template)
        Dim invoice As New EInvoiceEx
        invoice.LoadInvoice(InvoiceData())
        Dim xml As String = Path.Combine(folder, "hd.xml")
        invoice.CreateXMLData(xml, folder, EInvoiceEx.InvStatus.PREPARE)
        ' CreateXMLData copies the template beside the XML under the XML's base name, so "hd.xml"
        ' gets "hd.xslt".
        Assert.Equal(Template, File.ReadAllText(Path.Combine(folder, "hd.xslt")))
        Dim html As String = "", xslt As String = "", xmlText As String = ""
        ' GenHtml hands back the HTML, XSLT and XML texts through its last three arguments and
        ' also writes the HTML file.
        invoice.GenHtml(xml, Path.Combine(folder, "hd.xslt"), Path.Combine(folder, "hd.html"), html, xslt, xmlText)
        Assert.Equal(Template, xslt)
        Assert.Equal(File.ReadAllText(xml), xmlText)
        Assert.Equal(html, File.ReadAllText(Path.Combine(folder, "hd.html")))
        ' The status passed to CreateXMLData (PREPARE) reaches the XML and shows up in the h2
        ' heading.
        Assert.Contains("HÓA ĐƠN 0000012</h1><h2>PREPARE</h2>", html)
        Assert.Contains("Công ty Bán - Công ty Mua", html)
        Assert.Contains("<td>Bút bi</td><td>33000</td>", html)
        Assert.Contains("<td>Giấy A4</td><td>55000</td>", html)

        ' When the named template is absent, CreateXMLData still runs but leaves no .xslt copy
        ' beside the XML.
        invoice.Evat_XsltFile = "missing.xslt"
        invoice.CreateXMLData(Path.Combine(folder, "hd2.xml"), folder, EInvoiceEx.InvStatus.RAW)
        Assert.False(File.Exists(Path.Combine(folder, "hd2.xslt")))
    End Sub
End Class
