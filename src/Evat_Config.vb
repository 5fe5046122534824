''' <summary>
''' Lets the user edit the stored "taxcode" setting. On load, the textbox shows the current value,
''' or an empty box when none is stored. On save, an empty or invalid trimmed entry leaves the form
''' open with no message. Otherwise the value is stored, handleChangeSetting(True) is called, and
''' the form closes.
''' </summary>
Public Class Evat_Config
    Public Delegate Sub ChangeSetting(ByVal runOK As Boolean)
    Public handleChangeSetting As ChangeSetting

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim taxcode As String = txtTaxcode.Text.Trim()
        If taxcode = "" Then
            Return
        Else
            If Not Util.IsValidTaxcode(taxcode) Then
                Return
            End If

            Util.Cfg_Set("taxcode", taxcode)
            handleChangeSetting(True)
        End If
        Me.Close()
    End Sub

    Private Sub Frm_Config_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim taxcode As String = Util.Cfg_Get("taxcode")
        If taxcode Is Nothing Then taxcode = ""
        txtTaxcode.Text = taxcode
    End Sub
End Class
