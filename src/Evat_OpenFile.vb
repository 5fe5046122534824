''' <summary>
''' A dialog for choosing an invoice XML data file and its XSLT template, then handing both paths to
''' the caller. Picking the XML searches that file's folder for a matching .xslt. The template
''' picker panel is shown only when no match is found. OK checks that both files exist, passes the
''' paths to delegOK and closes the form, so the caller must set delegOK before OK is pressed.
''' </summary>
Public Class Evat_OpenFile
    Public delegOK As TriggerOKClick

    Private Sub FrmOpenFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PanelSelectXslt.Visible = False
        Try
            ' Failing to load the icon is ignored, so the form keeps its default icon.
            Me.Icon = New Icon(IO.Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnSelectXML_Click(sender As Object, e As EventArgs) Handles btnSelectXML.Click
        Dim op = New OpenFileDialog
        op.Title = "CHỌN FILE DỮ LIỆU HÓA ĐƠN (.XML)"
        op.Filter = "XML File(*.XML)|*.xml"
        If op.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtXMLFile.Text = op.FileName
            Dim xmlfile As String = op.SafeFileName
            ' Cuts the file name out of the full path to get its folder, e.g. "C:\inv\a.xml" minus
            ' "a.xml" gives "C:\inv\".
            Dim path As String = op.FileName.Replace(xmlfile, "")
            Dim arr = System.IO.Directory.GetFiles(path)
            ' Clearing first keeps a template found for an earlier pick from carrying over.
            txtXsltFile.Text = ""
            For Each file In arr
                ' Any .xslt file whose path contains the data file's name minus its extension counts as
                ' its template, so "a.xml" matches both "a.xslt" and "a_v2.xslt". When several
                ' match, the last one listed wins.
                If file.Contains(IO.Path.GetFileNameWithoutExtension(xmlfile)) And IO.Path.GetExtension(file).ToUpper = ".XSLT" Then
                    txtXsltFile.Text = file
                End If
            Next
            If txtXsltFile.Text.Trim = "" OrElse IO.File.Exists(txtXsltFile.Text) = False Then
                PanelSelectXslt.Visible = True
            End If
        Else
            ' Cancelling the picker hides the template panel even if an earlier pick had shown it.
            PanelSelectXslt.Visible = False
        End If
        op = Nothing
    End Sub

    Private Sub btnSelectTemplate_Click(sender As Object, e As EventArgs) Handles btnSelectTemplate.Click
        Dim op = New OpenFileDialog
        op.Title = "CHỌN FILE MẪU HÓA ĐƠN (.XSLT)"
        op.Filter = "xslt file(*.xslt)|*.xslt"
        If op.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtXsltFile.Text = op.FileName
        End If
        op = Nothing
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim xmlFile As String = txtXMLFile.Text.Trim()
        Dim xsltFile = txtXsltFile.Text.Trim
        ' Each failed check shows a warning and returns, leaving the dialog open so the user can
        ' correct the choice.
        If String.IsNullOrWhiteSpace(xmlFile) OrElse Not IO.File.Exists(xmlFile) Then Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", "") : Exit Sub
        If String.IsNullOrWhiteSpace(xsltFile) OrElse Not IO.File.Exists(xsltFile) Then Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", "") : Exit Sub
        ' The caller gets the trimmed paths before the form closes.
        delegOK.Invoke(xmlFile, xsltFile)
        Me.Close()
    End Sub

    Public Delegate Sub TriggerOKClick(fileXMLPath As String, fileXsltPath As String)
End Class
