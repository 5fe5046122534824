''' <summary>
''' One invoice as the EVAT procedure GetInforVAT returns it: table 0 holds the invoice with its
''' sample, merchant, FTP and mail settings, table 1 (when present) its lines. String members are
''' never Nothing.
''' </summary>
Public Class EInvoiceEx
    ''' <summary>
    ''' CreateXMLData writes the member's name (for example "CANCELED") as the Status element.
    ''' </summary>
    Enum InvStatus
        RAW
        PREPARE
        CANCELED
        CONVERTED
        DELETED
    End Enum

    Public OID As String = ""
    Public Evat_SampleID As String = ""
    Public Evat_SampleCode As String = ""
    Public Evat_InvcCode As String = ""
    Public Evat_InvcSign As String = ""
    ''' <summary>
    ''' Keeps the object's creation time when the row's InvcDate is not a date, because LoadInvoice
    ''' overwrites it only when IsDate passes.
    ''' </summary>
    Public Evat_InvcDate As Date = Date.Now
    Public Evat_ReferenNo As String = ""
    Public buyerCsID As String = ""
    Public Evat_buyerTaxCode As String = ""
    Public Evat_buyerDisplayName As String = ""
    Public Evat_buyerLegalName As String = ""
    Public Evat_buyerEmail As String = ""
    Public Evat_XsltFile As String = ""
    Public Evat_InvoiceXslt As String = ""
    Public Evat_BackgroundBase64 As String = ""
    Public Evat_LogoBase64 As String = ""
    Public Evat_InvoiceXml As String = ""
    Public Evat_InvoiceHtml As String = ""
    ' The stored zip of the signed XML, or Nothing.
    Public Evat_InvcContent As Byte() = Nothing
    ' The signed HTML's file name, as EVAT_Sign names it from the current code.
    Public ReadOnly Property Evat_FileNameHtml As String
        Get
            Return CreateStoreName() & "signed.html"
        End Get
    End Property
    Public PrivateCode As String = ""
    Public IsSigned As Boolean = False
    Public status As InvStatus = InvStatus.RAW
    Public rootStoreFolder As String = ""
    Public MerchantInfo As New EInvoiceMerchantInfo
    Public ftpConfig As New EInvoiceFtpConfig("", "", "")
    Public sendMailConfig As New EInvoiceSendMailConfig
    ''' <summary>
    ''' Table 1 of the last loaded set, kept by reference. CreateXMLData writes one Item per row, or
    ''' an empty Items element when this is Nothing.
    ''' </summary>
    Private items As DataTable = Nothing

    ''' <summary>
    ''' Fills the invoice from GetInforVAT's data set; False when it holds no invoice row.
    ''' </summary>
    Public Function LoadInvoice(ds As DataSet) As Boolean
        ' A Nothing set (as getDataDs gives after an error), a set with no tables or an empty
        ' table 0 gives False and leaves every member as it was.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return False
        Dim row As DataRow = ds.Tables(0).Rows(0)
        ' A column missing from table 0 reads as "" through field and as False through flag
        ' instead of throwing, so the set may lack any of these columns.
        Dim field = Function(name As String) If(row.Table.Columns.Contains(name), retString(row(name)), "")
        Dim flag = Function(name As String) row.Table.Columns.Contains(name) AndAlso retBoolean(row(name)) <> 0

        OID = field("OID")
        Evat_SampleID = field("SampleID")
        Evat_SampleCode = field("SampleCode")
        Evat_InvcCode = field("InvcCode")
        Evat_InvcSign = field("InvcSign")
        ' Unlike field, this read needs an InvcDate column to exist. A DBNull value fails IsDate
        ' and leaves the previous date.
        If IsDate(row("InvcDate")) Then Evat_InvcDate = CDate(row("InvcDate"))
        Evat_ReferenNo = field("ReferenceID")
        buyerCsID = field("CustomerID")
        Evat_buyerTaxCode = field("BuyerTaxCode")
        Evat_buyerDisplayName = field("PaymObjcName")
        Evat_buyerLegalName = field("BuyerLegalName")
        Evat_buyerEmail = field("BuyerEmail")
        Evat_XsltFile = field("XsltFile")
        Evat_InvoiceXslt = field("XsltContent")
        Evat_BackgroundBase64 = field("BackgroundBase64")
        Evat_LogoBase64 = field("LogoBase64")
        ' When present and not DBNull, the cell must hold a byte array for CType to succeed. A
        ' missing column or DBNull gives Nothing.
        Evat_InvcContent = If(row.Table.Columns.Contains("InvcContent") AndAlso Not IsDBNull(row("InvcContent")), CType(row("InvcContent"), Byte()), Nothing)
        PrivateCode = field("PrivateCode")
        IsSigned = flag("Invc_signed")
        ' Deletion wins over conversion: with both Invc_IsDelete and Invc_Convert set the status
        ' is CANCELED, and with neither it is RAW. This method never yields PREPARE or DELETED.
        status = If(flag("Invc_IsDelete"), InvStatus.CANCELED, If(flag("Invc_Convert"), InvStatus.CONVERTED, InvStatus.RAW))

        MerchantInfo.Evat_MerchantID = field("CmpnID")
        MerchantInfo.Evat_TaxNumber = field("TaxNumber")
        MerchantInfo.Evat_MerchantName = field("MerchantName")
        MerchantInfo.Evat_CmpnKey = field("CmpnKey")
        ' The whole object is replaced rather than filled in place as MerchantInfo and
        ' sendMailConfig are. A reference to the old ftpConfig keeps the old values.
        ftpConfig = New EInvoiceFtpConfig(field("UploadAddress"), field("UserUpload"), field("PassUpload"))
        With sendMailConfig
            .Evat_ServerMail = field("ServerMail")
            ' CInt rounds half to even (24.5 gives 24, 25.5 gives 26) and throws OverflowException
            ' beyond the Integer range. IsValidMailServer later needs a result above 0.
            .Evat_PortEmail = CInt(retNumeric(field("PortEmail")))
            .Evat_IsSSLEmail = flag("IsSSLEmail")
            .Evat_UserEmail = field("UserEmail")
            .Evat_PassEmail = field("PassEmail")
            .Evat_SenderEmail = field("SenderEmail")
            .Evat_CCMail = field("CCMail")
            .Evat_BCCMail = field("BCCMail")
        End With
        ' With only one table in the set, items becomes Nothing, so lines from an earlier
        ' LoadInvoice are dropped.
        items = If(ds.Tables.Count > 1, ds.Tables(1), Nothing)
        Return True
    End Function

    ''' <summary>
    ''' A file-name-safe name of the invoice: its sign, code and OID.
    ''' </summary>
    Public Function CreateStoreName() As String
        ' The parts are joined before CreateSafeStr: sign "AA", code "0000012" and OID "7" give
        ' CreateSafeStr("AA_0000012_7"). A blank code keeps both separators ("AA__7").
        Return CreateSafeStr(Evat_InvcSign & "_" & Evat_InvcCode & "_" & OID)
    End Function

    ''' <summary>
    ''' Writes the invoice XML (fields, lines and status) at xmlPath, and beside it, under the same
    ''' name with ".xslt", the template templateFolder\Evat_XsltFile when that file is there.
    ''' </summary>
    Public Sub CreateXMLData(xmlPath As String, templateFolder As String, invoiceStatus As InvStatus)
        ' UTF8Encoding(False) writes no byte-order mark at the start of the file.
        Dim settings As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = New Text.UTF8Encoding(False)}
        ' An existing file at xmlPath is overwritten. Ending the Using flushes and closes it
        ' before the template copy below.
        Using w As Xml.XmlWriter = Xml.XmlWriter.Create(xmlPath, settings)
            w.WriteStartElement("Invoice")
            w.WriteElementString("Status", invoiceStatus.ToString())
            w.WriteElementString("OID", OID)
            w.WriteElementString("SampleID", Evat_SampleID)
            w.WriteElementString("SampleCode", Evat_SampleCode)
            w.WriteElementString("InvcSign", Evat_InvcSign)
            w.WriteElementString("InvcCode", Evat_InvcCode)
            ' Only year, month and day are written; the time of day is dropped.
            w.WriteElementString("InvcDate", Evat_InvcDate.ToString("yyyy-MM-dd"))
            w.WriteElementString("ReferenceID", Evat_ReferenNo)
            w.WriteStartElement("Seller")
            w.WriteElementString("TaxNumber", MerchantInfo.Evat_TaxNumber)
            w.WriteElementString("Name", MerchantInfo.Evat_MerchantName)
            w.WriteEndElement()
            w.WriteStartElement("Buyer")
            w.WriteElementString("CustomerID", buyerCsID)
            w.WriteElementString("TaxCode", Evat_buyerTaxCode)
            w.WriteElementString("DisplayName", Evat_buyerDisplayName)
            w.WriteElementString("LegalName", Evat_buyerLegalName)
            w.WriteElementString("Email", Evat_buyerEmail)
            w.WriteEndElement()
            w.WriteStartElement("Items")
            If items IsNot Nothing Then
                For Each line As DataRow In items.Rows
                    w.WriteStartElement("Item")
                    For Each column As DataColumn In items.Columns
                        ' Every column of table 1 except OID becomes a child named after it. A row
                        ' with ItemNo 1 and ItemName "Pen" gives
                        ' <Item><ItemNo>1</ItemNo><ItemName>Pen</ItemName></Item>.
                        If column.ColumnName <> "OID" Then w.WriteElementString(column.ColumnName, retString(line(column)))
                    Next
                    w.WriteEndElement()
                Next
            End If
            ' The first call closes Items and the second closes Invoice.
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        Dim template As String = IO.Path.Combine(templateFolder, Evat_XsltFile)
        ' Checking for a blank name first stops the combined path from being just templateFolder.
        If Evat_XsltFile <> "" AndAlso IO.File.Exists(template) Then
            ' "out\inv.xml" gets "out\inv.xslt", and an earlier copy is replaced. Without a
            ' template no .xslt is written beside the XML.
            IO.File.Copy(template, IO.Path.ChangeExtension(xmlPath, ".xslt"), True)
        End If
    End Sub

    ''' <summary>
    ''' Transforms xmlPath with xsltPath, writes the HTML at htmlPath and hands back the HTML and
    ''' both source texts.
    ''' </summary>
    Public Sub GenHtml(xmlPath As String, xsltPath As String, htmlPath As String, ByRef html As String, ByRef xslt As String, ByRef xml As String)
        Dim transform As New Xml.Xsl.XslCompiledTransform()
        transform.Load(xsltPath)
        Using writer As New IO.StringWriter()
            ' The stylesheet gets no parameters. Writing to a string first lets the same text be
            ' returned and then saved at htmlPath.
            transform.Transform(xmlPath, Nothing, writer)
            html = writer.ToString()
        End Using
        IO.File.WriteAllText(htmlPath, html)
        ' Both texts are read back from disk after the transform, so they are the files exactly as
        ' they stand.
        xslt = IO.File.ReadAllText(xsltPath)
        xml = IO.File.ReadAllText(xmlPath)
    End Sub
End Class

''' <summary>
''' LoadInvoice fills this object in place rather than replacing it.
''' </summary>
Public Class EInvoiceMerchantInfo
    Public Evat_MerchantID As String = ""
    Public Evat_TaxNumber As String = ""
    Public Evat_MerchantName As String = ""
    Public Evat_CmpnKey As String = ""
End Class

Public Class EInvoiceFtpConfig
    Public Evat_UploadAddress As String
    Public Evat_UserUpload As String
    Public Evat_PassUpload As String

    Public Sub New(address As String, user As String, password As String)
        Evat_UploadAddress = retString(address)
        Evat_UserUpload = retString(user)
        Evat_PassUpload = retString(password)
    End Sub
End Class

Public Class EInvoiceSendMailConfig
    Public Evat_ServerMail As String = ""
    Public Evat_PortEmail As Integer = 0
    Public Evat_IsSSLEmail As Boolean = False
    Public Evat_UserEmail As String = ""
    Public Evat_PassEmail As String = ""
    Public Evat_SenderEmail As String = ""
    Public Evat_CCMail As String = ""
    Public Evat_BCCMail As String = ""

    Public ReadOnly Property IsValidMailServer As Boolean
        Get
            ' A server name of only spaces counts as missing, and port 0 (the default) fails. A
            ' non-blank server with port 25 gives True.
            Return Evat_ServerMail.Trim() <> "" AndAlso Evat_PortEmail > 0
        End Get
    End Property
End Class
