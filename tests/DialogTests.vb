''' <summary>
''' Drives the configuration, open-file and certificate-selection forms as a user would, filling
''' fields and clicking buttons. Any dialog or message box these actions raise is answered in
''' advance through WhenShown, AnswerMessage or ChooseToken. Each test checks what the form shows
''' and also what it hands back, whether through a callback, a field or
''' Funtion.selectedTokenSerialNumber. The config test shares cfg.conf beside the program with
''' HelperTests and deletes it both before and after.
''' </summary>
Public Class DialogTests
    <Fact>
    Public Sub Config_SavesOnlyAValidTaxCodeAndShowsIt()
        Dim cfg As String = Path.Combine(ProgramFolder, "cfg.conf")
        File.Delete(cfg)
        Dim calls As New List(Of Boolean)
        Using dialog As New Evat_Config
            ' Each callback call is recorded with its flag, so the list shows whether saving
            ' reported a change and how.
            dialog.handleChangeSetting = Sub(runOK) calls.Add(runOK)
            dialog.Show()
            Assert.Equal("", dialog.txtTaxcode.Text)
            ' An empty code, one that is too short and one with letters are all refused: the
            ' dialog stays open, nothing is written and no callback runs.
            For Each refused In {"", "01012345", "01012345AB"}
                dialog.txtTaxcode.Text = refused
                dialog.btnSave.PerformClick()
                Assert.True(dialog.Visible)
            Next
            Assert.False(File.Exists(cfg))
            Assert.Empty(calls)
            ' Surrounding spaces are trimmed before checking and saving, as the reopened dialog
            ' shows 0101234567.
            dialog.txtTaxcode.Text = " 0101234567 "
            dialog.btnSave.PerformClick()
            Assert.False(dialog.Visible)
        End Using
        Assert.Equal({True}, calls)
        Using again As New Evat_Config
            again.Show()
            ' A new dialog reads the saved tax code back from cfg.conf when it is shown.
            Assert.Equal("0101234567", again.txtTaxcode.Text)
        End Using
        File.Delete(cfg)
    End Sub

    ' Answers the next file dialog with path, as a user types it and presses Open.
    Private Sub PickFile(path As String)
        ' The form is matched by its type name, and its controls are walked recursively so that
        ' nested ones are found too.
        WhenShown(Function(f) f.GetType().Name = "DialogForm",
            Sub(f)
                Dim all As New List(Of Control)
                Dim walk As Action(Of Control) = Sub(c)
                                                     all.Add(c)
                                                     For Each child As Control In c.Controls : walk(child) : Next
                                                 End Sub
                walk(f)
                ' Only a DropDown-style combo box takes typed text, so the first such box receives
                ' the path.
                all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                all.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenFile_FindsTheTemplateByNameAndHandsBothOn()
        ' The trailing slash lets paths be built by concatenation and compared as plain strings
        ' with the text boxes.
        Dim folder As String = NewFolder() & "/"
        File.WriteAllText(folder & "hd1.xml", "<Invoice/>")
        File.WriteAllText(folder & "hd1.xslt", "")
        File.WriteAllText(folder & "hd2.xml", "<Invoice/>")
        ' other.xslt matches no xml name, so hd2.xml has no template.
        File.WriteAllText(folder & "other.xslt", "")
        Dim handed As String = Nothing
        Using dialog As New Evat_OpenFile
            dialog.delegOK = Sub(xml, xslt) handed = xml & "|" & xslt
            dialog.Show()
            Assert.False(dialog.PanelSelectXslt.Visible)

            PickFile(folder & "hd1.xml")
            dialog.btnSelectXML.PerformClick()
            ' The template is looked up as the xml's name with .xslt in the same folder; when it
            ' is found, the picker panel stays hidden.
            Assert.Equal(folder & "hd1.xslt", dialog.txtXsltFile.Text)
            Assert.False(dialog.PanelSelectXslt.Visible)

            PickFile(folder & "hd2.xml")
            dialog.btnSelectXML.PerformClick()
            Assert.Equal(folder & "hd2.xml", dialog.txtXMLFile.Text)
            Assert.Equal("", dialog.txtXsltFile.Text)
            ' With no matching template the xslt box is emptied and the picker panel appears.
            Assert.True(dialog.PanelSelectXslt.Visible)
            ' AnswerMessage answers the next message box and returns a function that gives its
            ' title and text joined by |.
            Dim warning = AnswerMessage()
            dialog.btnOK.PerformClick()
            Assert.Equal("Warning|Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", warning())

            ' Now both files are wrong, yet the data-file warning comes, so the xml is checked
            ' before the template, and neither refusal calls delegOK.
            dialog.txtXMLFile.Text = folder & "missing.xml"
            warning = AnswerMessage()
            dialog.btnOK.PerformClick()
            Assert.Equal("Warning|Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", warning())
            Assert.Null(handed)

            PickFile(folder & "hd1.xml")
            dialog.btnSelectXML.PerformClick()
            Assert.Equal(folder & "hd1.xslt", dialog.txtXsltFile.Text)
            ' Once both files exist, OK hands the xml and xslt paths to delegOK and hides the
            ' dialog.
            dialog.btnOK.PerformClick()
            Assert.Equal(folder & "hd1.xml|" & folder & "hd1.xslt", handed)
            Assert.False(dialog.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TokenSelect_ListsTheCertificatesOfATaxCodeAndKeepsTheChoice()
        ' With _CustomerTaxCode set, only certificates of that tax code are listed, one row for
        ' BuyerTax.
        Using dialog As New Evat_TokenSelect With {._CustomerTaxCode = BuyerTax}
            ' The choice is queued before ShowDialog, which blocks until the dialog closes.
            ChooseToken(SerialOf(BuyerTax))
            dialog.ShowDialog()
            Assert.Equal(1, dialog._tokenList.Rows.Count)
            Assert.Equal(BuyerTax, dialog._taxCode)
            Assert.Equal(SerialOf(BuyerTax), dialog._selectedToken("SerialNumber"))
            Assert.Equal(SerialOf(BuyerTax), Funtion.selectedTokenSerialNumber)
        End Using
        ' Without a customer tax code every certificate is listed, three here, and the chosen row
        ' decides _taxCode.
        Using dialog As New Evat_TokenSelect
            ChooseToken(SerialOf(ExpiredTax))
            dialog.ShowDialog()
            Assert.Equal(3, dialog._tokenList.Rows.Count)
            Assert.Equal(ExpiredTax, dialog._taxCode)
            Assert.Equal(SerialOf(ExpiredTax), Funtion.selectedTokenSerialNumber)
        End Using
        ' Closing hands back nothing, though the first row was selected on load.
        Using dialog As New Evat_TokenSelect With {._CustomerTaxCode = BuyerTax}
            WhenShown(Function(f) f Is dialog, Sub(f) dialog.Cmd_Close.PerformClick())
            dialog.ShowDialog()
            ' Closing empties both the tax code and the shared selected serial, so the serial from
            ' the earlier dialogs does not survive.
            Assert.Equal({"", ""}, {dialog._taxCode, Funtion.selectedTokenSerialNumber})
            Assert.Null(dialog._selectedToken)
        End Using
    End Sub
End Class
