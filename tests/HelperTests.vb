''' <summary>
''' Checks the shared helpers one group at a time, with each test passing typical inputs and the
''' edge cases that matter. The groups are VAT splitting and null-tolerant arithmetic, amounts read
''' in Vietnamese words, string and conversion helpers, and paging and random order. Further groups
''' cover file copying and printing, encryption, validation, cfg.conf settings, logging, PDF output
''' and message boxes. Many checks pass Nothing, DBNull, empty strings or unparsable text to pin
''' down the fallback value each helper returns. Tests that touch files beside the program clear
''' them first and put back what they move.
''' </summary>
Public Class HelperTests
    <Fact>
    Public Sub SplitVATofItem_DerivesAmountsFromNetOrGrossPrice()
        ' Net price 10000, rate 10, quantity 3: VAT 3000, net amount 30000, gross 33000, and the
        ' gross unit price 11000 filled back in.
        Dim qtty As Object = 3, price As Object = 0, rate As Object = 10, priceNet As Object = 10000, amount As Object = 0, amountNet As Object = 0, vat As Object = 0
        sysCalc_SplitVATofItem(qtty, price, rate, priceNet, amount, amountNet, vat)
        Assert.Equal({3000.0, 30000.0, 33000.0, 11000.0}, {vat, amountNet, amount, price})

        ' With False the gross price is split instead: 3 × 11000 = 33000 gross, VAT 33000 × 10 /
        ' 110 = 3000, net 30000, net unit price 10000.
        price = 11000 : priceNet = 0
        sysCalc_SplitVATofItem(qtty, price, rate, priceNet, amount, amountNet, vat, False)
        Assert.Equal({33000.0, 30000.0, 3000.0, 10000.0}, {amount, amountNet, vat, priceNet})

        ' The trailing True keeps the given VAT of 2500 and derives the net amount as 33000 − 2500
        ' = 30500.
        vat = 2500
        sysCalc_SplitVATofItem(qtty, price, rate, priceNet, amount, amountNet, vat, False, True)
        Assert.Equal(30500.0, amountNet)

        ' A zero quantity zeroes all three amounts.
        sysCalc_SplitVATofItem(0, price, rate, priceNet, amount, amountNet, vat)
        Assert.Equal({0, 0, 0}, {amount, amountNet, vat})
    End Sub

    <Fact>
    Public Sub Arithmetic_TreatsMissingValuesAsZero()
        Dim table As New DataTable
        table.Columns.Add("Amount", GetType(Double))
        table.Columns.Add("Kind", GetType(Integer))
        table.Rows.Add(10, 1)
        table.Rows.Add(5, 2)
        table.Rows.Add(DBNull.Value, 1)
        Assert.Equal(15.0, SysCalc_SumOfTblColm(table, "Amount"))
        ' Filtering on Kind = 1 sums 10 and counts the DBNull row as nothing.
        Assert.Equal(10.0, SysCalc_SumOfTblColm(table, "Amount", "Kind", 1))
        ' A Long 1 matches no value in the Integer column, so the sum is 0.
        Assert.Equal(0.0, SysCalc_SumOfTblColm(table, "Amount", "Kind", 1L))
        ' A missing table and Nothing or DBNull operands count as zero: 0 × 5 = 0 and 0 − 2 = −2.
        Assert.Equal(0.0, SysCalc_SumOfTblColm(Nothing, "Amount"))
        Assert.Equal(0.0, sysCalc_MulOf2Value(Nothing, 5))
        Assert.Equal(-2.0, sysCalc_SubOf2Value(DBNull.Value, 2))
        Assert.Equal(7.5, sysCalc_AddOf2Value(2.5, 5))
        Assert.True(sysChck_ItemQttyDeviations(0, 0.5))
        Assert.False(sysChck_ItemQttyDeviations(1, -1))
        ' The quotient is rounded up toward positive infinity: 25 / 10 = 2.5 gives 3, and −12 / 10
        ' = −1.2 gives −1.
        Assert.Equal(3, RoundUp(25, 10))
        Assert.Equal(-1, RoundUp(-12, 10))
    End Sub

    <Fact>
    Public Sub SpeakVND_ReadsGroupsOfThreeDigits()
        ' A group below one hundred inside a larger number is read with không trăm lẻ, as in 005
        ' here.
        Assert.Equal("Một triệu không trăm lẻ năm nghìn đồng.", SpeakVND(1005000))
        ' Negatives get the Âm prefix, and the next word keeps its capital.
        Assert.Equal("Âm Hai mươi mốt đồng.", SpeakVND(-21))
        Assert.Equal("Mười lăm đồng.", SpeakVND(15))
        Assert.Equal("Một tỷ đồng.", SpeakVND(1000000000))
        ' A currency name given as the second argument replaces đồng.
        Assert.Equal("Không USD.", SpeakVND(0, "USD"))
        Assert.Equal("Ha Noi, Da Nang, duong", TiengVietKhongDau("Hà Nội, Đà Nẵng, đường"))
        ' UnicodeToAscii turns each non-ASCII character into ?, while TiengVietKhongDau maps
        ' letters to their unaccented forms, including đ to d.
        Assert.Equal("H? N?i", UnicodeToAscii("Hà Nội"))
    End Sub

    <Fact>
    Public Sub StringHelpers_DoWhatTheirCommentsSay()
        ' Field 1 counts from zero and is trimmed, so " b" becomes "b".
        Assert.Equal("b", sysSubs("a; b;c", ";", 1))
        Assert.Equal("", sysSubs(Nothing, ";", 1))
        Assert.Equal("ab", retLeftString("abc", 2))
        Assert.Equal("bc", retRightString("abc", 2))
        Assert.Equal("xBx", retReplaceString("aBa", "a", "x"))
        Assert.Equal("", retReplaceString(DBNull.Value, "a", "x"))
        ' Replacing repeats until no match is left, so runs of spaces collapse to one space.
        Assert.Equal("a b", retReplaceAllString("a    b", "  ", " "))
        ' When the replacement contains the pattern it is replaced once, not endlessly; an empty
        ' pattern gives "".
        Assert.Equal("aa b", retReplaceAllString("a b", "a", "aa"))
        Assert.Equal("", retReplaceAllString("a b", "", "x"))
        Assert.True(chkPatternString("1abcdef", "^[0-9]@7"))
        Assert.False(chkPatternString("123", "^[0-9]@7"))
        ' An empty pattern accepts any text.
        Assert.True(chkPatternString("anything", ""))
        ' True means the two values differ: "1" and 1.0 count as equal, as do two DBNulls.
        Assert.False(chkValueByValue("1", 1.0))
        Assert.True(chkValueByValue("a", "b"))
        Assert.True(chkValueByValue(1, Nothing))
        Assert.False(chkValueByValue(DBNull.Value, DBNull.Value))
        Dim table As New DataTable
        table.Columns.Add("Name")
        Assert.True(bosCheck_ExistDataField_FormDataRow(table.NewRow(), "Name"))
        Assert.False(bosCheck_ExistDataField_FormDataRow(Nothing, "Name"))
        ' The tab and non-breaking space between a and b end as one space, and leading and
        ' trailing ones are dropped.
        Assert.Equal("a b", RemoveHiddenChar(" a" & vbTab & ChrW(160) & "b" & vbCr))
        ' Everything from the start marker through the end marker is removed, markers included.
        Assert.Equal("a d", RemoveSubString("a <b>c</b> d", "<b>", "</b> "))
        Assert.Equal("AA26E_001", CreateSafeStr("AA/26E_001"))
        Assert.Equal("a.xml", GetFileName("C:\inv\a.xml"))
        Assert.Equal("", retString(DBNull.Value))
        Assert.Equal(0.0, retNumeric("x"))
        ' Both "1" and "True" read as True.
        Assert.Equal({"True", "True"}, {CStr(retBoolean("1")), CStr(retBoolean("True"))})
        Assert.Equal(1.0, retNumericOfBoolvalue(True))
        ' With "," as the decimal separator and "." as the thousands separator, 1.234,5 reads as
        ' 1234.5.
        Assert.Equal(1234.5, retNumericOfString("1.234,5", ",", "."))
        Assert.Equal("1234.5", retNumericToString(1234.5))
        ' Text that is not a number gives "0", and thousands separators are dropped.
        Assert.Equal("0", retNumericToString("abc"))
        Assert.Equal("1234.5", retNumericFormatedToString("1,234.5"))
    End Sub

    <Fact>
    Public Sub LabelRangeAndRandomOrder()
        Dim first, last As Integer
        ' Pages count from zero: with 25 items and 10 per page, page 1 spans 11 to 20 and page 2
        ' is the partial 21 to 25.
        setLableRange(25, 10, 1, 0, first, last)
        Assert.Equal({11, 20}, {first, last})
        setLableRange(25, 10, 2, 0, first, last)
        Assert.Equal({21, 25}, {first, last})
        ' A page of −1 picks the last page.
        setLableRange(25, 10, -1, 0, first, last)
        Assert.Equal({21, 25}, {first, last})
        Dim order() As Integer = Nothing
        ' The array gets six slots holding 0 to 5 once each, and the last slot is always 0.
        makeArray(order, 5)
        Assert.Equal({0, 1, 2, 3, 4, 5}, order.OrderBy(Function(n) n).ToArray())
        Assert.Equal(0, order(5))
        Assert.True(alreadyExists(3, order))
        Assert.False(alreadyExists(6, order))
    End Sub

    <Fact>
    Public Sub Files_ExistAndCopyOverwriting()
        Dim source As String = Path.GetTempFileName(), target As String = Path.GetTempFileName()
        File.WriteAllText(source, "new")
        File.WriteAllText(target, "old")
        Assert.True(FileExists(source))
        Assert.False(FileExists(source & ".missing"))
        ' The copy overwrites an existing target.
        copyfile(source, target)
        Assert.Equal("new", File.ReadAllText(target))
        ' A missing source leaves the target as it was, without throwing.
        copyfile(source & ".missing", target)
        Assert.Equal("new", File.ReadAllText(target))
        releaseObject(New Object)
    End Sub

    <Fact>
    Public Sub UseLvbPrint_StartsThePrintToolBesideTheProgram()
        Dim log As String = Path.Combine(ProgramFolder, "printjobs.log")
        File.Delete(log)
        Dim pdf As String = Path.GetTempFileName()
        ' An empty result means success; the tool beside the program logs each job as printer|Port
        ' or Land|A4|file|tray, with True giving Port.
        Assert.Equal("", UseLvbPrint("HP 1", pdf, True, "AutoSelect"))
        Assert.Equal("", UseLvbPrint("HP 1", pdf, False, "Tray 2"))
        Assert.Equal({"HP 1|Port|A4|" & pdf & "|AutoSelect", "HP 1|Land|A4|" & pdf & "|Tray 2"}, File.ReadAllLines(log))
        ' A file with the pdf's name appears in the printed folder beside the program.
        Assert.True(File.Exists(Path.Combine(ProgramFolder, "printed", Path.GetFileName(pdf))))

        ' With the tool renamed away, the call returns a non-empty message instead of throwing,
        ' and Finally puts the tool back for later tests.
        Dim tool As String = Path.Combine(ProgramFolder, "gsbatchprint64")
        File.Move(tool, tool & ".away")
        Try
            Assert.NotEqual("", UseLvbPrint("HP 1", pdf, True, "AutoSelect"))
        Finally
            File.Move(tool & ".away", tool)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptBOS_RoundTripsAndRefusesBadInput()
        Dim secret As String = EncryptBOS("Mật khẩu FTP", "Key12345")
        Assert.NotEqual("Mật khẩu FTP", secret)
        Assert.Equal("Mật khẩu FTP", DecryptBOS(secret, "Key12345"))
        ' The key can be left out, and the default key round trips too.
        Assert.Equal("abc", DecryptBOS(EncryptBOS("abc")))
        ' Input that is not base64 gives "" and writes an error line naming the function and the
        ' input to the hourly error log.
        Assert.Equal("", DecryptBOS("not base64!"))
        Assert.Equal("", EncryptBOS(""))
        Assert.Contains("DECRYPTBOS|- CALL|-DecryptBOS error:not base64!", File.ReadAllText(CreateLogFile(LogType.ERROR)))
    End Sub

    <Fact>
    Public Sub Validation_OfAddressesAndTaxCodes()
        Assert.True(IsValidEmailAddress("a@b.vn"))
        ' Several addresses separated by ; or , pass only when every one is valid.
        Assert.True(IsValidEmailAddress("a@b.vn;c@d.vn,e@f.vn"))
        Assert.False(IsValidEmailAddress("a@b.vn;not an address"))
        Assert.False(IsValidEmailAddress(" "))
        Assert.True(IsValidTaxcode("0101234567"))
        ' Ten digits pass, with or without a -001 branch suffix; nine digits or letters fail.
        Assert.True(IsValidTaxcode("0101234567-001"))
        Assert.False(IsValidTaxcode("010123456"))
        Assert.False(IsValidTaxcode("01012345AB"))
    End Sub

    <Fact>
    Public Sub Settings_AreKeptInCfgConfBesideTheProgram()
        Dim cfg As String = Path.Combine(ProgramFolder, "cfg.conf")
        File.Delete(cfg)
        Assert.Equal("", Cfg_Get("taxcode"))
        Cfg_Set("taxcode", "0101234567")
        ' Keys match without regard to case, and setting an existing key rewrites its line with
        ' the new spelling instead of adding a second one.
        Cfg_Set("TaxCode", "0309876543")
        Assert.Equal("0309876543", Cfg_Get("TAXCODE"))
        Assert.Equal({"TaxCode=0309876543"}, File.ReadAllLines(cfg))
        ' Only the first = splits key from value, so a value ending in == survives the round trip.
        Cfg_Set("key", "a2V5==")
        Assert.Equal({"TaxCode=0309876543", "key=a2V5=="}, File.ReadAllLines(cfg))
        Assert.Equal("a2V5==", Cfg_Get("key"))
        File.Delete(cfg)
    End Sub

    <Fact>
    Public Sub Logs_AreWrittenPerTypeAndHour()
        Dim logFile As String = CreateLogFile(LogType.WRANING)
        ' There is one file per type and hour under logs, named from the current time down to the
        ' hour.
        Assert.Equal(Path.Combine("logs", "warning_" & Now.ToString("yyyy_MM_dd_HH") & ".log"), logFile)
        WriteLogs(True, "sign", "done", logFile)
        ' Each line holds a timestamp, the action in upper case, OK padded to four characters and
        ' the message, separated by |-.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\|-SIGN\|- OK  \|-done$", File.ReadAllLines(logFile).Last())
    End Sub

    <Fact>
    Public Sub PdfOfHtml_GivesFileBytesAndTwin()
        Dim pdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        Dim bytes As Object = Nothing
        Assert.True(EVAT_PdfFileOfInnerHtml(pdf, bytes, "<html><body><h1>HÓA ĐƠN</h1></body></html>"))
        ' The bytes handed back ByRef equal the written file.
        Assert.Equal(File.ReadAllBytes(pdf), CType(bytes, Byte()))
        Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(CType(bytes, Byte())))
        ' The returned document gives its bytes through Save and is closed by the caller.
        Dim doc = EVAT_PdfDocOfInnerHtml("", Nothing, "<p>x</p>")
        Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(doc.Save()))
        doc.Close()
        Dim html As String = Path.ChangeExtension(pdf, ".html")
        File.WriteAllText(html, "<p>Twin</p>")
        EVAT_PdfFileOfHtmlFile(html)
        Assert.True(File.Exists(Path.ChangeExtension(pdf, ".pdf")))
    End Sub

    <Fact>
    Public Sub ImageSqlParamAndMessages()
        ' The bitmap comes back as a PNG data URI.
        Assert.StartsWith("data:image/png;base64,iVBOR", Base64FromBitmap(New Drawing.Bitmap(2, 2)))
        Dim param As SqlClient.SqlParameter = CreateSqlParam("@OID", SqlDbType.NVarChar, 20, "O1")
        Assert.Equal({"@OID", "O1"}, {param.ParameterName, param.Value})
        For Each kind In {MessageType.Success, MessageType.Warning, MessageType.Error}
            Dim said = AnswerMessage()
            ' Every kind but Confirm returns OK and uses the kind's name as the title.
            Assert.Equal(DialogResult.OK, ShowMessage(kind, "Nội dung"))
            Assert.Equal(kind.ToString() & "|Nội dung", said())
        Next
        Dim confirm = AnswerMessage(DialogResult.No)
        ' Confirm returns the user's answer and shows the given caption as the title.
        Assert.Equal(DialogResult.No, ShowMessage(MessageType.Confirm, "Ký?", "Hỏi"))
        Assert.Equal("Hỏi|Ký?", confirm())
    End Sub
End Class
