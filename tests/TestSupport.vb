Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the servers that tests/run.sh starts, the certificates it makes, and a
''' driver that answers the dialogs the program opens, from a timer of the test's own thread.
''' </summary>
Module TestSupport
    Public Const SellerTax As String = "0101234567"
    Public Const BuyerTax As String = "0309876543"
    Public Const ExpiredTax As String = "0311112222"
    Public ReadOnly FtpUrl As String = Environment.GetEnvironmentVariable("GARLAREN_FTP")
    Public ReadOnly FtpRoot As String = Environment.GetEnvironmentVariable("GARLAREN_FTP_ROOT")
    Public ReadOnly SmtpPort As Integer = CInt(Environment.GetEnvironmentVariable("GARLAREN_SMTP_PORT"))
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(SignTokenEx).Assembly.Location)

    Public Function Connection(database As String) As String
        Return "Data Source=" & Environment.GetEnvironmentVariable("GARLAREN_SQL") & ";Initial Catalog=" & database & ";User ID=sa;Password=sa;Encrypt=False"
    End Function

    Public Sub UseDatabases()
        Funtion.strCn_EVAT = Connection("EVAT")
        Funtion.strCn_PVAT = Connection("PVAT")
    End Sub

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    Public Function SerialOf(taxCode As String) As String
        Return New SignTokenEx().GetAllTokenOfMerchant(taxCode)(0).SerialNumber
    End Function

    ''' <summary>
    ''' Runs answer once on the first shown form that fits, then stops.
    ''' </summary>
    Public Sub WhenShown(fits As Func(Of Form, Boolean), answer As Action(Of Form))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim shown As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso fits(f))
                If shown Is Nothing Then Return
                timer.Stop()
                timer.Dispose()
                answer(shown)
            End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Picks the row of serial in the next Evat_TokenSelect and presses CHỌN, in as many dialogs as
    ''' times says, one after the other.
    ''' </summary>
    Public Sub ChooseToken(serial As String, Optional times As Integer = 1)
        WhenShown(Function(f) TypeOf f Is Evat_TokenSelect,
            Sub(f)
                Dim grid As DataGridView = CType(f, Evat_TokenSelect).DataGridViewInfo
                For Each row As DataGridViewRow In grid.Rows
                    If row.Cells("SerialNumber").Value = serial Then grid.CurrentCell = row.Cells("SerialNumber")
                Next
                CType(f, Evat_TokenSelect).Cmd_Active.PerformClick()
                If times > 1 Then ChooseToken(serial, times - 1)
            End Sub)
    End Sub

    ''' <summary>
    ''' Closes the next message box with result and hands back its title and text when it closes.
    ''' </summary>
    Public Function AnswerMessage(Optional result As DialogResult = DialogResult.OK) As Func(Of String)
        Dim said As String = Nothing
        WhenShown(Function(f) f.GetType().Name = "MessageBoxForm",
            Sub(f)
                said = f.Text & "|" & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                f.DialogResult = result
            End Sub)
        Return Function() said
    End Function

    ''' <summary>
    ''' A merchant Cid with one sample Sid and one invoice Oid of two lines in EVAT; returns id.
    ''' </summary>
    Public Function SeedInvoice() As String
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        ConnectSQL_SR.setData("insert into Evat_Merchants (CmpnID, TaxNumber, MerchantName, CmpnKey, UploadAddress, UserUpload, PassUpload, ServerMail, PortEmail, IsSSLEmail, UserEmail, SenderEmail, CCMail, BCCMail, Title) " &
            "values ('C" & id & "', '" & SellerTax & "', N'Công ty Bán', 'K" & id & "', '" & FtpUrl & "', 'garla', 'garla', '127.0.0.1', " & SmtpPort & ", 0, 'sender@seller.vn', 'invoice@seller.vn', 'cc1@seller.vn;cc2@seller.vn', 'bcc@seller.vn', N'Hóa đơn @So_Hoa_Don của @Cong_ty_Ban')", Funtion.strCn_EVAT, True)
        ConnectSQL_SR.setData("insert into EVat_Samples_ByCompanyinfo (CmpnID, SampleID, SampleCode, XsltFile, XsltContent, BackgroundBase64, LogoBase64, IsGetCodeAfter, SystemTest_Frm, SystemTest_End) " &
            "values ('C" & id & "', 'S" & id & "', '01GTKT', 'S" & id & ".xslt', N'" & Template.Replace("'", "''") & "', 'BG', 'LOGO', 1, '2000-01-01', '2000-01-02')", Funtion.strCn_EVAT, True)
        ConnectSQL_SR.setData("insert into Evat_Invoices (OID, CmpnID, SampleID, InvcCode, InvcSign, InvcDate, CustomerID, PaymObjcName, BuyerTaxCode, BuyerLegalName, BuyerEmail, PrivateCode, RefInvcType) " &
            "values ('O" & id & "', 'C" & id & "', 'S" & id & "', '0000000', 'AA/26E', '2026-12-01', 'KH1', N'Nguyễn Văn Mua', '" & BuyerTax & "', N'Công ty Mua', 'buyer@buyer.vn', 'P" & id & "', 0)", Funtion.strCn_EVAT, True)
        ConnectSQL_SR.setData("insert into Evat_InvoiceItems (OID, ItemNo, ItemName, Unit, Qtty, Price, VATRate, Amount) values ('O" & id & "', 1, N'Bút bi', N'Cây', 3, 10000, 10, 33000), ('O" & id & "', 2, N'Giấy A4', N'Ram', 1, 50000, 10, 55000)", Funtion.strCn_EVAT, True)
        Return id
    End Function

    Public Function Query(sql As String, Optional database As String = "EVAT") As DataRow
        Return ConnectSQL_SR.getDataDs(sql, Connection(database), True).Tables(0).Rows(0)
    End Function

    ' A small invoice template; the lines and the placeholders show in its HTML.
    Public Const Template As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""html"" indent=""no""/><xsl:template match=""/Invoice"">" &
        "<html><body data-bg=""@IMAGE_BACKGROUND@"" data-logo=""@COMPANY_LOGO@""><h1>HÓA ĐƠN <xsl:value-of select=""InvcCode""/></h1><h2><xsl:value-of select=""Status""/></h2><p><xsl:value-of select=""Seller/Name""/> - <xsl:value-of select=""Buyer/LegalName""/></p>" &
        "<table><xsl:for-each select=""Items/Item""><tr><td><xsl:value-of select=""ItemName""/></td><td><xsl:value-of select=""Amount""/></td></tr></xsl:for-each></table></body></html></xsl:template></xsl:stylesheet>"
End Module

Module Signatures
    ''' <summary>
    ''' True when the XML holds a Signature with that Id and it verifies.
    ''' </summary>
    Public Function SignedAs(xml As String, id As String) As Boolean
        Dim doc As New Xml.XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        For Each node As Xml.XmlElement In doc.GetElementsByTagName("Signature", Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)
            If node.GetAttribute("Id") <> id Then Continue For
            Dim signed As New Security.Cryptography.Xml.SignedXml(doc)
            signed.LoadXml(node)
            Return signed.CheckSignature()
        Next
        Return False
    End Function
End Module

Module CertificateCheck
    ' For tests/run.sh: exits 0 when the store holds a certificate with its key for each tax code
    ' given (Mono misses the key of some imported PFX files, which are then made anew).
    Function Main(taxCodes As String()) As Integer
        Return If(taxCodes.All(Function(tax) New SignTokenEx().GetAllTokenOfMerchant(tax) IsNot Nothing), 0, 1)
    End Function
End Module
