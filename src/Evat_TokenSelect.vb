' Lists signing certificates in a grid and records the one the user picks for other code to read.
' The list comes from the certificates matching _CustomerTaxCode, or from SignTokenEx.LoadToken
' when no customer tax code is set. Entering a row or double-clicking it calls selectedTokenRow.
' That method finds the row by serial number and fills _selectedToken, _taxCode and
' Funtion.selectedTokenSerialNumber. The caller sets _CustomerTaxCode before showing the form and
' reads those results after it closes. Option Strict Off allows the grid cell Value, an Object, to
' be assigned to a String without a cast.
Option Strict Off
Imports System.Security.Cryptography.X509Certificates

Public Class Evat_TokenSelect
    ''' <summary>
    ''' Rows here must carry the SubjectToken, SerialNumber, NotAfterDateToken, NotBeforeDateToken,
    ''' SubjectName, TokenFile and TokenRawData columns, because the load and selection code use
    ''' them by name.
    ''' </summary>
    Public _tokenList As DataTable
    Public _taxCode As String = ""
    Public _selectedToken As DataRow = Nothing
    Public _CustomerTaxCode As String = ""
    Public _requiredValidDate As Boolean = False
    Private _isDoubleClick As Boolean = False
    Private _notAfterDate As DateTime = DateTime.Now
    Private Sub Cmd_Close_Click(sender As Object, e As EventArgs) Handles Cmd_Close.Click
        ' Closing without choosing hands back no certificate, even the row selected on load.
        _selectedToken = Nothing
        _taxCode = ""
        Funtion.selectedTokenSerialNumber = ""
        Close()
    End Sub


    Private Sub Evat_TokenSelect_Load(sender As Object, e As EventArgs) Handles Me.Load


        Dim signToken As New SignTokenEx
        If Not String.IsNullOrEmpty(_CustomerTaxCode) Then

            ' Builds a table with the same column layout LoadToken's table needs, so the grid
            ' setup below works for either source; TokenFile and TokenRawData stay empty here.
            Dim certificates As X509Certificate2Collection = signToken.GetAllTokenOfMerchant(_CustomerTaxCode)
            Dim tokenTable As New DataTable
            tokenTable.Columns.Add("SubjectToken", GetType(String))
            tokenTable.Columns.Add("NotAfterDateToken", GetType(String))
            tokenTable.Columns.Add("NotBeforeDateToken", GetType(String))
            tokenTable.Columns.Add("SerialNumber", GetType(String))
            tokenTable.Columns.Add("SubjectName", GetType(String))
            tokenTable.Columns.Add("TokenFile", GetType(String))
            tokenTable.Columns.Add("TokenRawData", GetType(String))
            If certificates IsNot Nothing Then   'CÓ CKS
                For Each x As X509Certificate2 In certificates
                    ' Validity dates are stored as "dd/MM/yyyy HH:mm:ss" text, so the grid sorts
                    ' and shows them as strings, not as dates.
                    tokenTable.Rows.Add(x.Subject, x.NotAfter.ToString("dd/MM/yyyy HH:mm:ss"), x.NotBefore.ToString("dd/MM/yyyy HH:mm:ss"), x.SerialNumber, x.SubjectName, "", "")
                Next
                _tokenList = tokenTable

            Else
                MessageBox.Show("CHƯA CÓ CKS NÀO ĐƯỢC CÀI ĐẶT", "CHÚ Ý")
                End

            End If
        Else
            ' With no customer tax code, _tokenList is whatever LoadToken returns, which may be
            ' Nothing.
            _tokenList = signToken.LoadToken()
        End If

        ' An empty or missing list shows the warning, and End then stops the whole application,
        ' not just this form.
        If _tokenList IsNot Nothing AndAlso _tokenList.Rows.Count > 0 Then

            DataGridViewInfo.DataSource = _tokenList
            DataGridViewInfo.Columns("SerialNumber").HeaderText = "SỐ SERI"
            DataGridViewInfo.Columns("SerialNumber").DisplayIndex = 0
            DataGridViewInfo.Columns("SerialNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            DataGridViewInfo.Columns("NotAfterDateToken").HeaderText = "NGÀY HẾT HẠN"
            DataGridViewInfo.Columns("NotAfterDateToken").Width = 120
            DataGridViewInfo.Columns("NotAfterDateToken").DisplayIndex = 1
            DataGridViewInfo.Columns("NotBeforeDateToken").HeaderText = "ÁP DỤNG TỪ"
            DataGridViewInfo.Columns("NotBeforeDateToken").Width = 120
            DataGridViewInfo.Columns("NotBeforeDateToken").DisplayIndex = 2


            ' Only the serial number and the two dates are visible; the other columns stay in the
            ' table for selection.
            DataGridViewInfo.Columns("SubjectName").Visible = False
            DataGridViewInfo.Columns("TokenFile").Visible = False
            DataGridViewInfo.Columns("TokenRawData").Visible = False
            DataGridViewInfo.Columns("SubjectToken").Visible = False
        Else
            MessageBox.Show("CHƯA CÓ CKS NÀO ĐƯỢC CÀI ĐẶT", "CHÚ Ý")
                End
        End If


    End Sub





    Private Sub DataGridViewInfo_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewInfo.CellDoubleClick
        If e.RowIndex >= 0 Then
            _isDoubleClick = True
            selectedTokenRow(e.RowIndex)
            Close()
        End If

    End Sub

    ''' <summary>
    ''' Converts a grid row into the chosen certificate by matching its serial number against
    ''' _tokenList, rather than relying on the grid and table rows sharing an index.
    ''' </summary>
    Private Sub selectedTokenRow(gridViewRowIndex As Int16)
        If _tokenList Is Nothing OrElse _tokenList.Rows.Count = 0 Then
            MessageBox.Show("LỖI KHÔNG CHỌN ĐƯỢC THÔNG TIN CHỮ KÝ, VUI LÒNG LIÊN HỆ IT SUPPORT.", "THÔNG BÁO")
            Close()
        Else


            Try
                Dim selectedTokenSerialNumber As String = ""
                ' This also shows the serial number and subject in the text box, so the user sees
                ' which certificate is active.
                selectedTokenSerialNumber = DataGridViewInfo.Rows(gridViewRowIndex).Cells("SerialNumber").Value
                txt_TokenSubject.Text = selectedTokenSerialNumber & vbNewLine & "---------------" & vbNewLine & DataGridViewInfo.Rows(gridViewRowIndex).Cells("SubjectToken").Value

                For Each row As DataRow In _tokenList.Rows
                    If row("SerialNumber").ToString() = selectedTokenSerialNumber Then

                        'xu ly lay ma so thue
                        Dim arr_sub As String() = row("SubjectToken").ToString().Split(",")
                        _taxCode = ""
                        For Each s As String In arr_sub
                            ' Example: the part "UID=MST:0101234567" gives "0101234567". If no
                            ' part matches, _taxCode stays empty.
                            If s.Contains("=MST:") Then 'taxcodeinfo
                                _taxCode = s.Trim().Split(":")(1).Trim()
                            End If
                        Next
                        'ket thuc xu ly lay ma so thue


                        _selectedToken = row
                        Funtion.selectedTokenSerialNumber = selectedTokenSerialNumber
                        Exit For
                    End If
                    ' Clearing happens on each non-matching row before a match; because Exit For
                    ' stops at the first match, the end state is either that row or Nothing when
                    ' no serial number matches.
                    _selectedToken = Nothing
                    Funtion.selectedTokenSerialNumber = ""
                Next

            Catch ex As Exception
                ' Any failure, such as a missing cell, leaves _selectedToken as Nothing; the other
                ' result fields keep their previous values.
                MessageBox.Show("LỖI KHÔNG CHỌN ĐƯỢC THÔNG TIN CHỮ KÝ, VUI LÒNG LIÊN HỆ IT SUPPORT.", "THÔNG BÁO")
                _selectedToken = Nothing
            End Try
        End If
    End Sub

    Private Sub DataGridViewInfo_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewInfo.CellContentClick

    End Sub

    ''' <summary>
    ''' The warning appears only when rows exist but none is selected; otherwise the form closes and
    ''' keeps whatever selectedTokenRow last stored.
    ''' </summary>
    Private Sub Cmd_Active_Click(sender As Object, e As EventArgs) Handles Cmd_Active.Click
        If DataGridViewInfo.SelectedRows.Count = 0 AndAlso DataGridViewInfo.Rows.Count > 0 Then
            Util.ShowMessage(Util.MessageType.Warning, "Vui lòng chọn chữ ký số.", "")
            Exit Sub
        End If
        Close()
    End Sub

    ''' <summary>
    ''' A double-click has already run selectedTokenRow. The flag makes the next RowEnter skip one
    ''' call and then clears itself, so the next RowEnter after that selects normally again.
    ''' </summary>
    Private Sub DataGridViewInfo_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewInfo.RowEnter
        If _isDoubleClick Then
            _isDoubleClick = False
        Else
            If e.RowIndex >= 0 Then
                selectedTokenRow(e.RowIndex)
            End If
        End If

    End Sub
End Class
