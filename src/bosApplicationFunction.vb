' Runs the e-invoice life cycle and a set of general helpers. An invoice row read through
' getInforVAT is loaded into an EInvoiceEx, written to XML, signed with a token and verified, then
' zipped into Evat_InvcContent. EVAT_ContentPublic stores those bytes in the EVAT database and
' then the PVAT database, and RequestToMailProcess mails the buyer on a background thread.
' EVAT_MailSend rebuilds XML and HTML through EVAT_Content and EVAT_TemplateExecute, renders a PDF
' with SelectPdf and sends it through SendMail_System, while cancel, convert and the replacement
' case of EVAT_Sign re-sign the same invoice with a new status through EVAT_ReSign. The methods
' share Funtion's connection strings and settings and a working folder named EVAT beside the
' executing assembly, keyed by merchant, sample and store name; the rest holds FTP and zip
' transfers, VAT and arithmetic helpers, string tools and the spelling of amounts in Vietnamese
' words.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Ionic.Zip


Module bosApplicationFunction
#Region " bosApplication Variables "

#Region " Kiểm tra Pin Của Laptop "

    Private vpspb As String = ""
    Private dbpb As String = ""
    Private usrdb As String = ""
    Private psdb As String = ""

#End Region


#End Region

#Region " bosApplication Functions "


    ''' <summary>
    ''' Returns True when invcCode matches the highest numeric invoice code stored for sampleID in
    ''' evat_invoices, read with nolock so rows being written are not waited on.
    ''' </summary>
    Public Function EVAT_IsLastInvoice(ByVal invcCode As String, ByVal sampleID As String) As Boolean
        ' Every Invccode of the sample must convert to int or the query fails. An aggregate
        ' without GROUP BY always yields one row, holding NULL when the sample has no invoices, so
        ' the False branch is reached only when the call hands back an empty table.
        Dim dt As DataTable = ConnectSQL_SR.getDataDs("Select Max(convert(int, Invccode)) MaxInvccode From evat_invoices with(nolock) where  sampleID= '" & SqlQuote(sampleID) & "'", Funtion.strCn_EVAT, True).Tables(0)
        If dt.Rows.Count > 0 Then
            ' Both sides go through retNumericOfString before the comparison, so the caller's code
            ' is not compared with the integer maximum as raw text.
            Return retNumericOfString(invcCode, "", "") = retNumericOfString(dt.Rows(0)("MaxInvccode"), "", "")
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Renders InvoiceHtml to an A4 PDF, hands the bytes back through pdfBytes, writes them to
    ''' pdfFile when a path is given and can open the result in its associated viewer. Any failure
    ''' gives False and an error log; EVAT_MailSend treats False as "send without a PDF attachment".
    ''' </summary>
    Public Function EVAT_PdfFileOfInnerHtml(ByRef pdfFile As String, ByRef pdfBytes As Object, Optional ByVal InvoiceHtml As String = "", Optional ByVal isOpenFile As Boolean = False) As Boolean
        Dim rtn As Boolean = False
        Dim converter As New SelectPdf.HtmlToPdf()
        Dim doc As SelectPdf.PdfDocument = Nothing

        Try
            ' The old file is removed before conversion, so a failed run leaves no stale PDF under
            ' that name for a caller that checks File.Exists afterwards.
            If File.Exists(pdfFile) Then
                File.Delete(pdfFile)
            End If

            ' Page set-up matches EVAT_PdfDocOfInnerHtml and EVAT_PdfFileOfHtmlFile: A4 portrait,
            ' laid out at a 900-pixel page width with margins of 20 on every side.
            converter.Options.PdfPageSize = SelectPdf.PdfPageSize.A4
            converter.Options.PdfPageOrientation = SelectPdf.PdfPageOrientation.Portrait
            converter.Options.WebPageWidth = 900
            converter.Options.MarginTop = 20
            converter.Options.MarginLeft = 20
            converter.Options.MarginRight = 20
            converter.Options.MarginBottom = 20
            ' Header and footer are switched off only in this converter; the other two leave them
            ' at the library defaults.
            converter.Options.DisplayHeader = False
            converter.Options.DisplayFooter = False
            doc = converter.ConvertHtmlString(InvoiceHtml)

            ' The bytes are taken before Close, which releases the document.
            pdfBytes = doc.Save()



            doc.Close()

            ' A blank path skips the write, so the method can be used for the bytes alone;
            ' pdfBytes is an Object, so Length is read late-bound from the byte array.
            If Not pdfFile.Trim() = "" Then
                Dim newFile As FileStream = New FileStream(pdfFile, FileMode.Create, FileAccess.Write)
                newFile.Write(pdfBytes, 0, Convert.ToInt32(pdfBytes.Length))
                newFile.Close()
            End If

            rtn = True
            If (isOpenFile) Then
                ' rtn is already True here, but an exception from Process.Start still reaches the
                ' Catch and turns the result to False even though the file was written.
                System.Diagnostics.Process.Start(pdfFile)
            End If

        Catch ex As Exception
            rtn = False

            WriteLogs(False, "EVAT_PdfFileOfInnerHtml | Gen PDF error", ex.Message, CreateLogFile(LogType.ERROR), True)
        End Try
        converter = Nothing

        Return rtn

    End Function
    ''' <summary>
    ''' Builds the same A4 portrait document in memory and returns it open; the caller owns it and
    ''' must Close it after saving. Conversion errors are not caught here and reach the caller.
    ''' </summary>
    Public Function EVAT_PdfDocOfInnerHtml(ByRef pdfFile As String, ByRef pdfBytes As Object, Optional ByVal InvoiceHtml As String = "") As SelectPdf.PdfDocument
        Dim converter As New SelectPdf.HtmlToPdf()

        converter.Options.PdfPageSize = SelectPdf.PdfPageSize.A4
        converter.Options.PdfPageOrientation = SelectPdf.PdfPageOrientation.Portrait
        converter.Options.WebPageWidth = 900
        converter.Options.MarginTop = 20
        converter.Options.MarginLeft = 20
        converter.Options.MarginRight = 20
        converter.Options.MarginBottom = 20

        Dim doc As SelectPdf.PdfDocument = converter.ConvertHtmlString(InvoiceHtml)

        Return doc
    End Function
    ''' <summary>
    ''' Converts an HTML file on disk, loaded as a URL, into a PDF beside it, e.g. C:\inv\a.html
    ''' becomes C:\inv\a.pdf. Nothing happens when the file is absent, and errors are swallowed
    ''' without a log.
    ''' </summary>
    Public Sub EVAT_PdfFileOfHtmlFile(ByVal PathHtml As String)
        Try
            If System.IO.File.Exists(PathHtml) Then

                Dim converter As New SelectPdf.HtmlToPdf()
                converter.Options.PdfPageSize = SelectPdf.PdfPageSize.A4
                converter.Options.PdfPageOrientation = SelectPdf.PdfPageOrientation.Portrait
                converter.Options.WebPageWidth = 900
                converter.Options.MarginTop = 20
                converter.Options.MarginLeft = 20
                converter.Options.MarginRight = 20
                converter.Options.MarginBottom = 20
                ' create a new pdf document converting an url
                Dim doc As SelectPdf.PdfDocument = converter.ConvertUrl(PathHtml)
                doc.Save(PathHtml.Replace(".html", ".pdf"))
                doc.Close()

            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Uploads one local file by FTP into _UploadPath/Folder1/Folder2/Folder3, creating each
    ''' non-blank level first. Returns True once the whole file has been written to the request
    ''' stream and False on any exception.
    ''' </summary>
    Public Function UploadFiletoServer_ByCheckFolder(_FileName As String, _UploadPath As String, _FTPUser As String, _FTPPass As String, ByVal Folder1 As String, ByVal Folder2 As String, ByVal Folder3 As String, Optional ByRef isSuccess As Boolean = True) As Boolean

        Try
            ' Thay đổi hàm upload bằng ftp thay vì upload local

            Dim iPath As String = _UploadPath & "/" & Folder1
            ' The levels nest in order, Folder2 inside Folder1 and Folder3 inside Folder2, so a
            ' blank middle level leaves an empty segment in the deeper paths.
            Dim iPathYear As String = _UploadPath & "/" & Folder1 & "/" & Folder2
            Dim iPathMonth As String = _UploadPath & "/" & Folder1 & "/" & Folder2 & "/" & Folder3
            Dim fileUploadPath As String = ""
            Dim szFileName() As String = _FileName.Split("\") 'split duong dan file 
            ' Only backslashes are split, so C:\out\inv\a.pdf gives a.pdf as the remote name.
            Dim fileName As String = szFileName(szFileName.Length - 1) 'get last item 

            Dim fileToUpload As FileInfo = New FileInfo(_FileName)

            '' Kiem tra thu muc goc
            If Not Folder1.Trim() = "" Then
                ' MakeDirectory fails when the folder already exists, so the error is ignored and
                ' the upload goes on either way.
                Try
                    Dim request1 As Net.FtpWebRequest = CType(Net.WebRequest.Create(New Uri(iPath)), Net.FtpWebRequest)
                    request1.Credentials = New Net.NetworkCredential(_FTPUser, _FTPPass)
                    ' fileUploadPath is set before the request is sent, so it ends at the deepest
                    ' non-blank level whether or not that folder was new.
                    fileUploadPath = iPath
                    request1.Method = Net.WebRequestMethods.Ftp.MakeDirectory
                    request1.GetResponse()
                Catch ex As Exception

                End Try

            End If

            ' Kiem tra thu muc nam
            If Not Folder2.Trim() = "" Then
                Try
                    Dim request2 As Net.FtpWebRequest = CType(Net.WebRequest.Create(New Uri(iPathYear)), Net.FtpWebRequest)
                    request2.Credentials = New Net.NetworkCredential(_FTPUser, _FTPPass)
                    fileUploadPath = iPathYear
                    request2.Method = Net.WebRequestMethods.Ftp.MakeDirectory
                    request2.GetResponse()
                Catch ex As Exception

                End Try

            End If

            ' Kiem tra thu muc thang
            If Not Folder3.Trim() = "" Then
                Try
                    Dim request3 As Net.FtpWebRequest = CType(Net.WebRequest.Create(New Uri(iPathMonth)), Net.FtpWebRequest)
                    request3.Credentials = New Net.NetworkCredential(_FTPUser, _FTPPass)
                    fileUploadPath = iPathMonth
                    request3.Method = Net.WebRequestMethods.Ftp.MakeDirectory
                    request3.GetResponse()
                Catch ex As Exception
                End Try
            End If


            ' With all three folders blank fileUploadPath is still empty, New Uri throws, and the
            ' outer Catch returns False before any data is sent.
            Dim request4 As Net.FtpWebRequest = CType(Net.WebRequest.Create(New Uri(fileUploadPath & "/" & fileName)), Net.FtpWebRequest)
            request4.Credentials = New Net.NetworkCredential(_FTPUser, _FTPPass)
            ' KeepAlive False closes the control connection after this transfer, and the 20-second
            ' timeout bounds the wait for the request stream.
            request4.KeepAlive = False

            request4.Timeout = 20000
            request4.Method = Net.WebRequestMethods.Ftp.UploadFile
            request4.UseBinary = True
            request4.ContentLength = fileToUpload.Length
            ' The file is copied in 2048-byte chunks until Read returns 0, so a large file is
            ' never held in memory whole; ContentLength was set from the file size beforehand.
            Dim iBufferSize As Integer = 2048
            Dim iBuffer(iBufferSize - 1) As Byte
            Dim iRead As Integer
            Dim fStream As FileStream = fileToUpload.OpenRead
            Try
                Dim PostStream As Stream = request4.GetRequestStream
                iRead = fStream.Read(iBuffer, 0, iBufferSize)
                Do While iRead <> 0
                    PostStream.Write(iBuffer, 0, iRead)
                    iRead = fStream.Read(iBuffer, 0, iBufferSize)
                Loop
                PostStream.Close()
                PostStream.Dispose()
                fStream.Close()
                fStream.Dispose()

                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs EVAT_CheckInfoSample for one merchant and returns its first table. Its rows must carry
    ''' SampleID, IsSignServer, IsMailServer, IsPriceBeforVAT, IsGetCodeAfter, SystemTest_Frm and
    ''' SystemTest_End, which EVAT_ReSign and EVAT_Sign read after filtering by SampleID; any
    ''' failure returns Nothing, which both turn into False.
    ''' </summary>
    Public Function EVAT_CheckInfoSample(ByVal MerchantID As String) As DataTable

        Dim dt As DataTable
        Dim sql As String = "Exec   EVAT_CheckInfoSample '" & SqlQuote(MerchantID) & "'"
        Try
            dt = ConnectSQL_SR.getDataDs(sql, Funtion.strCn_EVAT, True).Tables(0)
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Marks an invoice converted after re-signing it with CONVERTED status. If re-signing fails,
    ''' the range and invoice flags are reset to not converted and the description is cleared.
    ''' </summary>
    Public Function EVAT_Convert(_OID As String, ByVal descripChange As String, Optional ByVal signerToken As SignTokenEx = Nothing) As Boolean
        Dim sql As String = ""
        Dim SampleID As String = ""
        Dim InvcCode As String = ""
        Dim InvcSign As String = ""
        Dim InvcDate As DateTime = Now()
        Dim CmpnID As String = ""
        Dim _InvoiceXml As String = ""
        Dim _InvoiceXslt As String = ""
        Dim _InvoiceHtml As String = ""
        Dim CustomerID As String = ""

        'Convert cho Sample mới, lấy thông tin hóa đơn cũ (hóa đơn này được được SẢY RA TỪ)

        Dim ds As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT '" & SqlQuote(_OID) & "'", Funtion.strCn_EVAT, True)
        ' No invoice row means nothing was re-signed, so no flag is written.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' SampleID and invcCode address the Evat_Sample_Range row whose SampleNo is this invoice's
        ' code.
        SampleID = retString(ds.Tables(0).Rows(0)("SampleID"))
        InvcCode = retString(ds.Tables(0).Rows(0)("invcCode"))
        InvcSign = retString(ds.Tables(0).Rows(0)("InvcSign"))
        InvcDate = ds.Tables(0).Rows(0)("InvcDate")
        CmpnID = retString(ds.Tables(0).Rows(0)("CmpnID"))
        CustomerID = retString(ds.Tables(0).Rows(0)("CustomerID"))
        ' EVAT_ReSign with ServiceType.Convert signs and publishes before either branch runs; an
        ' exception it throws leaves both flags untouched and reaches the caller.
        If EVAT_ReSign(_OID, _InvoiceHtml, _InvoiceXslt, _InvoiceXml, ServiceType.Convert, descripChange, signerToken) Then
            ' Both updates go as one batch separated by a carriage return, so the range row and
            ' the invoice row are flagged in a single call.
            sql = "  Update  Evat_Sample_Range set SampleActive = 1, Invc_IsConvert = 1, Invc_DescripConvert = N'" & SqlQuote(descripChange) & "' where SampleID = '" & SqlQuote(SampleID) & "' and SampleNo = '" & SqlQuote(InvcCode) & "'" & vbCr
            sql &= " Update  Evat_Invoices set Invc_Convert = 1 where OID = '" & SqlQuote(_OID) & "'"
            ConnectSQL_SR.setData(sql, Funtion.strCn_EVAT, True)
            Return True
        Else
            sql = " Update Evat_Sample_Range set SampleActive = 1, Invc_IsConvert = 0, Invc_DescripConvert = N'' where SampleID = '" & SqlQuote(SampleID) & "' and SampleNo = '" & SqlQuote(InvcCode) & "'" & vbCr
            sql &= "Update Evat_Invoices set Invc_Convert = 0 where OID = '" & SqlQuote(_OID) & "'"
            ConnectSQL_SR.setData(sql, Funtion.strCn_EVAT, True)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Inserts one row into Evat_SQLLogs with bound parameters, stamped with the server's
    ''' getdate(). A failure is written to the file log and never reaches the caller.
    ''' </summary>
    Public Sub EVAT_WriteSQLLogs(ByVal LogType As Int16, ByVal ThID As String, ByVal MerChantID As String, ByVal LogInfo As String, ByVal LogOID As String)
        Try
            Using cn As New SqlConnection(Funtion.strCn_EVAT), cmd As New SqlCommand("insert into Evat_SQLLogs (LogType, ThID, MerchantID, LogInfo, LogOID, LogDate) values (@LogType, @ThID, @MerchantID, @LogInfo, @LogOID, getdate())", cn)
                cmd.Parameters.AddWithValue("@LogType", LogType)
                cmd.Parameters.AddWithValue("@ThID", ThID)
                cmd.Parameters.AddWithValue("@MerchantID", MerChantID)
                cmd.Parameters.AddWithValue("@LogInfo", LogInfo)
                cmd.Parameters.AddWithValue("@LogOID", LogOID)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The LogType parameter hides the LogType enum inside this method, which is why the
            ' log type is named in full as Util.LogType.SQL.
            WriteLogs(False, "EVAT_WriteSQLLogs", LogOID & " - " & ex.Message, CreateLogFile(Util.LogType.SQL), False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-signs an existing invoice with the status chosen by RequestServType, zips the signed XML
    ''' into Evat_InvcContent, publishes it and queues the buyer mail. Returns False when the
    ''' invoice, its sample settings, a token or a valid signature is not available; an error thrown
    ''' while publishing to EVAT is not caught and reaches the caller.
    ''' </summary>
    Public Function EVAT_ReSign(ByVal oid As String, ByRef oldinvoiceHtml As String, ByRef oldinvoiceXslt As String, ByRef oldinvoiceXml As String, Optional ByVal RequestServType As Int16 = ServiceType.Raw, Optional ByVal descripChange As String = "", Optional ByVal signerToken As SignTokenEx = Nothing) As Boolean
        Dim _MyInvoice As New EInvoiceEx
        Dim _SampleID As String = ""
        Dim _InvcCode As String = ""
        Dim _InvcSign As String = ""
        Dim _CourseType As String
        Dim _CmpnID As String = ""
        Dim _ReferenNo As String = ""
        Dim _ReferenceDate As Date
        Dim _CustomerID As String = ""
        Dim _InvcDate As Date
        Dim RefInvcNo As String
        Dim IsSignServer As Boolean = False
        Dim IsMailServer As Boolean = False

        Dim IsPriceBeforVAT As Boolean = False
        Dim IsGetCodeAfter As Boolean = False

        Dim DateReturn As Date = Date.Now

        Dim stringPublic As String = ""

        Dim ds As DataSet = ConnectSQL_SR.getDataDs("EXEC getInforVAT '" & SqlQuote(oid) & "'", Funtion.strCn_EVAT, True)

        ' An empty result means the OID is unknown; nothing has been written yet, so returning
        ' here leaves no partial files.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' LoadInvoice fills the EInvoiceEx from the same DataSet that the fields below are read
        ' from.
        Call _MyInvoice.LoadInvoice(ds)
        ' Tạo thư mục gốc lưu tập tin Hóa đơn ở vị trí thực thi của ứng dụng
        _MyInvoice.rootStoreFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT")

        _SampleID = ds.Tables(0).Rows(0)("sampleID")
        _InvcCode = retString(ds.Tables(0).Rows(0)("invcCode"))
        _InvcSign = retString(ds.Tables(0).Rows(0)("InvcSign"))
        _InvcDate = ds.Tables(0).Rows(0)("InvcDate")
        _CourseType = retString(ds.Tables(0).Rows(0)("CourseType"))
        _CmpnID = retString(ds.Tables(0).Rows(0)("CmpnID"))
        _ReferenNo = retString(ds.Tables(0).Rows(0)("ReferenceID"))
        _ReferenceDate = ds.Tables(0).Rows(0)("ReferenceDate")
        _CustomerID = retString(ds.Tables(0).Rows(0)("CustomerID"))
        RefInvcNo = retString(ds.Tables(0).Rows(0)("RefInvcNo"))
        ' Sample settings are looked up for the merchant, then narrowed to this invoice's sample.
        Dim dt As DataTable = EVAT_CheckInfoSample(_CmpnID)
        Dim IsValidToken As Boolean = False
        If dt Is Nothing Then
            Return False
        Else
            ' SampleID is placed between single quotes inside the filter expression, so it must
            ' not contain a quote itself.
            dt.DefaultView.RowFilter = "SampleID = '" & _SampleID & "'"
            ' Only the first matching row is read. IsValidToken is True only while now lies inside
            ' the inclusive SystemTest_Frm to SystemTest_End window, and it is passed on as the
            ' system-test flag of token selection.
            If (dt.DefaultView.Count > 0) Then
                IsSignServer = (retBoolean(dt.DefaultView(0)("IsSignServer")) <> 0)
                IsMailServer = (retBoolean(dt.DefaultView(0)("IsMailServer")) <> 0)
                IsPriceBeforVAT = (retBoolean(dt.DefaultView(0)("IsPriceBeforVAT")) <> 0)
                IsGetCodeAfter = (retBoolean(dt.DefaultView(0)("IsGetCodeAfter")) <> 0)
                ' chỉ kiểm tra thời gian
                IsValidToken = IIf(dt.DefaultView(0)("SystemTest_Frm") <= Now() And Now() <= dt.DefaultView(0)("SystemTest_End"), True, False)
            Else
                ' A merchant without a row for this sample cannot be re-signed.
                Return False
            End If
            ' A token is chosen only when the caller passed none. EVAT_SignXMLFile below selects
            ' its own token from the tax number and merchant, so this one decides only whether the
            ' method goes on.
            If (signerToken Is Nothing) Then
                signerToken = New SignTokenEx()
                If Not signerToken.SelectTokenForMerchant(Funtion.Evat_TaxNumber, _CmpnID, IsValidToken, "") Then
                    Return False
                End If
            End If
            ' Invoices loaded without FTP settings take the global upload address and login from
            ' Funtion.
            If (String.IsNullOrEmpty(_MyInvoice.ftpConfig.Evat_UploadAddress.Trim())) Then
                _MyInvoice.ftpConfig = New EInvoiceFtpConfig(Funtion.Evat_UploadAddress, Funtion.Evat_UserUpload, Funtion.Evat_PassUpload)
            End If
            ' get BG,Logo default
            Dim tempFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Template")
            ' The shared Template folder is handed to CreateXMLData; DirExistsFolder creates it on
            ' first use.
            DirExistsFolder(tempFolder)
            Dim storeName As String = _MyInvoice.CreateStoreName()
            ' Per-invoice files live in EVAT\MerchantID\SampleCode\storeName beside the assembly,
            ' and the unsigned XML and every signed file take storeName as their base name.
            Dim fileStore As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", _MyInvoice.MerchantInfo.Evat_MerchantID, _MyInvoice.Evat_SampleCode, storeName)
            DirExistsFolder(fileStore)
            Dim fileXml As String = IO.Path.Combine(fileStore, storeName & ".xml")
            Dim signedXml As String = IO.Path.Combine(fileStore, storeName & "signed.xml")
            Dim signedXslt As String = IO.Path.Combine(fileStore, storeName & "signed.xslt")
            Dim signedHtml As String = IO.Path.Combine(fileStore, storeName & "signed.html")
            Dim filePdf As String = IO.Path.Combine(fileStore, storeName & "signed.pdf")
            ' The status written into the XML is the only step where cancel, inactive, convert and
            ' plain re-sign differ before signing.
            Select Case RequestServType
                Case ServiceType.Cancel, ServiceType.Inactive
                    _MyInvoice.CreateXMLData(fileXml, tempFolder, EInvoiceEx.InvStatus.CANCELED)
                Case ServiceType.Convert
                    _MyInvoice.CreateXMLData(fileXml, tempFolder, EInvoiceEx.InvStatus.CONVERTED)
                Case Else
                    _MyInvoice.CreateXMLData(fileXml, tempFolder, EInvoiceEx.InvStatus.RAW)
            End Select

            Dim tokenSerial As String = ""
            ' Signing writes signedXml and returns the token's serial number through tokenSerial,
            ' which EVAT_ContentPublic stores with the content.
            If Not (EVAT_SignXMLFile(_MyInvoice.MerchantInfo.Evat_TaxNumber, fileXml, signedXml, _CmpnID, IsValidToken, tokenSerial)) Then
                Return False
            End If
            ' The signed XML is zipped under its own file name, read into Evat_InvcContent and the
            ' zip deleted, so only the bytes travel on; EVAT_Content restores the XML by
            ' extracting them under that name.
            Call CompressFile(signedXml, signedXml.Replace(".xml", ".zip"), "")
            _MyInvoice.Evat_InvcContent = System.IO.File.ReadAllBytes(signedXml.Replace(".xml", ".zip"))
            My.Computer.FileSystem.DeleteFile(signedXml.Replace(".xml", ".zip"))
            Try

                ' xoa hd khi REQUEST_HUY, huy du 
                If (RequestServType = ServiceType.Cancel Or RequestServType = ServiceType.Inactive) Then
                    ' Cancel and inactive mark the range row and the invoice deleted, with the run
                    ' date as cancel date in yyyy-MM-dd form; this SQL is prepended to the EVAT
                    ' batch, so flags and content go in one call.
                    stringPublic &= " Update Evat_Sample_Range set SampleActive = 1, Invc_IsDelete = 1, Invc_DescripDelete = N'" & SqlQuote(descripChange) & "' where SampleID = '" & SqlQuote(_SampleID) & "' and SampleNo = '" & SqlQuote(_InvcCode) & "'" & vbCr
                    stringPublic &= " Update Evat_Invoices set Invc_IsDelete = 1, Invc_CancelDate='" & DateReturn.ToString("yyyy-MM-dd") & "' where OID = '" & SqlQuote(oid) & "'"
                End If

            Catch ex As Exception

            End Try

            ' EVAT_ContentPublic rethrows an EVAT failure and this method does not catch it, so
            ' EVAT_Cancel and EVAT_Convert see an exception rather than False.
            EVAT_ContentPublic(_MyInvoice, stringPublic, tokenSerial)
            ' The mail is queued only for a valid buyer address; the request joins the OID and
            ' both connection strings with '~', and the worker tries twice.
            If IsValidEmailAddress(_MyInvoice.Evat_buyerEmail) Then
                Dim OID_CnEVat As String = oid & "~" & Funtion.strCn_EVAT & "~" & Funtion.strCn_PVAT
                RequestToMailProcess(OID_CnEVat, 2)
            End If
            Try
                ' These remove the unsigned intermediates: with "signed.html" replaced,
                ' INV01signed.html becomes INV01.html. File.Delete does not fail on a missing
                ' file, so absent intermediates need no check.
                System.IO.File.Delete(signedHtml.Replace("signed.html", ".html"))
                System.IO.File.Delete(signedXslt.Replace("signed.xslt", ".xslt"))
                System.IO.File.Delete(signedXml.Replace("signed.xml", ".xml"))
                System.IO.File.Delete(filePdf.Replace("signed.pdf", ".pdf"))
            Catch ex As Exception
            End Try
            Return True
        End If
    End Function
    ''' <summary>
    ''' Cancels an invoice by re-signing it through EVAT_ReSign as CANCELED, which also marks its
    ''' range and invoice rows deleted with descripChange as the reason. Returns False for an
    ''' unknown OID or a failed re-sign.
    ''' </summary>
    Public Function EVAT_Cancel(ByVal oid As String, ByVal descripChange As String, Optional ByRef signerToken As SignTokenEx = Nothing) As Boolean
        Dim RST As Boolean = False
        Dim _InvoiceXml As String = ""
        Dim _InvoiceXslt As String = ""
        Dim _InvoiceHtml As String = ""
        Dim _invc_Code As String = ""
        Dim _Sample_ID As String = ""
        Dim _invc_sign As String = ""
        Dim _Cmpn_ID As String = ""

        Dim ds As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT '" & SqlQuote(oid) & "'", Funtion.strCn_EVAT, True)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return RST
        End If
        _Sample_ID = retString(ds.Tables(0).Rows(0)("SampleID"))
        _invc_Code = retString(ds.Tables(0).Rows(0)("invcCode"))
        _invc_sign = retString(ds.Tables(0).Rows(0)("InvcSign"))
        _Cmpn_ID = retString(ds.Tables(0).Rows(0)("CmpnID"))

        ' EVAT_ReSign takes the token ByVal, so a token it selects is not handed back through this
        ' ByRef parameter.
        If EVAT_ReSign(oid, _InvoiceHtml, _InvoiceXslt, _InvoiceXml, ServiceType.Cancel, descripChange, signerToken) Then
            RST = True

        Else
            RST = False

        End If

        Return RST

    End Function

    ''' <summary>
    ''' Writes the XSLT text to pXslfile, replacing any existing file; no placeholders are filled
    ''' here.
    ''' </summary>
    Public Sub EVAT_Template(ByVal pstrInvcXslt As String, ByVal pXslfile As String)
        File.WriteAllText(pXslfile, pstrInvcXslt)
    End Sub
    ''' <summary>
    ''' Runs a query whose first table has a column named Valu and returns that value from the first
    ''' row. No table, no row or a DBNull value give Nothing; a result without a Valu column raises
    ''' an error.
    ''' </summary>
    Public Function dbGetValue_BySQLcommand(ByVal pstrSqlReturn_Valu As String, Optional ByVal strCn As String = "") As Object
        Dim dtsSqlRtn As DataSet = ConnectSQL_SR.getDataDs(pstrSqlReturn_Valu, strCn, True)
        If dtsSqlRtn.Tables.Count > 0 Then
            If dtsSqlRtn.Tables(0).DefaultView.Count > 0 Then
                If Not IsDBNull(dtsSqlRtn.Tables(0).DefaultView(0).Item("Valu")) Then
                    Return dtsSqlRtn.Tables(0).DefaultView(0).Item("Valu")
                Else : Return Nothing
                End If

            Else : Return Nothing
            End If
        Else : Return Nothing
        End If
    End Function
    Public Sub EVAT_TemplateExecute(ByRef invoice As EInvoiceEx, ByVal pXslfile As String)
        Dim pstrInvcXslt As String = retString(invoice.Evat_InvoiceXslt)

        '20200113 fix hinh nen,logo,bg sau nay thay doi
        Dim imagebackground As String = retString(invoice.Evat_BackgroundBase64)
        Dim companylogo As String = retString(invoice.Evat_LogoBase64)

        If pstrInvcXslt <> "" Then
            ' When PVAT has no Evat_Sample_Content row for the sample yet, the template is stored
            ' first; the query returns a single Valu of 1 or 0.
            If retNumeric(dbGetValue_BySQLcommand("if exists(select 1 from Evat_Sample_Content with(nolock) where SampleID='" & SqlQuote(invoice.Evat_SampleID) & "') select 1 as Valu else select 0 as Valu",
             Funtion.strCn_PVAT)) = 0 Then
                EVAT_TemplateDataUpdate(invoice, "")
            End If


            ' The placeholders are replaced in a local copy, so invoice.Evat_InvoiceXslt keeps
            ' them for later calls.
            If pstrInvcXslt.Contains("@IMAGE_BACKGROUND@") Then
                pstrInvcXslt = pstrInvcXslt.Replace("@IMAGE_BACKGROUND@", imagebackground)
            End If
            If pstrInvcXslt.Contains("@COMPANY_LOGO@") Then
                pstrInvcXslt = pstrInvcXslt.Replace("@COMPANY_LOGO@", companylogo)
            End If

            IO.File.WriteAllText(pXslfile, pstrInvcXslt)

        Else
            ' This is the same EVAT\Template folder that EVAT_ReSign and EVAT_MailSend use, joined
            ' here with backslashes.
            Dim tempFolder As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\EVAT\Template"
            Dim xslName As String = retString(invoice.Evat_XsltFile)
            Dim downloadUrl As String
            ' A file already in the folder is used without contacting FTP, so a changed template
            ' on the server is read only once the local copy is removed.
            If Not File.Exists(tempFolder & "\" & xslName) Then
                ' update tạo đường dẫn cho phù hợp
                downloadUrl = UrlCombineLib.UrlCombine.Combine(invoice.ftpConfig.Evat_UploadAddress, invoice.MerchantInfo.Evat_MerchantID, "Template")
                Try
                    ' The merchant's own Template folder is tried first. Download throws on
                    ' failure, which sends control to the shared Template folder at the root of
                    ' the upload address; an error there reaches the caller.
                    Download(tempFolder, invoice.Evat_XsltFile, downloadUrl, invoice.ftpConfig.Evat_UserUpload, invoice.ftpConfig.Evat_PassUpload)
                Catch ex As Exception
                    ' Bo sung thu muc template không cần thiết
                    downloadUrl = UrlCombineLib.UrlCombine.Combine(invoice.ftpConfig.Evat_UploadAddress, "Template")
                    Download(tempFolder, invoice.Evat_XsltFile, downloadUrl, invoice.ftpConfig.Evat_UserUpload, invoice.ftpConfig.Evat_PassUpload)
                End Try

            End If

            ' If neither download produced the file, pXslfile is left as it was.
            If File.Exists(tempFolder & "\" & xslName) Then
                invoice.Evat_InvoiceXslt = File.ReadAllText(tempFolder & "\" & xslName)
                ' The downloaded text is stored through EVAT_TemplateDataUpdate before the
                ' placeholders are filled, so the EVAT copy keeps them and only PVAT gets the
                ' filled version.
                EVAT_TemplateDataUpdate(invoice, "")
                pstrInvcXslt = invoice.Evat_InvoiceXslt

                If pstrInvcXslt.Contains("@IMAGE_BACKGROUND@") Then
                    pstrInvcXslt = pstrInvcXslt.Replace("@IMAGE_BACKGROUND@", imagebackground)
                End If
                If pstrInvcXslt.Contains("@COMPANY_LOGO@") Then
                    pstrInvcXslt = pstrInvcXslt.Replace("@COMPANY_LOGO@", companylogo)
                End If
                IO.File.WriteAllText(pXslfile, pstrInvcXslt)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Fills _pInvoice's XML and HTML and leaves them as files next to pXmlfile, choosing by what
    ''' the invoice already holds. Zipped content without XML text is extracted and transformed with
    ''' the template; XML text is written out, re-zipped and republished; with neither, a signed
    ''' invoice reuses local files or downloads its folder from FTP. EVAT_TemplateExecute runs first
    ''' so pXslfile is in place for the transform.
    ''' </summary>
    Public Sub EVAT_Content(ByVal pXslfile As String, ByVal pXmlfile As String, ByRef _pInvoice As EInvoiceEx)


        ' Replace changes every "xml" in the path, e.g. INV01signed.xml becomes INV01signed.zip.
        Dim _InvoiceZip As String = pXmlfile.Replace("xml", "zip")
        ' yêu cầu tải Template

        EVAT_TemplateExecute(_pInvoice, pXslfile)

        ' IsDBNull guards content loaded straight from a database column, and an empty
        ' Evat_InvoiceXml means the text has not been rebuilt yet.
        If Not IsDBNull(_pInvoice.Evat_InvcContent) AndAlso _pInvoice.Evat_InvcContent IsNot Nothing AndAlso _pInvoice.Evat_InvoiceXml = "" Then
            Dim newFile As FileStream = New FileStream(_InvoiceZip, FileMode.Create, FileAccess.Write)
            newFile.Write(_pInvoice.Evat_InvcContent, 0, _pInvoice.Evat_InvcContent.Length)
            newFile.Close()
            ' The extract is expected to recreate pXmlfile. When it does not, Xml and Html stay
            ' empty.
            Call ExtractZipFile(_InvoiceZip, "")
            If File.Exists(pXmlfile) Then
                _pInvoice.Evat_InvoiceXml = File.ReadAllText(pXmlfile)
                My.Computer.FileSystem.DeleteFile(_InvoiceZip)
                ' The transform loads pXslfile, written by EVAT_TemplateExecute above; without
                ' that file Load throws and no HTML is built.
                Dim doc As Xml.Xsl.XslCompiledTransform = New Xml.Xsl.XslCompiledTransform()
                Dim xsltArgs As Xml.Xsl.XsltArgumentList = New Xml.Xsl.XsltArgumentList()
                doc.Load(pXslfile)
                Dim resultBuilder As StringBuilder = New StringBuilder()
                Dim resultWriter As StringWriter = New StringWriter(resultBuilder)
                Dim resultReader As Xml.XmlReader = System.Xml.XmlReader.Create(pXmlfile)
                doc.Transform(resultReader, xsltArgs, resultWriter)

                _pInvoice.Evat_InvoiceHtml = resultBuilder.ToString

                ' The HTML sits beside the XML with the same base name, e.g. INV01signed.html,
                ' which is the file EVAT_MailSend checks for.
                System.IO.File.WriteAllText(pXmlfile.Replace(".xml", ".html"), _pInvoice.Evat_InvoiceHtml)


                resultWriter.Close()
                resultBuilder.Clear()
                resultReader.Close()

            End If
        Else
            ' XML text already present is taken as current, so it is re-zipped into
            ' Evat_InvcContent and published again with no extra SQL and no token serial.
            If _pInvoice.Evat_InvoiceXml.Trim() <> "" Then
                System.IO.File.WriteAllText(pXmlfile, _pInvoice.Evat_InvoiceXml)
                System.IO.File.WriteAllText(pXmlfile.Replace(".xml", ".html"), _pInvoice.Evat_InvoiceHtml)
                CompressFile(pXmlfile, pXmlfile.Replace(".xml", ".zip"), "")
                _pInvoice.Evat_InvcContent = System.IO.File.ReadAllBytes(pXmlfile.Replace(".xml", ".zip"))
                My.Computer.FileSystem.DeleteFile(pXmlfile.Replace(".xml", ".zip"))
                EVAT_ContentPublic(_pInvoice, "", "")
            Else
                ' Unsigned invoices with neither content nor XML get no HTML here; EVAT_MailSend
                ' handles them as previews.
                If _pInvoice.IsSigned = True Then
                    Dim storeName As String = _pInvoice.CreateStoreName()
                    Dim fileStore As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", _pInvoice.MerchantInfo.Evat_MerchantID, _pInvoice.Evat_SampleID, storeName)
                    ' kiem tra tap tin hoa don xml, html con hay khong truoc khi download lai tu ftp
                    If (IO.File.Exists(pXmlfile.Replace(".xml", ".html")) AndAlso IO.File.Exists(pXmlfile)) Then
                        ' Both local files must exist; otherwise the invoice folder is fetched
                        ' again.
                        _pInvoice.Evat_InvoiceHtml = IO.File.ReadAllText(pXmlfile.Replace(".xml", ".html"))
                        _pInvoice.Evat_InvoiceXml = IO.File.ReadAllText(pXmlfile)
                    Else
                        ' The FTP folder mirrors the local layout: upload address, merchant ID,
                        ' sample ID and store name.
                        Dim downloadUrl As String = UrlCombineLib.UrlCombine.Combine(_pInvoice.ftpConfig.Evat_UploadAddress, _pInvoice.MerchantInfo.Evat_MerchantID, _pInvoice.Evat_SampleID, storeName)
                        ' bo sung download 
                        If (_pInvoice.ftpConfig.Evat_UploadAddress <> "") Then
                            ' DownloadAll writes into fileStore while the files are read from
                            ' pXmlfile's folder, so this path yields content only when pXmlfile
                            ' lies inside fileStore; a failed download leaves both fields
                            ' unchanged.
                            If (DownloadAll(_pInvoice.ftpConfig.Evat_UserUpload, _pInvoice.ftpConfig.Evat_PassUpload, downloadUrl, fileStore)) Then
                                _pInvoice.Evat_InvoiceHtml = IO.File.ReadAllText(pXmlfile.Replace(".xml", ".html"))
                                _pInvoice.Evat_InvoiceXml = IO.File.ReadAllText(pXmlfile)
                            End If
                        End If

                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mails one invoice to the buyer address stored on it, using the two given connection strings.
    ''' A signed invoice is rebuilt through EVAT_Content and sent with a PDF when one can be made,
    ''' plus the signed XML and XSLT from its folder; an unsigned one is sent as a preview built in
    ''' EVAT\Temp. Returns False when the invoice, mail server, buyer address or signed content is
    ''' missing.
    ''' </summary>
    Public Function EVAT_MailSend(_OID As String, _Email As String, Optional _isWarning As Boolean = False, Optional ByVal pStrCn_EVAT As String = "", Optional ByVal pStrCn_PVAT As String = "") As Boolean
        ' An empty OID stops before any database call.
        If _OID = "" Then Return False

        Dim _SampleID As String = ""
        Dim _invc_Code As String = ""
        Dim _invc_sign As String = ""
        Dim _CourseType As String = ""
        Dim _Cmpn_ID As String = ""
        Dim _Title As String = ""
        Dim _Partner_Name As String = ""

        Dim ds As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT '" & SqlQuote(_OID) & "'", pStrCn_EVAT, True)

        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return False
        End If




        _SampleID = retString(ds.Tables(0).Rows(0)("SampleID"))
        _invc_Code = retString(ds.Tables(0).Rows(0)("invcCode"))
        _invc_sign = retString(ds.Tables(0).Rows(0)("InvcSign"))
        _CourseType = retString(ds.Tables(0).Rows(0)("CourseType"))
        _Cmpn_ID = retString(ds.Tables(0).Rows(0)("CmpnID"))
        _Partner_Name = retString(ds.Tables(0).Rows(0)("PaymObjcName"))

        ' Evat_IsSigned and Evat_MerchantName are fields on Funtion shared by every caller, and
        ' the signed or preview branch below is chosen from the value stored here.
        Funtion.Evat_IsSigned = (retBoolean(ds.Tables(0).Rows(0)("Invc_signed")) <> 0)
        Funtion.Evat_MerchantName = retString(ds.Tables(0).Rows(0)("MerchantName"))
        ' them noi dung tuy bien cho nguoi nhan

        _Title = retString(ds.Tables(0).Rows(0)("Title"))

        ' Tạo đối tượng Hóa đơn từ cấu trúc Table truyền vào
        Dim pInvoice As New EInvoiceEx
        pInvoice.LoadInvoice(ds)
        ' Tạo thư mục gốc lưu tập tin Hóa đơn ở vị trí thực thi của ứng dụng
        pInvoice.rootStoreFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT")

        ' thông tin thông báo gửi mail cho KH sau điều chính
        Dim mailInfoConfig As EInvoiceSendMailConfig = pInvoice.sendMailConfig
        '20201203 Kiem tra lai thong tin mailserver
        If Not mailInfoConfig.IsValidMailServer Then
            ' A missing mail server is recorded in Evat_SQLLogs with log type -1 and stops the
            ' send.
            Call EVAT_WriteSQLLogs(-1, "EVAT_MailSend", _Cmpn_ID, "Chưa cấu hình mail server", _OID)
            Return False
        End If
        If pInvoice.Evat_buyerEmail.Contains("@") And pInvoice.Evat_buyerEmail.Contains(".") And pInvoice.Evat_buyerEmail.Length >= 5 Then
            _Email = pInvoice.Evat_buyerEmail
            If Funtion.Evat_IsSigned Then
                Dim storeName As String = pInvoice.CreateStoreName()
                ' The folder is EVAT\CmpnID\SampleID\storeName, the same layout EVAT_Sign writes
                ' to.
                Dim fileStore As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", _Cmpn_ID, _SampleID, storeName)
                DirExistsFolder(fileStore)
                Dim signedXml As String = IO.Path.Combine(fileStore, storeName & "signed.xml")
                Dim signedXslt As String = IO.Path.Combine(fileStore, storeName & "signed.xslt")
                Dim filePdf As String = IO.Path.Combine(fileStore, storeName & "signed.pdf")
                Dim signedHtml As String = IO.Path.Combine(fileStore, storeName & "signed.html")
                ' EVAT_Content writes the template to signedXslt, restores signedXml and
                ' signedHtml in this folder and fills the invoice's XML and HTML.
                EVAT_Content(signedXslt, signedXml, pInvoice)

                ' Without the signed HTML file there is nothing to send, and False lets
                ' RequestToMailProcess try again.
                If Not IO.File.Exists(signedHtml) Then
                    Return False
                End If

                If pInvoice.Evat_InvoiceHtml <> "" AndAlso pInvoice.Evat_InvoiceXml <> "" Then

                    Dim pTitle As String = retString(_Title)

                    ' A custom title can name the seller and the invoice number through
                    ' @Cong_ty_Ban and @So_Hoa_Don; a blank result falls back to a fixed title
                    ' with both.
                    pTitle = pTitle.Replace("@Cong_ty_Ban", pInvoice.MerchantInfo.Evat_MerchantName)
                    pTitle = pTitle.Replace("@So_Hoa_Don", pInvoice.Evat_InvcCode)
                    If pTitle.Trim() = "" Then
                        pTitle = "HĐĐT:" & pInvoice.Evat_InvcCode & " - " & pInvoice.MerchantInfo.Evat_MerchantName
                    End If
                    ' Canceled and deleted invoices get a prefix so the buyer can tell them from
                    ' valid ones.
                    If pInvoice.status = EInvoiceEx.InvStatus.CANCELED Or pInvoice.status = EInvoiceEx.InvStatus.DELETED Then
                        pTitle = "HÓA ĐƠN XÓA - " & pTitle
                    End If
                    ' A failed PDF clears filePdf and the mail goes out without it; the signed XML
                    ' and XSLT are still attached from fileStore.
                    If Not EVAT_PdfFileOfInnerHtml(filePdf, Nothing, pInvoice.Evat_InvoiceHtml) Then
                        filePdf = ""
                    End If
                    If filePdf <> "" AndAlso File.Exists(filePdf) Then
                        If SendMail_System(pInvoice.Evat_buyerEmail, pInvoice.Evat_buyerDisplayName & " " & pInvoice.Evat_buyerLegalName, pInvoice.MerchantInfo.Evat_MerchantName, pTitle, "", pInvoice.sendMailConfig.Evat_UserEmail, pInvoice.sendMailConfig.Evat_PassEmail, pInvoice.sendMailConfig.Evat_IsSSLEmail, pInvoice.sendMailConfig.Evat_PortEmail, pInvoice.sendMailConfig.Evat_ServerMail, False, fileStore, IIf(filePdf <> "", {filePdf}, Nothing), _OID, mailInfoConfig.Evat_SenderEmail, mailInfoConfig.Evat_CCMail, mailInfoConfig.Evat_BCCMail, pStrCn_EVAT) Then

                            ' The IsMail = 0 condition makes the update a no-op when the invoice
                            ' was already marked mailed.
                            Dim sqlUpdate As String = "Update Evat_Invoices set IsMail = 1 WHERE OID ='" & SqlQuote(_OID) & "' and IsMail = 0"

                            ConnectSQL_SR.setData(sqlUpdate, pStrCn_EVAT, True)
                        End If

                    Else
                        If SendMail_System(pInvoice.Evat_buyerEmail, pInvoice.Evat_buyerDisplayName & " " & pInvoice.Evat_buyerLegalName, pInvoice.MerchantInfo.Evat_MerchantName, pTitle, "", pInvoice.sendMailConfig.Evat_UserEmail, pInvoice.sendMailConfig.Evat_PassEmail, pInvoice.sendMailConfig.Evat_IsSSLEmail, pInvoice.sendMailConfig.Evat_PortEmail, pInvoice.sendMailConfig.Evat_ServerMail, False, fileStore, Nothing, _OID, mailInfoConfig.Evat_SenderEmail, mailInfoConfig.Evat_CCMail, mailInfoConfig.Evat_BCCMail, pStrCn_EVAT) Then
                            Dim sqlUpdate As String = "Update Evat_Invoices set IsMail = 1 WHERE OID ='" & SqlQuote(_OID) & "' and IsMail = 0"
                            ConnectSQL_SR.setData(sqlUpdate, pStrCn_EVAT, True)
                        End If

                    End If

                    ' True means a send was attempted; a failed send only skips the IsMail update
                    ' and does not make RequestToMailProcess retry.
                    Return True
                Else
                    Return False

                End If
            Else

                ' Preview files use fixed names in EVAT\Temp and are overwritten on each preview;
                ' only the PDF name carries the invoice code.
                Dim _InvoiceXmlTempPreview As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Temp", "preview.xml")
                Dim _InvoiceHtmlTempPreview As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Temp", "preview.html")
                Dim _Path2TempXslt As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Temp", "preview.xslt")
                Dim filePdf As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Temp", pInvoice.Evat_InvcCode & "_preview_mail.pdf")

                Dim fileStoreXslt = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Template")
                Dim signedXslt = IO.Path.Combine(fileStoreXslt, pInvoice.Evat_XsltFile)
                DirExistsFolder(fileStoreXslt)
                DirExistsFolder(IO.Path.GetDirectoryName(_InvoiceXmlTempPreview))

                'could downloaded if failure :)
                If Not File.Exists(signedXslt) Then
                    ' The template is fetched only when missing, and filled into the preview
                    ' copy, so the shared Template folder never holds this merchant's background
                    ' and logo.
                    EVAT_TemplateExecute(pInvoice, _Path2TempXslt)
                Else
                    File.Copy(IO.Path.Combine(fileStoreXslt, pInvoice.Evat_XsltFile), _Path2TempXslt, True)
                End If
                ' The preview always uses this fixed title, not the Title from the database.
                _Title = "HÓA ĐƠN XEM TRƯỚC - " & pInvoice.MerchantInfo.Evat_MerchantName
                ' CreateXMLData writes RAW status; GenHtml is then given the preview XML, the
                ' filled preview.xslt and the preview HTML path, and the PDF below is rendered
                ' from pInvoice.Evat_InvoiceHtml.
                pInvoice.CreateXMLData(_InvoiceXmlTempPreview, fileStoreXslt, EInvoiceEx.InvStatus.RAW)

                pInvoice.GenHtml(_InvoiceXmlTempPreview, _Path2TempXslt, _InvoiceHtmlTempPreview, pInvoice.Evat_InvoiceHtml, pInvoice.Evat_InvoiceXslt, pInvoice.Evat_InvoiceXml)
                If Not EVAT_PdfFileOfInnerHtml(filePdf, Nothing, pInvoice.Evat_InvoiceHtml) Then
                    filePdf = ""
                End If
                ' fileStore is blank in both preview sends, so the PDF is the only attachment and
                ' no signed files go along.
                If filePdf <> "" AndAlso File.Exists(filePdf) Then
                    If SendMail_System(pInvoice.Evat_buyerEmail, pInvoice.Evat_buyerDisplayName & " " & pInvoice.Evat_buyerLegalName, pInvoice.MerchantInfo.Evat_MerchantName, _Title, "", pInvoice.sendMailConfig.Evat_UserEmail, pInvoice.sendMailConfig.Evat_PassEmail, pInvoice.sendMailConfig.Evat_IsSSLEmail, pInvoice.sendMailConfig.Evat_PortEmail, pInvoice.sendMailConfig.Evat_ServerMail, False, "", IIf(filePdf <> "", {filePdf}, Nothing), _OID, mailInfoConfig.Evat_SenderEmail, mailInfoConfig.Evat_CCMail, mailInfoConfig.Evat_BCCMail, pStrCn_EVAT) Then

                    End If
                Else
                    If SendMail_System(pInvoice.Evat_buyerEmail, pInvoice.Evat_buyerDisplayName & " " & pInvoice.Evat_buyerLegalName, pInvoice.MerchantInfo.Evat_MerchantName, _Title, "", pInvoice.sendMailConfig.Evat_UserEmail, pInvoice.sendMailConfig.Evat_PassEmail, pInvoice.sendMailConfig.Evat_IsSSLEmail, pInvoice.sendMailConfig.Evat_PortEmail, pInvoice.sendMailConfig.Evat_ServerMail, False, "", Nothing, _OID, mailInfoConfig.Evat_SenderEmail, mailInfoConfig.Evat_CCMail, mailInfoConfig.Evat_BCCMail, pStrCn_EVAT) Then

                    End If

                End If
                ' The preview path also returns True whatever the send result, so no retry
                ' follows.
                Return True
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Cancels the invoice being replaced when it was issued in this system, by re-signing it as
    ''' canceled; an invoice marked as outer is left alone and counts as success.
    ''' </summary>
    Public Function EVAT_Replace(ByVal _RefInvcOID As String, ByVal _RefInvcCode As String, ByVal _RefInvcSign As String, _
                                 ByVal _RefInvcDate As DateTime, ByVal _RefInvcSampleID As String, _
                                 ByVal _descripChange As String, _
                                 ByVal _IsRefInvcOuter As Boolean, Optional ByVal signerToken As SignTokenEx = Nothing) As Boolean
        Dim _InvoiceHtml As String = ""
        Dim _InvoiceXslt As String = ""
        Dim _InvoiceXml As String = ""

        If Not _IsRefInvcOuter Then
            ' The fixed reason ends up in Invc_DescripDelete of the replaced invoice's range row
            ' through EVAT_ReSign.
            If EVAT_ReSign(_RefInvcOID, _InvoiceHtml, _InvoiceXml, _InvoiceXslt, ServiceType.Cancel, "Hủy hóa đơn này, do bị thay thế bởi hóa đơn khác", signerToken) Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Signs XML text with the given token under the signature ID signID and returns "OK",
    ''' replacing xmlContent with the signed text. When the token cannot sign for customerTaxCode it
    ''' returns an error message and sets xmlContent to Nothing; other failures throw to the caller.
    ''' </summary>
    Public Function CONT_SignXml(ByRef signerToken As SignTokenEx, ByRef xmlContent As String, customerTaxCode As String, ByVal invName As String, Optional ByVal signID As String = "buyer") As String
        invName = CreateSafeStr(invName)
        ' invName becomes the temporary file name after CreateSafeStr; when nothing remains, a
        ' name built from the current time is used.
        If invName = "" Then
            invName = Date.Now.ToString("yyyyMMddHis")
        End If
        If Not signerToken.CheckSignDigital(customerTaxCode) Then
            xmlContent = Nothing
            Return "Không thể ký số bằng token này, vui lòng kiểm tra token."
        End If
        ' The text goes through a file under temp beside the assembly because the document is
        ' loaded, signed and saved on disk; a later call with the same name overwrites it.
        Dim pathNameTemp = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "temp")
        Directory.CreateDirectory(pathNameTemp)
        pathNameTemp = Path.Combine(pathNameTemp, invName & ".xml")
        IO.File.WriteAllText(pathNameTemp, xmlContent)
        Dim xmlDocToSign As New Xml.XmlDocument
        ' Whitespace is kept so the saved text matches what was signed; reformatting it would
        ' change the digested content.
        xmlDocToSign.PreserveWhitespace = True
        xmlDocToSign.Load(pathNameTemp)
        ' signID defaults to "buyer", while the seller signatures in EVAT_Sign and
        ' EVAT_SignXMLFile pass an empty ID and get Id="seller" added afterwards.
        signerToken.SignXmlFile(xmlDocToSign, signID, True, Nothing)
        xmlDocToSign.Save(pathNameTemp)
        ' The signed text is read back from the saved file, so xmlContent holds exactly what was
        ' written.
        xmlContent = IO.File.ReadAllText(pathNameTemp)
        Return "OK"
    End Function

    'Có gắng bản mới mà web nó đã support
    Public Function EVAT_Sign(ByVal oid As String,
                              ByRef signerToken As SignTokenEx,
                              Optional ByVal _RefInvcType As Int16 = 0,
                              Optional ByVal _Descrip As String = "",
                              Optional ByVal RequestServType As Int16 = ServiceType.Raw) As Boolean
        ' Signs a new invoice: reads it and the invoice it refers to, checks the sample settings,
        ' takes a token, assigns a number when the code is still all zeros, writes PREPARE XML,
        ' signs and verifies it, zips and publishes it with the token serial, queues the mail and
        ' then applies the reference action. Setup failures return False; after publishing, an
        ' error or failed replacement still returns False but the new invoice stays signed.
        Dim _SampleID As String = ""
        Dim _invc_Code As String = ""
        Dim _invc_sign As String = ""
        Dim _CourseType As String
        Dim _Cmpn_ID As String = ""
        Dim _RefInvcSampleID As String = ""
        Dim _RefInvcOID As String = ""
        Dim _RefInvcCode As String = ""
        Dim _RefInvcSign As String = ""
        Dim _RefInvcDate As DateTime = Now()
        Dim _RefInvcOuter As Boolean = False

        Dim sql As String = ""
        Dim _Path2Temp As String = ""
        Dim IsSystemTest As Boolean = False
        Dim IsSignServer As Boolean = False
        Dim IsMailServer As Boolean = False

        Dim IsSignedSuccess As Boolean = True

        Dim IsPriceBeforVAT As Boolean = False
        Dim IsGetCodeAfter As Boolean = False


        ' The shared Template folder is handed to CreateXMLData as the template location.
        Dim _Path2TempXslt As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", "Template")

        Try


            ' Lấy thông tin hóa đơn bao gồm cả hóa đơn thông báo sai xót và điều chỉnh
            Dim ds As DataSet = ConnectSQL_SR.getDataDs("exec getInforVAT '" & SqlQuote(oid) & "'", Funtion.strCn_EVAT, True)
            ' A table with no rows passes this check, but the reads below then throw and the outer
            ' Catch returns False.
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then
                WriteLogs(False, "bosApplicationFunction | EVAT_SIGN | TableCount = 0", String.Join("|", {Funtion.Evat_TaxNumber, _Cmpn_ID, IsSystemTest}), CreateLogFile(LogType.DEBUG), False)
                Return False
            End If
            _SampleID = retString(ds.Tables(0).Rows(0)("SampleID"))
            _invc_Code = retString(ds.Tables(0).Rows(0)("invcCode"))
            _invc_sign = retString(ds.Tables(0).Rows(0)("InvcSign"))
            _CourseType = retString(ds.Tables(0).Rows(0)("CourseType"))
            _Cmpn_ID = retString(ds.Tables(0).Rows(0)("CmpnID"))
            ' Thông tin hóa đơn được Ghi Chú bởi Hóa Đơn Này
            _RefInvcSampleID = retString(ds.Tables(0).Rows(0)("RefInvcSampleID")) 'Cung thong tin voi sample ID
            _RefInvcOID = retString(ds.Tables(0).Rows(0)("RefInvcOID")) 'Cung thong tin RefInvcOID (RefInvcOriginCode)
            _RefInvcCode = retString(ds.Tables(0).Rows(0)("RefInvcCode"))
            _RefInvcSign = retString(ds.Tables(0).Rows(0)("RefInvcSign"))
            ' CDate fails on a NULL RefInvcDate, so the query must supply a date even for invoices
            ' without a reference; the failure ends in the outer Catch as False.
            _RefInvcDate = CDate(ds.Tables(0).Rows(0)("RefInvcDate"))
            _RefInvcOuter = (retBoolean(ds.Tables(0).Rows(0)("RefInvcOuter")) <> 0)
            ' The reference type is taken from the row, overwriting the argument; 1, 2 and 3 mark
            ' the referenced invoice as adjusted and 4 cancels it as replaced.
            _RefInvcType = retNumeric(ds.Tables(0).Rows(0)("RefInvcType"))

            ' Khai báo và khởi tạo đối tượng Hoa don
            Dim dt As DataTable = EVAT_CheckInfoSample(_Cmpn_ID)

            ' Nothing from EVAT_CheckInfoSample means its query failed; it is logged as invalid
            ' sample information.
            If dt Is Nothing Then
                WriteLogs(False, "bosApplicationFunction | EVAT_SIGN | " & oid, "THÔNG TIN MẪU KHÔNG HỢP LỆ", CreateLogFile(LogType.ERROR), False)
                Return False
            Else
                ' Same lookup as in EVAT_ReSign: the first row for this sample supplies the flags,
                ' and IsSystemTest is True only while now lies inside the inclusive test window.
                dt.DefaultView.RowFilter = "SampleID = '" & _SampleID & "'"
                If (dt.DefaultView.Count > 0) Then
                    IsSignServer = (retBoolean(dt.DefaultView(0)("IsSignServer")) <> 0)
                    IsMailServer = (retBoolean(dt.DefaultView(0)("IsMailServer")) <> 0)
                    IsPriceBeforVAT = (retBoolean(dt.DefaultView(0)("IsPriceBeforVAT")) <> 0)
                    IsGetCodeAfter = (retBoolean(dt.DefaultView(0)("IsGetCodeAfter")) <> 0)
                    ' chỉ kiểm tra thời gian
                    IsSystemTest = IIf(dt.DefaultView(0)("SystemTest_Frm") <= Now() And Now() <= dt.DefaultView(0)("SystemTest_End"), True, False)
                Else
                    WriteLogs(False, "bosApplicationFunction | EVAT_SIGN | " & oid, "KHÔNG THỂ KIỂM TRA THÔNG TIN MẪU HÓA ĐƠN, VUI LÒNG LIÊN HỆ IT SUPPORT ĐỂ ĐƯỢC HỖ TRỢ", CreateLogFile(LogType.ERROR), False)
                    Return False

                End If
                ' signerToken is ByRef, so a token selected here goes back to the caller for the
                ' next invoice and is also used for any replacement below.
                If (signerToken Is Nothing) Then
                    signerToken = New SignTokenEx()
                    If Not signerToken.SelectTokenForMerchant(Funtion.Evat_TaxNumber, _Cmpn_ID, IsSystemTest, "") Then
                        WriteLogs(False, "bosApplicationFunction | EVAT_SIGN | SelectTokenForMerchant FAIL", String.Join("|", {Funtion.Evat_TaxNumber, _Cmpn_ID, IsSystemTest}), CreateLogFile(LogType.ERROR), False)
                        Return False
                    End If
                End If
                Dim pInvoice As New EInvoiceEx

                ' Load Hóa đơn từ đối tượng Database và di chuyển việc tạo đối tượng ra trước
                If Not pInvoice.LoadInvoice(ds) Then
                    ' LoadInvoice must succeed before any file or number is produced.
                    WriteLogs(False, "bosApplicationFunction | LoadInvoice | " & oid, "KHÔNG THỂ TAO HÓA ĐƠN", CreateLogFile(LogType.ERROR), False)
                    Return False
                End If
                'Kiểm tra xem đây là HD tạo mới hay của có 0000000 phải sinh mã code bằng store
                'tồn tại được nhưng để đảm bảo nếu thông tin từ FTPSever bị rỗng 

                If _invc_Code = "0000000" Or _invc_Code = "00000000" Then ' thông tin từ ftpSever bị mất.
                    ' A code of seven or eight zeros means no number was assigned yet; only with
                    ' IsGetCodeAfter does CreateUp_EVatNumber_Sign supply number and date,
                    ' otherwise the invoice goes on with its zero code.
                    If IsGetCodeAfter Then
                        Dim dt1 As DataSet = ConnectSQL_SR.getDataDs("Exec CreateUp_EVatNumber_Sign '" & SqlQuote(_SampleID) & "', 0, '" & SqlQuote(oid) & "'", Funtion.strCn_EVAT, True)
                        If (dt1 IsNot Nothing AndAlso dt1.Tables.Count > 0) AndAlso (dt1.Tables(0).Rows.Count > 0) Then
                            Dim dr As DataRow = dt1.Tables(0).Rows(0)
                            ' The new number and date go only into pInvoice, which the XML, the
                            ' range update and EVAT_ContentPublic use from here on; _invc_Code
                            ' keeps the zero code.
                            pInvoice.Evat_InvcCode = dr("InvcCode").ToString()
                            pInvoice.Evat_InvcDate = CDate(dr("InvcDate"))
                        Else

                            Return False
                        End If
                    End If


                End If
                ' Tạo tập tin và ghi nội dung lưu lại. đăt tên là pXmlfile
                Dim _InvoiceXmlTempPath As String = ""
                Dim _InvoiceXmlTempPath_Sign As String = ""
                Dim _InvoiceSignedXslt As String = ""
                Dim _InvoiceHtmlTempPath As String = ""
                Dim _invoicePdfTempPath As String = ""

                Try
                    pInvoice.IsSigned = True

                    ' Tạo thư mục gốc lưu tập tin Hóa đơn ở vị trí thực thi của ứng dụng
                    pInvoice.rootStoreFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT")

                    ' Tạo thông tin FTP nếu khởi tạo chưa kèm thông tin FTP
                    If (String.IsNullOrEmpty(pInvoice.ftpConfig.Evat_UploadAddress.Trim())) Then
                        ' Invoices loaded without FTP settings take the global upload address and
                        ' login.
                        pInvoice.ftpConfig = New EInvoiceFtpConfig(Funtion.Evat_UploadAddress, Funtion.Evat_UserUpload, Funtion.Evat_PassUpload)
                    End If

                    Dim _storeName As String = pInvoice.CreateStoreName()
                    ' Files go to EVAT\CmpnID\SampleID\storeName, the folder EVAT_MailSend later
                    ' reads from.
                    _Path2Temp = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "EVAT", _Cmpn_ID, _SampleID)
                    _Path2Temp = IO.Path.Combine(_Path2Temp, _storeName)
                    DirExistsFolder(_Path2Temp)
                    _InvoiceXmlTempPath = IO.Path.Combine(_Path2Temp, _storeName & ".xml")
                    _InvoiceXmlTempPath_Sign = IO.Path.Combine(_Path2Temp, _storeName & "signed.xml")
                    _InvoiceSignedXslt = IO.Path.Combine(_Path2Temp, _storeName & "signed.xslt")
                    _InvoiceHtmlTempPath = IO.Path.Combine(_Path2Temp, _storeName & "signed.html")
                    _invoicePdfTempPath = IO.Path.Combine(_Path2Temp, _storeName & "signed.pdf")

                    ' PREPARE status is written for the first signature; EVAT_ReSign later
                    ' rewrites the XML with CANCELED, CONVERTED or RAW.
                    pInvoice.CreateXMLData(_InvoiceXmlTempPath, _Path2TempXslt, EInvoiceEx.InvStatus.PREPARE)
                    Dim xmlDocToSign As New Xml.XmlDocument
                    xmlDocToSign.PreserveWhitespace = True
                    xmlDocToSign.Load(_InvoiceXmlTempPath)
                    ' ký tờ khai xml 
                    signerToken.SignXmlFile(xmlDocToSign, "", False, Nothing)

                    ' The signature just added is checked against the key information it carries;
                    ' only a valid first Signature element lets the signed file be saved.
                    Dim xmlSigner As Security.Cryptography.Xml.SignedXml = New Security.Cryptography.Xml.SignedXml(xmlDocToSign)
                    Dim nl As Xml.XmlNodeList = xmlDocToSign.GetElementsByTagName("Signature", Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)
                    xmlSigner.LoadXml(nl(0))
                    If (xmlSigner.CheckSignature()) Then
                        ' Id is added by plain text Replace on the saved file, so every element
                        ' starting with "<Signature " gets Id="seller", as in EVAT_SignXMLFile.
                        xmlDocToSign.Save(_InvoiceXmlTempPath_Sign)
                        ''' Chu ky so theo nguoi mua xem tren day
                        My.Computer.FileSystem.WriteAllText(_InvoiceXmlTempPath_Sign, My.Computer.FileSystem.ReadAllText(_InvoiceXmlTempPath_Sign).Replace("<Signature ", "<Signature Id=""seller"" "), False)

                    Else
                        WriteLogs(False, "bosApplicationFunction | CheckSignature | " & oid, "LỔI", CreateLogFile(LogType.ERROR), False)
                        Return False
                    End If
                    ' As in EVAT_ReSign, only the zipped bytes of the signed XML are kept and the
                    ' zip file is deleted.
                    Call CompressFile(_InvoiceXmlTempPath_Sign, _InvoiceXmlTempPath_Sign.Replace(".xml", ".zip"), "")
                    pInvoice.Evat_InvcContent = System.IO.File.ReadAllBytes(_InvoiceXmlTempPath_Sign.Replace(".xml", ".zip"))
                    My.Computer.FileSystem.DeleteFile(_InvoiceXmlTempPath_Sign.Replace(".xml", ".zip"))

                    ' CẬp nhật cái cần thiết trước
                    Dim stringPublic As String = ""

                    ' These updates activate the range row for the final invoice number and mark
                    ' the invoice signed; they are prepended to the content batch sent to EVAT.
                    stringPublic = " Update    Evat_Sample_Range set SampleActive = 1 where SampleID = '" & SqlQuote(_SampleID) & "' and SampleNo = '" & SqlQuote(pInvoice.Evat_InvcCode) & "'" & vbCr
                    stringPublic &= vbCrLf & " Update  Evat_Invoices set Invc_signed = 1, Invc_signedDate=getdate() where OID = '" & SqlQuote(oid) & "'"
                    ''Luu tru Database2
                    WriteLogs(False, "bosApplicationFunction | ContentPublic Begin| " & oid, "OK", CreateLogFile(LogType.INFO), False)
                    ' An EVAT failure inside EVAT_ContentPublic is rethrown and caught below, so
                    ' the mail and the reference action are skipped and False is returned.
                    EVAT_ContentPublic(pInvoice, stringPublic, signerToken.GetSerialNumber)
                    WriteLogs(False, "bosApplicationFunction | ContentPublic End| " & oid, "OK", CreateLogFile(LogType.INFO), False)
                    ' The mail runs on a background thread and does not hold up signing; its
                    ' outcome does not affect the result.
                    If IsValidEmailAddress(pInvoice.Evat_buyerEmail) Then
                        Dim OID_CnEVat As String = oid & "~" & Funtion.strCn_EVAT & "~" & Funtion.strCn_PVAT
                        RequestToMailProcess(OID_CnEVat, 2)
                    End If

                    Select Case _RefInvcType
                        Case 1, 2, 3 ' là hóa đơn điều chỉnh và gạch chì => CHỈ CẦN HOÁ ĐƠN THAM CHIẾU ĐÃ DC_GC
                            WriteLogs(False, "bosApplicationFunction | SignInvoice | " & oid, "DIEU CHINH (CHI CAN GHI CHÚ VÀO HÓA ĐƠN CŨ (SampleRange) ĐỂ PHỤC VỤ LẤY BÁO CÁO)", CreateLogFile(LogType.INFO), False)
                            If (Not _RefInvcOuter) Then
                                ' The referenced range row is marked adjusted and this invoice's
                                ' number is appended to InvcDC_By, e.g. "0000012" becomes
                                ' "0000012;0000015" and a blank value becomes "0000015"; outer
                                ' references are skipped.
                                sql = "Update Evat_Sample_Range set SampleActive = 1, Invc_IsDC = 1, InvcDC_By= Case when Isnull(InvcDC_By, '') <> '' then  InvcDC_By + ';' else '' end  + '" & SqlQuote(pInvoice.Evat_InvcCode) & "', Invc_DescripDC = N'" & SqlQuote(_Descrip) & "' where SampleID = '" & SqlQuote(_RefInvcSampleID) & "' and SampleNo = '" & SqlQuote(_RefInvcCode) & "'" & vbCr
                                ConnectSQL_SR.setData(sql, Funtion.strCn_EVAT, True)
                            End If

                        Case 4 ' đây là hủy hóa đơn
                            WriteLogs(False, "bosApplicationFunction | SignInvoice | " & oid, "YEU CAU HUY HD CŨ (BỊ HÓA DON HIEN TAI THAY THẾ)", CreateLogFile(LogType.INFO), False)
                            ' A failed cancel of the replaced invoice only clears IsSignedSuccess;
                            ' the new invoice is already signed and published.
                            If Not EVAT_Replace(_RefInvcOID, _RefInvcCode, _RefInvcSign, _RefInvcDate, _RefInvcSampleID, _Descrip, _RefInvcOuter, signerToken) Then IsSignedSuccess = False
                    End Select
                Catch ex As Exception
                    WriteLogs(False, "bosApplicationFunction | SignInvoice | " & oid, ex.Message, CreateLogFile(LogType.ERROR), False)

                    ' Errors after setup are logged and turn the result to False, but the
                    ' temporary-file cleanup below still runs.
                    IsSignedSuccess = False
                End Try

                Try
                    ' Same cleanup as in EVAT_ReSign. Paths still empty because the failure came
                    ' before they were built make Delete throw, which is logged here.
                    System.IO.File.Delete(_InvoiceHtmlTempPath.Replace("signed.html", ".html"))
                    System.IO.File.Delete(_InvoiceSignedXslt.Replace("signed.xslt", ".xslt"))
                    System.IO.File.Delete(_InvoiceXmlTempPath_Sign.Replace("signed.xml", ".xml"))
                    System.IO.File.Delete(_invoicePdfTempPath.Replace("signed.pdf", ".pdf"))
                Catch ex As Exception
                    WriteLogs(False, "bosApplication|EVAT_Sign", "LỖI XÓA FILE TẠM SAU KHI KÝ" & ex.ToString(), CreateLogFile(LogType.ERROR), False)
                End Try
                ' The shared flag is set whenever setup succeeded, even when the block above
                ' failed.
                Funtion.Evat_IsSigned = True
            End If
        Catch ex As Exception
            WriteLogs(False, "bosApplication|EVAT_Sign", ex.Message, CreateLogFile(LogType.ERROR), False)
            Return False
        End Try
        ' True only when every step after setup succeeded, including the cancel of a replaced
        ' invoice.
        Return IsSignedSuccess
    End Function
    ''' <summary>
    ''' Returns True when the row's table has the named column; a blank name or a Nothing row gives
    ''' False. Columns.Contains ignores case, so "invccode" finds InvcCode.
    ''' </summary>
    Public Function bosCheck_ExistDataField_FormDataRow(ByVal pdataRow As DataRow, ByVal pstrColmName As String) As Boolean
        If Not pstrColmName.Trim() = "" AndAlso Not pdataRow Is Nothing Then
            Return pdataRow.Table.Columns.Contains(pstrColmName)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stores the invoice's template twice: EVat_Samples_ByCompanyinfo in EVAT keeps the raw XSLT
    ''' with its placeholders, and InsertEvatSampleContent in PVAT gets the copy with background and
    ''' logo filled in. Errors are not caught; _strSql lets a caller prepend statements to the EVAT
    ''' batch.
    ''' </summary>
    Public Sub EVAT_TemplateDataUpdate(ByVal invoice As EInvoiceEx, Optional ByVal _strSql As String = "")
        _strSql &= vbCrLf & " update EVat_Samples_ByCompanyinfo SET "
        ' Quotes are doubled because the template text can contain apostrophes, and the N prefix
        ' keeps Unicode characters.
        _strSql &= vbCrLf & " XsltContent =N'" & invoice.Evat_InvoiceXslt.Replace("'", "''") & "'"

        _strSql &= vbCrLf & " where CmpnID='" & SqlQuote(invoice.MerchantInfo.Evat_MerchantID) & "'and SampleID='" & SqlQuote(invoice.Evat_SampleID) & "'"
        ConnectSQL_SR.setData(_strSql, Funtion.strCn_EVAT, True)

        ' The filled copy is built from the same text, so the two stored templates differ only in
        ' the placeholders.
        Dim pstrInvcXslt As String = invoice.Evat_InvoiceXslt
        If pstrInvcXslt.Contains("@IMAGE_BACKGROUND@") Then
            pstrInvcXslt = pstrInvcXslt.Replace("@IMAGE_BACKGROUND@", invoice.Evat_BackgroundBase64)
        End If
        If pstrInvcXslt.Contains("@COMPANY_LOGO@") Then
            pstrInvcXslt = pstrInvcXslt.Replace("@COMPANY_LOGO@", invoice.Evat_LogoBase64)
        End If

        _strSql = " Exec InsertEvatSampleContent "
        _strSql = _strSql & vbCrLf & " @InvcXslt=N'" & pstrInvcXslt.Replace("'", "''") & "',"
        _strSql = _strSql & vbCrLf & " @SampleID= '" & SqlQuote(invoice.Evat_SampleID) & "'"

        ConnectSQL_SR.setData(_strSql, Funtion.strCn_PVAT, True)
    End Sub

    ''' <summary>
    ''' Publishes to the two databases, each write in its own Try. A failure in EVAT is logged and
    ''' thrown to the caller before PVAT is written; a failure in PVAT is only logged. The caller's
    ''' SQL is prepended to the EVAT batch only.
    ''' </summary>
    Public Sub EVAT_ContentPublic(ByVal invoice As EInvoiceEx, Optional ByVal _strSql As String = "", Optional ByVal tokenSerial As String = "")
        'Update content

        Try
            'Luu tru Database 2
            _strSql &= vbCrLf & " Exec Make_Invoices_Content @CmpnID='" & SqlQuote(invoice.MerchantInfo.Evat_MerchantID) & "',@SampleID='" & SqlQuote(invoice.Evat_SampleID) &
                       "', @OID='" & SqlQuote(invoice.OID) & "',@InvcCode='" & SqlQuote(invoice.Evat_InvcCode) & "', @InvcSign='" & SqlQuote(invoice.Evat_InvcSign) &
                       "', @InvcDate='" & Format(invoice.Evat_InvcDate, "yyyy-MM-dd") & "', @ReferenceID='" & SqlQuote(invoice.Evat_ReferenNo) &
                       "', @CustomerID='" & SqlQuote(invoice.buyerCsID) & "',"
            ' The EVAT row gets empty XML and HTML and a null XSLT; the invoice itself travels
            ' only as the zipped bytes under @InvcContent.
            _strSql = _strSql & vbCrLf & " @InvcXml =N'',"
            _strSql = _strSql & vbCrLf & " @InvcXslt=null,"
            _strSql = _strSql & vbCrLf & " @InvcHtml=N'',"
            _strSql = _strSql & vbCrLf & " @InvcContent=@InvcContent"
            ' EVAT_Content passes no serial, so its republish sends no @TokenSerial argument.
            If Not String.IsNullOrEmpty(tokenSerial) Then
                _strSql = _strSql & vbCrLf & ", @TokenSerial='" & SqlQuote(tokenSerial) & "'"
            End If
            ' The zipped bytes are handed to setDataEx with the parameter name @InvcContent that
            ' the batch refers to.
            ConnectSQL_SR.setDataEx(_strSql, "", "", "", True, True, "@InvcContent", invoice.Evat_InvcContent, "", Nothing, "", Nothing, Funtion.strCn_EVAT)

        Catch ex As Exception
            WriteLogs(False, "EVAT_ContentPublic", invoice.OID & "-> FAIL" & vbCrLf & ex.Message, CreateLogFile(LogType.ERROR), False)
            Throw
        End Try
        Try

            ' _strSql is reassigned here, so the PVAT batch starts fresh. The buyer tax code goes
            ' as @CustomerID, while the EVAT batch sent buyerCsID under that name.
            _strSql = " exec [InsertEvatPulic] @CustomerID='" & SqlQuote(invoice.Evat_buyerTaxCode) & "',"
            _strSql = _strSql & vbCrLf & "@CmpnKey=N'" & SqlQuote(invoice.MerchantInfo.Evat_CmpnKey) & "',@CmpnID='" & SqlQuote(invoice.MerchantInfo.Evat_MerchantID) & "', "
            _strSql = _strSql & vbCrLf & "@CsName=N'" & retString(invoice.Evat_buyerDisplayName).Replace("'", "''") & "', "

            _strSql = _strSql & vbCrLf & "@InvcDate='" & Format(invoice.Evat_InvcDate, "yyyy-MM-dd") & "',@InvcSign='" & SqlQuote(invoice.Evat_InvcSign) & "', "
            _strSql = _strSql & vbCrLf & "@InvcCode='" & SqlQuote(invoice.Evat_InvcCode) & "',@LinkHtml=N'" & SqlQuote(invoice.Evat_FileNameHtml) & "', "

            _strSql = _strSql & vbCrLf & "@PrivateCode='" & SqlQuote(invoice.PrivateCode) & "',"
            _strSql = _strSql & vbCrLf & "@InvcHtml=N'',@InvcXml=N'',@InvcXslt=null, "
            _strSql = _strSql & vbCrLf & "@SampleID='" & SqlQuote(invoice.Evat_SampleID) & "',@ReferenceID='" & SqlQuote(invoice.Evat_ReferenNo) & "',"
            _strSql = _strSql & vbCrLf & "@InvcContent=@InvcContent"

            ConnectSQL_SR.setDataEx(_strSql, "", "", "", True, True, "@InvcContent", invoice.Evat_InvcContent, "", Nothing, "", Nothing, Funtion.strCn_PVAT)
        Catch ex As Exception
            WriteLogs(False, "EVAT_ContentPublic", invoice.OID & "-> FAIL" & vbCrLf & ex.Message, CreateLogFile(LogType.ERROR), False)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the merchant's token, checks that it can sign for the tax number, signs
    ''' inputXmlFilePath, verifies the first signature and saves the result to saveTo with
    ''' Id="seller" added. Returns the token serial through tokenSerial; any failure, exceptions
    ''' included, gives False without a log.
    ''' </summary>
    Public Function EVAT_SignXMLFile(ByVal merchantTaxNumber As String, ByVal inputXmlFilePath As String, ByVal saveTo As String, MerchantID As String, IsSystemTest As Boolean, Optional ByRef tokenSerial As String = "") As Boolean
        Try
            Dim signerToken As New SignTokenEx
            If Not signerToken.SelectTokenForMerchant(merchantTaxNumber, MerchantID, IsSystemTest, "") Then
                Return False
            End If
            If Not signerToken.CheckSignDigital(merchantTaxNumber) Then
                Return False
            End If
            Dim xmlDocToSign As New Xml.XmlDocument
            ' Whitespace is kept so the saved document matches the signed content.
            xmlDocToSign.PreserveWhitespace = True
            xmlDocToSign.Load(inputXmlFilePath)
            signerToken.SignXmlFile(xmlDocToSign, "", False, Nothing)
            ' SignedXml checks the first Signature element in the XML-DSig namespace against the
            ' key it embeds; an invalid signature leaves saveTo unwritten.
            Dim xmlSigner As Security.Cryptography.Xml.SignedXml = New Security.Cryptography.Xml.SignedXml(xmlDocToSign)
            Dim nl As Xml.XmlNodeList = xmlDocToSign.GetElementsByTagName("Signature", Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)
            xmlSigner.LoadXml(nl(0))
            If (xmlSigner.CheckSignature()) Then
                xmlDocToSign.Save(saveTo)
                'complied to htkk, cant specify location of signature, old company format must change its signature id like this.
                My.Computer.FileSystem.WriteAllText(saveTo, My.Computer.FileSystem.ReadAllText(saveTo).Replace("<Signature ", "<Signature Id=""seller"" "), False)
                ' The serial is read only after a successful save, so tokenSerial keeps its input
                ' value on any failure.
                tokenSerial = signerToken.GetSerialNumber()
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds pstrColmName over every row, or only over rows whose pstrMatchColmName value Equals
    ''' pstrMatchCellValue. A Nothing table gives 0.
    ''' </summary>
    Public Function SysCalc_SumOfTblColm(ByVal pDtbSource As DataTable, ByVal pstrColmName As String, Optional ByVal pstrMatchColmName As String = "", Optional ByVal pstrMatchCellValue As Object = Nothing) As Double
        If pDtbSource Is Nothing Then Return 0

        Dim dblSumValu As Double = 0
        Dim drowCurr As DataRow
        For Each drowCurr In pDtbSource.Rows
            If drowCurr(pstrColmName) Is Nothing Then
                Continue For
            End If
            If pstrMatchColmName.Trim().Length <> 0 Then
                ' Equals compares the boxed values with their types, so the match value must have
                ' the column's type: an Integer 1 does not match a Long column holding 1.
                If Not drowCurr(pstrMatchColmName).Equals(pstrMatchCellValue) Then
                    Continue For
                Else
                    dblSumValu += retNumeric(drowCurr(pstrColmName))
                End If
            Else : dblSumValu += retNumeric(drowCurr(pstrColmName))
            End If
        Next
        Return dblSumValu
    End Function
    ''' <summary>
    ''' Strips Vietnamese marks one character at a time through the group table; characters outside
    ''' every group pass through unchanged.
    ''' </summary>
    Public Function TiengVietKhongDau(ByVal mystr As String) As String

        Dim VietChuoi() As String
        Dim KoDauChuoi() As String
        ' VietChuoi and KoDauChuoi are parallel: group z maps to KoDauChuoi(z), so both must keep
        ' 14 entries in the same order. The first group containing the character wins, so "Đ"
        ' becomes "D" and "đ" becomes "d".
        VietChuoi = {"aàáảãạăằắẳẵặâầấẩẫậ", "AÀÁẢÃẠĂẰẮẲẴẶÂẦẤẨẪẬ", "ÒÒÓỎÕỌÔỒỐỔỖỘƠỜỚỞỠỢ", "EÈÉẺẼẸÊỀẾỂỄỆ", "UÙÚỦŨỤƯỪỨỬỮỰ",
        "IÌÍỈĨỊ", "YỲÝỶỸỴ", "Đ", "oòóỏõọôồốổỗộơờớởỡợ", "eèéẻẽẹêềếểễệ", "uùúủũụưừứửữự", "iìíỉĩị", "yỳýỷỹỵ", "đ"} '14 nhom

        KoDauChuoi = {"a", "A", "O", "E", "U", "I", "Y", "D", "o", "e", "u", "i", "y", "d"}

        Dim TViet As String = ""
        Dim Ki_tu As String

        ' Each character is searched in the groups in order, e.g. "Hòa Đức" gives "Hoa Duc": ò is
        ' in the lowercase o group, Đ in its own group and ứ in the lowercase u group.
        For i As Integer = 0 To mystr.Length - 1
            Ki_tu = mystr.Substring(i, 1)
            Dim KoDau = Ki_tu
            For z As Integer = 0 To VietChuoi.Length - 1
                If VietChuoi(z).IndexOf(Ki_tu) >= 0 Then
                    KoDau = KoDauChuoi(z)
                    Exit For
                End If
            Next z
            TViet = TViet & KoDau
        Next i

        Return TViet
    End Function
    ' Tính toán kết quả của 2 giá trị hoặc 2 biến
    ' Parameter: value01 - kiểu Object - Số bị nhân
    '            value02 - kiểu Object - Số nhân
    ' Return: kiểu số kết quả của phép nhân
    Public Function sysCalc_MulOf2Value(ByVal pobjSoNhan_01 As Object, ByVal pobjSoNhan_02 As Object) As Double

        ' Nothing and DBNull both count as 0, so (Nothing, 5) gives 0. The product is late-bound,
        ' so numeric strings convert, e.g. ("2", 3) gives 6, and a non-numeric string throws.
        If pobjSoNhan_01 Is Nothing Then pobjSoNhan_01 = 0
        If IsDBNull(pobjSoNhan_01) Then pobjSoNhan_01 = 0
        If pobjSoNhan_02 Is Nothing Then pobjSoNhan_02 = 0
        If IsDBNull(pobjSoNhan_02) Then pobjSoNhan_02 = 0

        sysCalc_MulOf2Value = pobjSoNhan_01 * pobjSoNhan_02

    End Function
    ''' <summary>
    ''' Completes one invoice line from quantity, prices, VAT rate and amounts, all returned ByRef
    ''' after retNumeric. With IsPrice_withoutVAT the pre-VAT price drives the line, otherwise the
    ''' VAT-inclusive price does; HasVAT_AMNT keeps a VAT amount passed in instead of recomputing
    ''' it. A zero quantity marks a description line.
    ''' </summary>
    Public Sub sysCalc_SplitVATofItem(ByVal pdbl_ItemQtty As Object, ByRef pdbl_ItemPrice As Object, ByRef pdbl_ItemVATrate As Object, ByRef pdbl_ItemPrice_befVAT As Object,
                                      ByRef pdbl_ItemAmnt As Object, ByRef pdbl_ItemAmnt_befVAT As Object, ByRef pdbl_VAT_Amnt As Object,
                                      Optional IsPrice_withoutVAT As Boolean = True,
                                           Optional HasVAT_AMNT As Boolean = False)
        Try
            pdbl_ItemQtty = retNumeric(pdbl_ItemQtty)
            pdbl_ItemPrice = retNumeric(pdbl_ItemPrice)
            pdbl_ItemVATrate = retNumeric(pdbl_ItemVATrate)
            pdbl_ItemPrice_befVAT = retNumeric(pdbl_ItemPrice_befVAT)
            pdbl_ItemAmnt = retNumeric(pdbl_ItemAmnt)
            pdbl_ItemAmnt_befVAT = retNumeric(pdbl_ItemAmnt_befVAT)
            pdbl_VAT_Amnt = retNumeric(pdbl_VAT_Amnt)


            ' Không cho chuyển đổi thuế nếu là dòng description
            If pdbl_ItemQtty <> 0 Then

                ' Example: quantity 2, pre-VAT price 100 and rate 10 give VAT 20, pre-VAT amount
                ' 200, amount 220 and price 110.
                If IsPrice_withoutVAT Then
                    ' fix them thông tin nguồn nếu đã truyền kèm
                    If HasVAT_AMNT Then
                    Else
                        ' Each value is rounded to two decimals as it is produced, so later steps
                        ' work on the rounded figures.
                        pdbl_VAT_Amnt = Math.Round((pdbl_ItemQtty * pdbl_ItemPrice_befVAT) * (pdbl_ItemVATrate / 100), 2)
                    End If

                    pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemQtty * pdbl_ItemPrice_befVAT, 2)
                    pdbl_ItemAmnt = Math.Round((pdbl_ItemAmnt_befVAT + pdbl_VAT_Amnt), 2)
                    pdbl_ItemPrice = Math.Round((pdbl_ItemAmnt / pdbl_ItemQtty), 2)
                Else
                    ' Example: quantity 2, price 110 and rate 10 give amount 220, pre-VAT amount
                    ' 200 (220 / 1.1), VAT 20 and pre-VAT price 100.
                    pdbl_ItemAmnt = Math.Round(pdbl_ItemPrice * pdbl_ItemQtty, 2)
                    ' fix them thông tin nguồn nếu đã truyền kèm
                    If HasVAT_AMNT Then
                        ' With a given VAT amount the pre-VAT amount is what remains, e.g. amount
                        ' 220 and VAT 22 give 198.
                        pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemAmnt - pdbl_VAT_Amnt, 2)
                    Else
                        pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemAmnt / (1 + (pdbl_ItemVATrate / 100)), 2)
                        pdbl_VAT_Amnt = Math.Round(pdbl_ItemAmnt - pdbl_ItemAmnt_befVAT, 2)
                    End If

                    pdbl_ItemPrice_befVAT = Math.Round((pdbl_ItemAmnt_befVAT / pdbl_ItemQtty), 2)

                End If
            Else

                ' Prices stay as retNumeric returned them; only the three amounts are cleared.
                pdbl_ItemAmnt = 0
                pdbl_ItemAmnt_befVAT = 0
                pdbl_VAT_Amnt = 0
            End If
        Catch ex As Exception

            ' Errors show a message box, so this helper expects an interactive session; the ByRef
            ' values keep whatever was assigned before the error.
            MsgBox("Việc tính toán giá trị tiền thuế bị lổi. Vui lòng kiểm tra lại dữ liệu nhập", MsgBoxStyle.Critical, "BOS warning")
        End Try


    End Sub
    ' Tính toán kết quả của 2 giá trị hoặc 2 biến, trong đó số bị trừ >= số trừ
    ' Parameter: value01 - kiểu Object - Số bị trừ
    '            value02 - kiểu Object - Số trừ
    ' Return: kiểu số kết quả của phép trừ
    Public Function sysCalc_SubOf2Value(ByVal pobjSoBiTru_01 As Object, ByVal pobjSoTru_02 As Object) As Double

        ' Same Nothing and DBNull handling as sysCalc_MulOf2Value; the order of the values is not
        ' checked, so (3, 5) gives -2.
        If pobjSoBiTru_01 Is Nothing Then pobjSoBiTru_01 = 0
        If IsDBNull(pobjSoBiTru_01) Then pobjSoBiTru_01 = 0
        If pobjSoTru_02 Is Nothing Then pobjSoTru_02 = 0
        If IsDBNull(pobjSoTru_02) Then pobjSoTru_02 = 0

        sysCalc_SubOf2Value = pobjSoBiTru_01 - pobjSoTru_02

    End Function

    ' Kiểm tra độ lệch giữa 2 giá trị
    ' Parameter: pdbldeviation_Top - kiểu số - Độ lệch bên trên >= 0
    '            pdbldeviation_Bottom - kiểu số - Độ lệch bên dưới >= 0
    Public Function sysChck_ItemQttyDeviations(ByVal pdbldeviation_Top As Double,
                                               ByVal pdbldeviation_Bottom As Double) As Boolean
        ' True whenever the two deviations sum to non-zero, e.g. (2, 0) gives True and (1, -1)
        ' gives False because they cancel.
        If pdbldeviation_Top + pdbldeviation_Bottom <> 0 Then
            Return True
        Else : Return False
        End If
    End Function

    ' Tính toán kết quả của 2 giá trị hoặc 2 biến
    ' Parameter: value01 - kiểu Object - Số hạng #01
    '            value02 - kiểu Object - Số hạng #02
    ' Return: kiểu số kết quả của phép cộng
    Public Function sysCalc_AddOf2Value(ByVal pobjSoHang_01 As Object, ByVal pobjSoHang_02 As Object) As Double

        ' Nothing and DBNull count as 0. The sum is late-bound, so two strings are joined rather
        ' than added: ("1", "2") gives "12" and returns 12.
        If pobjSoHang_01 Is Nothing Then pobjSoHang_01 = 0
        If IsDBNull(pobjSoHang_01) Then pobjSoHang_01 = 0
        If pobjSoHang_02 Is Nothing Then pobjSoHang_02 = 0
        If IsDBNull(pobjSoHang_02) Then pobjSoHang_02 = 0

        sysCalc_AddOf2Value = pobjSoHang_01 + pobjSoHang_02

    End Function


    ''' <summary>
    ''' Splits pstrSource on pstrSplitChar and returns the trimmed piece at zero-based
    ''' pintSubsNumber, e.g. ("A; B ;C", ";", 1) gives "B". An index past the last piece gives "",
    ''' and Nothing is read as an empty string.
    ''' </summary>
    Public Function sysSubs(ByVal pstrSource As Object, ByVal pstrSplitChar As String, ByVal pintSubsNumber As Integer) As Object

        Dim pobjRtn_Valu As Object = ""
        Dim boolRtn As Boolean = True
        Dim pobjSrceSplits() As Object

        If pstrSource Is Nothing Then pstrSource = ""
        pobjSrceSplits = pstrSource.ToString().Split(pstrSplitChar)
        boolRtn = pobjSrceSplits.Length > pintSubsNumber
        If boolRtn Then
            pobjRtn_Valu = pobjSrceSplits(pintSubsNumber).Trim()
        End If

        Return pobjRtn_Valu

    End Function
    ''' <summary>
    ''' True only when the filter matches exactly one row of the first table; no match, several
    ''' matches or a DataSet without tables give False.
    ''' </summary>
    Private Function dbChkValue_ExistDataRow(ByVal pDtsSource As DataSet, ByVal pstrSQLFilterExpr As String) As Boolean

        Dim drowRtn As DataRow()

        If pDtsSource.Tables.Count > 0 Then
            drowRtn = pDtsSource.Tables(0).Select(pstrSQLFilterExpr)
            If drowRtn.Length = 1 Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Left returns the whole string when pintLen exceeds its length.
    ''' </summary>
    Public Function retLeftString(ByVal pstrSrce As String, ByVal pintLen As Integer) As String
        Return Left(pstrSrce, pintLen)
    End Function
    ''' <summary>
    ''' Right returns the whole string when pintLen exceeds its length.
    ''' </summary>
    Public Function retRightString(ByVal pstrSrce As String, ByVal pintLen As Integer) As String
        Return Right(pstrSrce, pintLen)
    End Function
    ' Lấy giá trị xâu đổi trong sự kiện
    ' Parameter: pstrCurr - kiểu giá trị - xâu gốc đổi
    '            pstrRplc - kiểu giá trị - xâu thay
    Public Function retReplaceString(ByVal pstrSrce As Object,
                                     ByVal pstrCurr As String,
                                     ByVal pstrRplc As String) As String

        ' Replaces every occurrence from the first character with case-sensitive matching; DBNull
        ' or Nothing gives an empty string.
        If Not IsDBNull(pstrSrce) AndAlso Not pstrSrce Is Nothing Then
            pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc,
                                             1, -1, CompareMethod.Binary)
        Else : pstrSrce = ""
        End If

        If pstrSrce Is Nothing Then pstrSrce = ""
        Return pstrSrce

    End Function
    ''' <summary>
    ''' Replaces until no pstrCurr is left, so runs collapse fully: three spaces with "  " replaced
    ''' by " " become two after one pass and one after the next. DBNull, Nothing or an empty
    ''' pstrCurr give an empty string, not the source.
    ''' </summary>
    Public Function retReplaceAllString(ByVal pstrSrce As Object, ByVal pstrCurr As String, ByVal pstrRplc As String) As String

        If IsDBNull(pstrSrce) Then Return String.Empty
        If pstrSrce Is Nothing Then Return String.Empty
        If pstrCurr.Length = 0 Then Return String.Empty

        ' When the replacement contains the search text, repeating would never run out, so a
        ' single pass is made instead.
        If InStr(pstrRplc, pstrCurr) > 0 Then
            pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc, 1, -1)
        Else
            Do While InStr(pstrSrce, pstrCurr) > 0
                pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc, 1, -1)
            Loop
        End If

        Return pstrSrce
    End Function

    ''' <summary>
    ''' Returns True when the two values differ. Values that are both numeric are compared as
    ''' Decimal, so "1" and 1.0 count as equal; values of unlike types count as different, and any
    ''' exception in the comparison also gives True.
    ''' </summary>
    Public Function chkValueByValue(ByVal pobjcDestination As Object, ByVal pobjcSource As Object) As Boolean
        Dim boolRtn As Boolean = True
        Try
            If IsNumeric(pobjcDestination) AndAlso IsNumeric(pobjcSource) Then
                pobjcDestination = CDec(pobjcDestination)
                pobjcSource = CDec(pobjcSource)
            End If

            ' DBNull against DBNull is the only pairing that returns False without comparing
            ' values.
            If IsDBNull(pobjcDestination) Then
                If Not IsDBNull(pobjcSource) Then
                    Return True
                Else : Return False
                End If
            Else
                ' Neu pobjcSource = Nothing thi xem nhu Is DBNull
                If IsDBNull(pobjcSource) Or pobjcSource Is Nothing Then
                    Return True
                End If

                ' Only values of the same run-time type are compared with <>; unlike types are
                ' reported as changed, e.g. "abc" against 5.
                If pobjcDestination.GetType() Is pobjcSource.GetType Then
                    If pobjcDestination <> pobjcSource Then
                        Return True
                    Else
                        Return False
                    End If
                Else : Return True
                End If
            End If
        Catch ex As Exception
            Return boolRtn
        End Try

        Return boolRtn
    End Function
    ''' <summary>
    ''' Checks through the late-bound Scripting.FileSystemObject COM object, so that component must
    ''' be registered on the machine.
    ''' </summary>
    Public Function FileExists(OrigFile As String) As Boolean
        Dim fs As Object
        fs = CreateObject("Scripting.FileSystemObject")
        Return fs.fileexists(OrigFile)
    End Function

    ''' <summary>
    ''' Copies with overwrite only when the source exists; copy errors are swallowed, so the target
    ''' may be absent afterwards with no signal.
    ''' </summary>
    Public Sub copyfile(ByVal sourceFile As String, ByVal targetFile As String)
        Try
            If System.IO.File.Exists(sourceFile) Then
                System.IO.File.Copy(sourceFile, targetFile, True)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills indexes 0 to pintArrlen - 1 with the numbers 1 to pintArrlen in random order, drawing
    ''' until each is new. The array is sized pintArrlen + 1, so its last slot stays 0.
    ''' </summary>
    Public Sub makeArray(ByRef Array() As Integer, ByVal pintArrlen As Integer)
        Dim i As Integer = 0
        Dim rndIndex As Integer = 0


        ReDim Array(0)
        ReDim Array(pintArrlen)

        For i = 0 To pintArrlen - 1

            ' Rnd gives a value from 0 up to but not including 1, so Int(Rnd() * n) + 1 lies in 1
            ' to n; zero never occurs and cannot collide with unset slots.
            rndIndex = Int(Rnd() * pintArrlen) + 1

            If Not alreadyExists(rndIndex, Array) Then
                Array(i) = rndIndex
            Else
                ' A repeat steps i back so the same slot is drawn again; later slots need more
                ' draws on average as fewer numbers remain.
                i = i - 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear scan over the whole array, including slots not yet filled.
    ''' </summary>
    Public Function alreadyExists(ByVal pintItemValue As Integer,
                                  ByRef Array() As Integer) As Boolean
        For i As Integer = 0 To Array.Length - 1
            If pintItemValue = Array(i) Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Tính toán số thứ tự và số lượng nhãn hiển thị trong trang cần in
    ' Parameter: pintTotlLable - kiểu số nguyên - Tổng số lượng nhãn 
    '            pintLablPerPage - kiểu số nguyên - Số lượng nhãn trên 1 trang in
    '            pintPageIndex - kiểu số nguyên - Vị trí trang hiện thời <=0 = trang hiện thời
    '            pintInitLableIndex - kiểu số nguyên - Nhãn được chọn để bắt đầu cho việc đánh số
    '            pintLableIndex_Frm - kiểu số - tham trả số bắt đầu tính được
    '            pintLableIndex_End - kiểu số - tham trả số kết thúc tính được
    Public Sub setLableRange(ByVal pintTotlLable As Integer,
                             ByVal pintLablePerPage As Integer,
                             ByVal pintPageIndex As Integer,
                             ByVal pintInitLableIndex As Integer,
                             ByRef pintLableIndex_Frm As Integer,
                             ByRef pintLableIndex_End As Integer)

        ' A negative page index leaves both ByRef results as they were.
        If pintPageIndex < 0 Then
            Exit Sub
        End If

        ' Example with 25 labels, 10 per page and no initial offset: page 0 gives 1 to 10, page 1
        ' gives 11 to 20, and page 2 gives 21 to 25 with the end clipped to the total.
        pintLableIndex_Frm = pintInitLableIndex + 1 +
            IIf(pintPageIndex * pintLablePerPage > pintTotlLable, 1,
                pintPageIndex * pintLablePerPage)
        pintLableIndex_End = pintInitLableIndex + 1 +
            IIf((pintPageIndex * pintLablePerPage + pintLablePerPage - 1) >= pintTotlLable, pintTotlLable - 1,
                pintPageIndex * pintLablePerPage + pintLablePerPage - 1)

    End Sub

    ' Kiểm tra dữ liệu nhập vào, những trường phải tuân thủ pattern
    ' Parameter: pstrInput - kiểu chuỗi ký tự - Chuỗi nhập vào
    '            pstrFormat- kiểu chuỗi ký tự - Chuỗi pattern và chiều dài chuỗi, được tách với nhau bằng @ - VD: ^[0-9]@7
    ' Return trả về giá trị kiểu Boolean
    Public Function chkPatternString(ByVal pstrInput As String, ByVal pstrFormat As String) As Boolean

        ' A non-blank format must contain '@' followed by the length, or the Split index fails.
        ' Length is checked first: with ^[0-9]@7, "1234567" passes, "123456" fails on length, and
        ' "a234567" fails the pattern, which here tests only the first character. A blank format
        ' accepts anything.
        Dim boolRtn As Boolean = True

        If Not pstrFormat.Trim() = "" Then
            boolRtn = (pstrInput.Length = retNumeric(pstrFormat.Split("@")(1)))
            If Not boolRtn Then Return boolRtn ' Không đúng chiều dài qui định
            Dim strRgeEx As New System.Text.RegularExpressions.Regex(pstrFormat.Split("@")(0))

            boolRtn = strRgeEx.IsMatch(pstrInput)
            If Not boolRtn Then Return boolRtn ' Không đúng format qui định
        End If

        Return boolRtn
    End Function
    ''' <summary>
    ''' Spells a whole amount in Vietnamese words followed by LoaiTien, cutting the digits into
    ''' groups of three from the right and spelling each with spellGroup. A negative amount gets a
    ''' leading "Âm ", and zero gives "Không" plus the unit.
    ''' </summary>
    Public Function SpeakVND(ByVal Baonhieu As Long, Optional ByVal LoaiTien As String = "đồng") As String
        Dim SoChu As String = ""
        If Baonhieu < 0 Then
            SoChu = "Âm "
            Baonhieu = Math.Abs(Baonhieu)
        End If
        Dim SoTien As String = retNumericToString(Baonhieu)
        ' DonVi is indexed by group number counted from the right: units, thousands, millions,
        ' billions, then nghìn and triệu again.
        Dim DonVi() As String = {"", "nghìn ", "triệu ", "tỷ ", "nghìn ", "triệu "}
        Dim GroupText As String
        Dim ChuoiSo As String = ""
        Dim TmpSoChu As String
        Dim Group As Byte

        Do Until SoTien.Equals("")
            If Not SoTien.Length = 0 Then
                ' For the digits "1215", the first group is "215", spelled "hai trăm mười lăm ",
                ' and the remaining "1" becomes "một nghìn ", giving "Một nghìn hai trăm mười lăm
                ' đồng."
                GroupText = lastGroup(SoTien)
                SoTien = Left(SoTien, SoTien.Length - GroupText.Length)
                TmpSoChu = spellGroup(GroupText)
                GroupText = TmpSoChu
                ' A group of three zeros returns "" from spellGroup, so its unit word is skipped as
                ' well. For example, 1000000000 reads "Một tỷ đồng." with no "triệu" or "nghìn".
                If Not GroupText.Equals("") Then
                    TmpSoChu &= DonVi(Group)
                    ChuoiSo = TmpSoChu & ChuoiSo
                End If
                Group += 1
            End If
        Loop

        ' Only the first letter is capitalized. LoaiTien is appended with no extra space because
        ' every word from spellGroup and DonVi already ends with a space.
        TmpSoChu = UCase(Left(ChuoiSo, 1))
        If Not ChuoiSo.Trim() = "" Then
            Return SoChu & TmpSoChu & Right(ChuoiSo, Len(ChuoiSo) - 1) & LoaiTien & "."
        Else
            Return "Không" & " " & LoaiTien & "."

        End If
    End Function
    ''' <summary>
    ''' Returns the last three characters, or the whole string when shorter, e.g. "1215" gives "215"
    ''' and "15" gives "15".
    ''' </summary>
    Private Function lastGroup(ByVal sSoTien As String) As String
        If sSoTien.Length >= 3 Then
            lastGroup = Right(sSoTien, 3)
        Else
            lastGroup = Right(sSoTien, sSoTien.Length)
        End If
    End Function
    ''' <summary>
    ''' Rounds the quotient up to an Integer, e.g. 7 and 3 give 3; a negative quotient rounds toward
    ''' zero, so -7 and 3 give -2.
    ''' </summary>
    Public Function RoundUp(ByVal dblNumber As Double, ByVal dblDivisor As Double) As Integer
        Dim rtInt As Integer = Math.Ceiling(dblNumber / dblDivisor)
        ' ceiling se lam tron len vd ceiling(1.2) = 2
        Return rtInt
    End Function
    ''' <summary>
    ''' Spells one group of up to three digits; each word ends in a space and a group of zeros gives
    ''' "". Examples: "215" gives "hai trăm mười lăm ", "105" gives "một trăm lẻ năm ", "021" gives
    ''' "không trăm hai mươi mốt " and "5" gives "năm ".
    ''' </summary>
    Private Function spellGroup(ByVal sSoTien As String) As String
        Dim ChuSo As String = ""
        Dim bChuc As Boolean
        Dim bDonVi As Boolean
        Dim sGroup As String = sSoTien
        Dim Chu() As String = {"không ", "một ", "hai ", "ba ", "bốn ", "năm ", "sáu ", "bảy ", "tám ", "chín "}

        If sSoTien.Length = 3 Then
            ' The hundreds word is written whenever any digit is non-zero, so an inner group such
            ' as "021" keeps "không trăm".
            If Left(sSoTien, 1) <> 0 Or Left(Right(sSoTien, 2), 1) <> 0 Or Right(sSoTien, 1) <> 0 Then
                ChuSo = Chu(Left(sSoTien, 1)) & "trăm "
            End If
            sSoTien = Right(sSoTien, 2)
        End If

        If sSoTien.Length = 2 Then
            ' A zero tens digit reads "lẻ" before a non-zero unit, and bChuc then keeps a unit 5
            ' as "năm" rather than "lăm".
            If Left(sSoTien, 1) = 0 Then
                If Right(sSoTien, 1) <> 0 Then ChuSo &= "lẻ "
                bChuc = True
            Else
                ' Ten reads "mười"; other tens take the digit plus "mươi", and bDonVi lets a
                ' following 1 read "mốt".
                If Left(sSoTien, 1) = 1 Then
                    ChuSo &= "mười "
                Else
                    ChuSo &= Chu(Left(sSoTien, 1)) & "mươi "
                    bDonVi = True
                End If
            End If
            sSoTien = Right(sSoTien, 1)
        End If

        If Right(sSoTien, 1) <> 0 Then
            ' A unit 5 after a tens word reads "lăm", so 15 gives "mười lăm "; a lone 5 reads
            ' "năm".
            If Left(sSoTien, 1) = 5 And bChuc = False Then
                If sGroup.Length = 1 Then
                    ChuSo = ChuSo & "năm "
                Else
                    ChuSo = ChuSo & "lăm "
                End If
            Else
                ' "mốt" applies only after "mươi", so 21 gives "hai mươi mốt " while 11 gives
                ' "mười một ".
                If Left(sSoTien, 1) = 1 And bDonVi = True And bChuc = False And Not ChuSo = "" Then
                    ChuSo = ChuSo & "mốt "
                Else
                    ChuSo = ChuSo & Chu(Left(sSoTien, 1)) & ""
                End If
            End If
        Else
        End If
        Return ChuSo
    End Function
    ''' <summary>
    ''' Releases a COM object and forces a collection; a non-COM argument makes ReleaseComObject
    ''' throw, and that exception is ignored.
    ''' </summary>
    Public Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            ' GC.Collect runs on every call, whether or not the release succeeded.
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' CONVERTING UNICODE TO ASCII 
    ''' </summary>
    ''' <param name="unicodeString">String value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnicodeToAscii(ByVal unicodeString As String) As String
        ' create objects for transformation of source and target data.
        Dim ascii As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim Unicode As System.Text.Encoding = System.Text.Encoding.Unicode

        ' perform conversion
        Dim unicodeBytes As Byte() = Unicode.GetBytes(unicodeString)
        ' Characters outside ASCII are replaced by '?', not dropped, e.g. "Đà" gives "??";
        ' TiengVietKhongDau keeps the base letters instead.
        Dim asciiBytes As Byte() = System.Text.Encoding.Convert(Unicode, ascii, unicodeBytes)

        ' convert result to string and return it
        Dim asciiChars(ascii.GetCharCount(asciiBytes, 0, asciiBytes.Length) - 1) As Char

        ascii.GetChars(asciiBytes, 0, asciiBytes.Length, asciiChars, 0)
        Dim AsciiString As New String(asciiChars)
        Return AsciiString
    End Function

    ''' <summary>
    ''' USED GSBATCHPRINT for XPS
    ''' </summary>
    ''' <param name="sPrinterName">Printer Name</param>
    ''' <param name="fileName">Location of XSP file</param>
    ''' <param name="portrait">mode of file.</param>
    ''' <param name="sTray">type = AutoSelect</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UseLvbPrint(ByVal sPrinterName As String, ByVal fileName As String, ByVal portrait As Boolean, ByVal sTray As String) As String
        ' Prints a file through the gsbatchprint64 or gsbatchprint32 executable beside the
        ' assembly, on A4 in portrait or landscape with the given printer and tray. Returns ""
        ' once the process has started and been waited on, or the exception message on failure.
        Try
            Dim sArgs As String
            If portrait Then
                sArgs = String.Format(" -P ""{0}"" -O Port -N A4 -F ""{1}"" -I ""{2}"" ", sPrinterName, fileName, sTray)
            Else
                sArgs = String.Format(" -P ""{0}"" -O Land -N A4 -F ""{1}"" -I ""{2}"" ", sPrinterName, fileName, sTray)
            End If

            Dim p As New System.Diagnostics.ProcessStartInfo
            p.WindowStyle = ProcessWindowStyle.Hidden
            ' The tool is chosen by the bitness of the operating system, not of this process.
            If Environment.Is64BitOperatingSystem Then
                p.FileName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\gsbatchprint64"
            Else
                p.FileName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\gsbatchprint32"
            End If


            p.Arguments = sArgs
            p.UseShellExecute = False
            p.RedirectStandardOutput = True
            p.RedirectStandardError = True
            p.CreateNoWindow = False

            Dim s As Process = Process.Start(p)
            ' After three seconds the method returns even if printing is still running; Close
            ' releases only the handle, not the process.
            If Not s.HasExited Then
                s.WaitForExit(3000)
            End If
            s.Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' CreateDirectory also creates any missing parent folders, so a deep invoice path needs one
    ''' call.
    ''' </summary>
    Public Sub DirExistsFolder(ByVal folderPath As String)
        If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)
    End Sub

    ''' <summary>
    ''' Zips one file under its own name; a blank password means none.
    ''' </summary>
    Public Sub CompressFile(ByVal fileToZip As String, ByVal zipPath As String, ByVal password As String)
        Using zip As New ZipFile()
            If password <> "" Then zip.Password = password
            ' The empty directory path keeps the entry at the archive root, which lets
            ' ExtractZipFile recreate the file beside the zip, as EVAT_Content relies on.
            zip.AddFile(fileToZip, "")
            zip.Save(zipPath)
        End Using
    End Sub

    ''' <summary>
    ''' Extracts every entry beside the zip, overwriting files already there.
    ''' </summary>
    Public Sub ExtractZipFile(ByVal zipPath As String, ByVal password As String)
        Using zip As ZipFile = ZipFile.Read(zipPath)
            If password <> "" Then zip.Password = password
            zip.ExtractAll(Path.GetDirectoryName(Path.GetFullPath(zipPath)), ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

    ''' <summary>
    ''' Shared set-up for Download and DownloadAll: binary transfers, with the control connection
    ''' closed after each request.
    ''' </summary>
    Private Function FtpRequest(ByVal url As String, ByVal method As String, ByVal user As String, ByVal password As String) As Net.FtpWebRequest
        Dim request As Net.FtpWebRequest = CType(Net.WebRequest.Create(New Uri(url)), Net.FtpWebRequest)
        request.Credentials = New Net.NetworkCredential(user, password)
        request.Method = method
        request.UseBinary = True
        request.KeepAlive = False
        Return request
    End Function

    ''' <summary>
    ''' Downloads url/fileName from FTP into localFolder. A failure throws, and no file is written.
    ''' </summary>
    Public Sub Download(ByVal localFolder As String, ByVal fileName As String, ByVal url As String, ByVal user As String, ByVal password As String)
        Using response As Net.WebResponse = FtpRequest(UrlCombineLib.UrlCombine.Combine(url, fileName), Net.WebRequestMethods.Ftp.DownloadFile, user, password).GetResponse()
            ' The local folder is created only after the server has answered, and FileMode.Create
            ' truncates an existing file of the same name.
            DirExistsFolder(localFolder)
            Using source As Stream = response.GetResponseStream(), target As New FileStream(Path.Combine(localFolder, fileName), FileMode.Create)
                source.CopyTo(target)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Downloads every file of an FTP folder into localFolder; False on any failure.
    ''' </summary>
    Public Function DownloadAll(ByVal user As String, ByVal password As String, ByVal url As String, ByVal localFolder As String) As Boolean
        Try
            Dim names As New List(Of String)
            ' ListDirectory returns one entry per line; Path.GetFileName drops any folder prefix a
            ' server puts in front of a name.
            Using response As Net.WebResponse = FtpRequest(url, Net.WebRequestMethods.Ftp.ListDirectory, user, password).GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Do While reader.Peek() >= 0
                    Dim name As String = Path.GetFileName(reader.ReadLine().Trim())
                    If name <> "" Then names.Add(name)
                Loop
            End Using
            ' Each file is fetched with its own request. A failure stops the loop and returns
            ' False, but files already downloaded stay in localFolder.
            For Each name In names
                Download(localFolder, name, url, user, password)
            Next
            Return True
        Catch ex As Exception
            WriteLogs(False, "DownloadAll", url & " - " & ex.Message, CreateLogFile(LogType.ERROR), False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues the buyer's mail on a background thread. request is "oid~cnEVAT~cnPVAT"; the mail is
    ''' tried up to tries times while EVAT_MailSend returns False.
    ''' </summary>
    Public Sub RequestToMailProcess(ByVal request As String, ByVal tries As Integer)
        ' The request must hold three parts and none may contain '~', since the connection strings
        ' are split back out of it.
        Dim parts() As String = request.Split("~"c)
        Dim worker As New Threading.Thread(
            Sub()
                For attempt As Integer = 1 To tries
                    Try
                        ' Exit For stops at the first True; False and exceptions both use up an
                        ' attempt, and exceptions are logged.
                        If EVAT_MailSend(parts(0), "", False, parts(1), parts(2)) Then Exit For
                    Catch ex As Exception
                        WriteLogs(False, "RequestToMailProcess", parts(0) & " - " & ex.Message, CreateLogFile(LogType.ERROR), False)
                    End Try
                Next
            End Sub)
        ' A background thread does not keep the process alive, so mails still pending when the
        ' application exits are dropped.
        worker.IsBackground = True
        worker.Start()
    End Sub

    ''' <summary>
    ''' Commas and semicolons both separate addresses and blank entries are skipped; every address
    ''' gets the same display name. A malformed address throws, which SendMail_System logs and
    ''' answers with False.
    ''' </summary>
    Private Sub AddAddresses(ByVal addresses As Net.Mail.MailAddressCollection, ByVal list As String, Optional ByVal displayName As String = "")
        For Each address As String In retString(list).Replace(",", ";").Split(";"c)
            If address.Trim() <> "" Then addresses.Add(New Net.Mail.MailAddress(address.Trim(), displayName, Encoding.UTF8))
        Next
    End Sub

    ''' <summary>
    ''' Sends the invoice mail over SMTP, from senderEmail (user when blank). It attaches the given
    ''' files and, when fileStore is set, the signed data and template files in it. False and a log
    ''' line on error.
    ''' </summary>
    Public Function SendMail_System(ByVal toEmail As String, ByVal toName As String, ByVal fromName As String, ByVal subject As String, ByVal body As String,
                                    ByVal user As String, ByVal password As String, ByVal ssl As Boolean, ByVal port As Integer, ByVal server As String,
                                    ByVal isHtml As Boolean, ByVal fileStore As String, ByVal attachments As String(), ByVal oid As String,
                                    ByVal senderEmail As String, ByVal cc As String, ByVal bcc As String, Optional ByVal strCn As String = "") As Boolean
        Try
            Using message As New Net.Mail.MailMessage()
                ' A blank senderEmail falls back to the SMTP user as the From address.
                message.From = New Net.Mail.MailAddress(If(retString(senderEmail).Trim() = "", user, senderEmail), fromName, Encoding.UTF8)
                AddAddresses(message.To, toEmail, toName)
                AddAddresses(message.CC, cc)
                AddAddresses(message.Bcc, bcc)
                message.Subject = subject
                message.SubjectEncoding = Encoding.UTF8
                message.Body = body
                message.BodyEncoding = Encoding.UTF8
                message.IsBodyHtml = isHtml
                Dim files As New List(Of String)
                If attachments IsNot Nothing Then files.AddRange(attachments)
                If retString(fileStore) <> "" AndAlso Directory.Exists(fileStore) Then
                    ' Only names ending in signed.xml or signed.xslt are taken from fileStore; the
                    ' signed HTML and PDF there come in only through attachments.
                    files.AddRange(Directory.GetFiles(fileStore).Where(Function(f) f.EndsWith("signed.xml") OrElse f.EndsWith("signed.xslt")))
                End If
                ' Read into memory, so no file stays open after the mail is sent.
                For Each f In files
                    If File.Exists(f) Then message.Attachments.Add(New Net.Mail.Attachment(New MemoryStream(File.ReadAllBytes(f)), Path.GetFileName(f)))
                Next
                Using client As New Net.Mail.SmtpClient(server, port)
                    client.EnableSsl = ssl
                    ' Credentials are set only when a user is given, so a blank user sends without
                    ' authentication.
                    If retString(user) <> "" Then client.Credentials = New Net.NetworkCredential(user, password)
                    client.Send(message)
                End Using
            End Using
            Return True
        Catch ex As Exception
            WriteLogs(False, "SendMail_System", oid & " - " & toEmail & " - " & ex.Message, CreateLogFile(LogType.ERROR), False)
            Return False
        End Try
    End Function

    ' Escapes a text value for use inside a quoted SQL literal
    Private Function SqlQuote(ByVal value As Object) As String
        ' Doubling quotes is the whole transformation, e.g. O'Hara becomes O''Hara; Nothing and
        ' DBNull become an empty string.
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace("'", "''")
    End Function


#End Region

End Module
