''' <summary>
''' The start: asks the signer's tax code when cfg.conf has none, then opens an invoice file, signs
''' it as its buyer and shows it through its template as HTML and PDF beside it.
''' </summary>
Module Program
    Public Sub Main()
        Application.EnableVisualStyles()
        LoadTaxCode(True)
        If Funtion.Evat_TaxNumber = "" Then
            Dim config As New Evat_Config
            config.handleChangeSetting = AddressOf LoadTaxCode
            Application.Run(config)
            If Funtion.Evat_TaxNumber = "" Then End
        End If
        Dim openFile As New Evat_OpenFile
        openFile.delegOK = AddressOf SignOpenedInvoice
        Application.Run(openFile)
    End Sub

    Private Sub LoadTaxCode(runOK As Boolean)
        Funtion.Evat_TaxNumber = Util.Cfg_Get("taxcode").Trim()
    End Sub

    ''' <summary>
    ''' Evat_OpenFile's OK: the buyer's certificate is chosen, the data file is signed under "buyer"
    ''' and written beside it as name_buyer.xml, then rendered to name_buyer.html and .pdf.
    ''' </summary>
    Public Sub SignOpenedInvoice(fileXMLPath As String, fileXsltPath As String)
        Try
            Dim token As New SignTokenEx
            If Not token.SelectTokenForMerchant(Funtion.Evat_TaxNumber, "", False, "") Then
                Util.ShowMessage(Util.MessageType.Warning, "Không chọn được chữ ký số hợp lệ của mã số thuế " & Funtion.Evat_TaxNumber & ".")
                Return
            End If
            Dim content As String = IO.File.ReadAllText(fileXMLPath)
            Dim name As String = IO.Path.GetFileNameWithoutExtension(fileXMLPath)
            Dim result As String = CONT_SignXml(token, content, Funtion.Evat_TaxNumber, name)
            If result <> "OK" Then
                Util.ShowMessage(Util.MessageType.Error, result)
                Return
            End If
            Dim signedPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(fileXMLPath), name & "_buyer")
            IO.File.WriteAllText(signedPath & ".xml", content)
            Dim html As String = "", xslt As String = "", xml As String = ""
            Call New EInvoiceEx().GenHtml(signedPath & ".xml", fileXsltPath, signedPath & ".html", html, xslt, xml)
            EVAT_PdfFileOfInnerHtml(signedPath & ".pdf", Nothing, html)
            Util.ShowMessage(Util.MessageType.Success, "Đã ký hóa đơn:" & vbNewLine & signedPath & ".xml" & vbNewLine & signedPath & ".html" & vbNewLine & signedPath & ".pdf")
        Catch ex As Exception
            Util.ShowMessage(Util.MessageType.Error, ex.Message)
        End Try
    End Sub
End Module
