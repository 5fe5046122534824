' The tables of the EVAT and PVAT databases and the stand-in's stored procedures, written in VB over
' them. NVARCHAR columns compare case-insensitively, as under SQL Server's CI collation.

Module Schema
    ''' <summary>
    ''' NOCASE folds only the ASCII letters A to Z, so accented capitals such as Ứ and ứ still
    ''' compare unequal here, unlike SQL Server's case-insensitive collations, which fold them.
    ''' Trailing spaces also count here, while SQL Server ignores them when it compares strings for
    ''' equality, so 'AA/26E' and 'AA/26E ' differ here but match there.
    ''' </summary>
    Private Const NV = "NVARCHAR COLLATE NOCASE"

    Public ReadOnly Tables As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"EVAT", {
            "Evat_Merchants(CmpnID NVARCHAR COLLATE NOCASE PRIMARY KEY, TaxNumber ~, MerchantName ~, CmpnKey ~, UploadAddress ~, UserUpload ~, PassUpload ~, ServerMail ~, PortEmail INT, IsSSLEmail BIT, UserEmail ~, PassEmail ~, SenderEmail ~, CCMail ~, BCCMail ~, Title ~)",
            "EVat_Samples_ByCompanyinfo(CmpnID ~, SampleID ~, SampleCode ~, XsltFile ~, XsltContent ~, BackgroundBase64 ~, LogoBase64 ~, IsSignServer BIT, IsMailServer BIT, IsPriceBeforVAT BIT, IsGetCodeAfter BIT, SystemTest_Frm DATETIME, SystemTest_End DATETIME)",
            "Evat_Invoices(OID NVARCHAR COLLATE NOCASE PRIMARY KEY, CmpnID ~, SampleID ~, InvcCode ~, InvcSign ~, InvcDate DATETIME, CustomerID ~, CourseType ~, ReferenceID ~, ReferenceDate DATETIME, RefInvcNo ~, RefInvcSampleID ~, RefInvcOID ~, RefInvcCode ~, RefInvcSign ~, RefInvcDate DATETIME, RefInvcOuter BIT, RefInvcType INT, PaymObjcName ~, BuyerTaxCode ~, BuyerLegalName ~, BuyerEmail ~, PrivateCode ~, Invc_signed BIT DEFAULT 0, Invc_signedDate DATETIME, Invc_IsDelete BIT DEFAULT 0, Invc_CancelDate DATETIME, Invc_Convert BIT DEFAULT 0, IsMail BIT DEFAULT 0, InvcContent VARBINARY, TokenSerial ~)",
            "Evat_InvoiceItems(OID ~, ItemNo INT, ItemName ~, Unit ~, Qtty FLOAT, Price FLOAT, VATRate FLOAT, Amount FLOAT)",
            "Evat_Sample_Range(SampleID ~, SampleNo ~, SampleActive BIT DEFAULT 0, Invc_IsDelete BIT DEFAULT 0, Invc_DescripDelete ~, Invc_IsConvert BIT DEFAULT 0, Invc_DescripConvert ~, Invc_IsDC BIT DEFAULT 0, InvcDC_By ~, Invc_DescripDC ~)",
            "Evat_SQLLogs(LogType INT, ThID ~, MerchantID ~, LogInfo ~, LogOID ~, LogDate DATETIME)"}.Select(Function(t) t.Replace("~", NV)).ToArray()},
        {"PVAT", {
            "Evat_Sample_Content(SampleID NVARCHAR COLLATE NOCASE PRIMARY KEY, InvcXslt ~)",
            "Evat_Public(CustomerID ~, CmpnKey ~, CmpnID ~, CsName ~, InvcDate DATETIME, InvcSign ~, InvcCode ~, LinkHtml ~, PrivateCode ~, InvcHtml ~, InvcXml ~, InvcXslt ~, SampleID ~, ReferenceID ~, InvcContent VARBINARY)"}.Select(Function(t) t.Replace("~", NV)).ToArray()}}
End Module

''' <summary>A procedure: its parameter names in positional order, and its body over the arguments by name.</summary>
Class Proc
    Public ReadOnly Names As String()
    Public ReadOnly Body As Action(Of Db, Dictionary(Of String, Object), List(Of Result))

    Sub New(names As String, body As Action(Of Db, Dictionary(Of String, Object), List(Of Result)))
        Me.Names = names.Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) "@" & n).ToArray()
        Me.Body = body
    End Sub
End Class

Module Procedures
    Private Const PublicColumns = "CustomerID, CmpnKey, CmpnID, CsName, InvcDate, InvcSign, InvcCode, LinkHtml, PrivateCode, InvcHtml, InvcXml, InvcXslt, SampleID, ReferenceID, InvcContent"

    Public ReadOnly All As New Dictionary(Of String, Proc)(StringComparer.OrdinalIgnoreCase) From {
        {"GetInforVAT", New Proc("OID", AddressOf GetInforVAT)},
        {"EVAT_CheckInfoSample", New Proc("MerchantID", AddressOf CheckInfoSample)},
        {"CreateUp_EVatNumber_Sign", New Proc("SampleID, N, OID", AddressOf CreateUpNumber)},
        {"Make_Invoices_Content", New Proc("CmpnID, SampleID, OID, InvcCode, InvcSign, InvcDate, ReferenceID, CustomerID, InvcXml, InvcXslt, InvcHtml, InvcContent, TokenSerial", AddressOf MakeInvoicesContent)},
        {"InsertEvatPulic", New Proc(PublicColumns, AddressOf InsertEvatPublic)},
        {"InsertEvatSampleContent", New Proc("InvcXslt, SampleID", AddressOf InsertSampleContent)}}

    Private ReadOnly NoDate As New DateTime(1900, 1, 1)

    ''' <summary>The invoice with its sample and merchant (no NULL dates), then its lines.</summary>
    Private Sub GetInforVAT(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        Dim r = db.Run("select i.*, s.SampleCode, s.XsltFile, s.XsltContent, s.BackgroundBase64, s.LogoBase64, s.IsSignServer, s.IsMailServer, s.IsPriceBeforVAT, s.IsGetCodeAfter, s.SystemTest_Frm, s.SystemTest_End, " &
                       "m.TaxNumber, m.MerchantName, m.CmpnKey, m.UploadAddress, m.UserUpload, m.PassUpload, m.ServerMail, m.PortEmail, m.IsSSLEmail, m.UserEmail, m.PassEmail, m.SenderEmail, m.CCMail, m.BCCMail, m.Title " &
                       "from Evat_Invoices i left join EVat_Samples_ByCompanyinfo s on s.CmpnID = i.CmpnID and s.SampleID = i.SampleID " &
                       "left join Evat_Merchants m on m.CmpnID = i.CmpnID where i.OID = @OID limit 1", a)
        Dim invcDate = r.Col("InvcDate")
        For Each row In r.Rows
            If IsDBNull(row(invcDate)) Then row(invcDate) = Now()
            For Each c In {r.Col("ReferenceDate"), r.Col("RefInvcDate")}
                If IsDBNull(row(c)) Then row(c) = row(invcDate)
            Next
        Next
        out.Add(WithTestDates(r))
        out.Add(Counted(db.Run("select * from Evat_InvoiceItems where OID = @OID order by ItemNo", a)))
    End Sub

    Private Sub CheckInfoSample(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        out.Add(WithTestDates(db.Run("select * from EVat_Samples_ByCompanyinfo where CmpnID = @MerchantID", a)))
    End Sub

    ''' <summary>The next free code of the sample, taken into Evat_Sample_Range and given to the invoice with today's date.</summary>
    Private Sub CreateUpNumber(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        Dim top = db.Scalar("select max(v) from (select cast(InvcCode as integer) v from Evat_Invoices where SampleID = @SampleID and InvcCode <> '' and InvcCode not glob '*[^0-9]*' " &
                            "union all select cast(SampleNo as integer) from Evat_Sample_Range where SampleID = @SampleID and SampleNo <> '' and SampleNo not glob '*[^0-9]*')", a)
        a("@Code") = (If(IsDBNull(top), 0L, CLng(top)) + 1).ToString("0000000")
        a("@Today") = Today
        db.Run("insert into Evat_Sample_Range (SampleID, SampleNo, SampleActive) values (@SampleID, @Code, 0)", a)
        db.Run("update Evat_Invoices set InvcCode = @Code, InvcDate = @Today where OID = @OID", a)
        Dim r As New Result With {.Names = New List(Of String) From {"InvcCode", "InvcDate"}, .Types = New List(Of String) From {"nvarchar", "datetime"}, .Count = 1}
        r.Rows.Add({a("@Code"), Today})
        out.Add(r)
    End Sub

    Private Sub MakeInvoicesContent(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        a("@InvcDate") = AsDate(a("@InvcDate"))
        db.Run("update Evat_Invoices set InvcContent = @InvcContent, InvcCode = @InvcCode, InvcSign = @InvcSign, InvcDate = @InvcDate" &
               If(IsDBNull(a("@TokenSerial")), "", ", TokenSerial = @TokenSerial") & " where OID = @OID", a)
    End Sub

    ''' <summary>Inserts the public copy of an invoice, replacing the one of the same SampleID, InvcSign and InvcCode.</summary>
    Private Sub InsertEvatPublic(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        a("@InvcDate") = AsDate(a("@InvcDate"))
        db.Run("delete from Evat_Public where SampleID = @SampleID and InvcSign = @InvcSign and InvcCode = @InvcCode", a)
        db.Run("insert into Evat_Public (" & PublicColumns & ") values (@" & PublicColumns.Replace(", ", ", @") & ")", a)
    End Sub

    Private Sub InsertSampleContent(db As Db, a As Dictionary(Of String, Object), out As List(Of Result))
        db.Run("insert or replace into Evat_Sample_Content (SampleID, InvcXslt) values (@SampleID, @InvcXslt)", a)
    End Sub

    ''' <summary>SystemTest_Frm and SystemTest_End never NULL.</summary>
    Private Function WithTestDates(r As Result) As Result
        For Each c In {r.Col("SystemTest_Frm"), r.Col("SystemTest_End")}
            For Each row In r.Rows
                If IsDBNull(row(c)) Then row(c) = NoDate
            Next
        Next
        Return Counted(r)
    End Function

    Private Function Counted(r As Result) As Result
        r.Count = r.Rows.Count
        Return r
    End Function

    ''' <summary>A date given as text is kept as a date; other text as it is.</summary>
    Private Function AsDate(v As Object) As Object
        Dim d As DateTime
        If TypeOf v Is String AndAlso DateTime.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return v
    End Function
End Module
