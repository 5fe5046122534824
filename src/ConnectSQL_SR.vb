Imports System.Data.SqlClient

''' <summary>
''' SQL Server access for the EVAT and PVAT databases. A blank connection string means
''' Funtion.strCn_EVAT.
''' </summary>
Module ConnectSQL_SR
    Private Function OpenConnection(strCn As String) As SqlConnection
        Dim cn As New SqlConnection(If(String.IsNullOrWhiteSpace(strCn), Funtion.strCn_EVAT, strCn))
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Every result set of the batch, one table each. Any error is logged and gives Nothing.
    ''' </summary>
    Public Function getDataDs(sql As String, strCn As String, isLog As Boolean) As DataSet
        Try
            Using cn As SqlConnection = OpenConnection(strCn)
                Dim ds As New DataSet
                Using da As New SqlDataAdapter(New SqlCommand(sql, cn))
                    da.Fill(ds)
                End Using
                Return ds
            End Using
        Catch ex As Exception
            WriteLogs(False, "ConnectSQL_SR.getDataDs", sql & " - " & ex.Message, CreateLogFile(LogType.SQL), False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the batch; an error reaches the caller.
    ''' </summary>
    Public Sub setData(sql As String, strCn As String, isLog As Boolean)
        setDataEx(sql, "", "", "", isLog, isLog, "", Nothing, "", Nothing, "", Nothing, strCn)
    End Sub

    ''' <summary>
    ''' Runs the batch with up to three named parameters; a blank name means none. The three strings
    ''' and the two flags after the batch are not used.
    ''' </summary>
    Public Sub setDataEx(sql As String, reserved1 As String, reserved2 As String, reserved3 As String, isLog As Boolean, isTransaction As Boolean,
                         name1 As String, value1 As Object, name2 As String, value2 As Object, name3 As String, value3 As Object,
                         Optional strCn As String = "")
        Using cn As SqlConnection = OpenConnection(strCn)
            Using cmd As New SqlCommand(sql, cn)
                For Each p In {New KeyValuePair(Of String, Object)(name1, value1), New KeyValuePair(Of String, Object)(name2, value2), New KeyValuePair(Of String, Object)(name3, value3)}
                    If Not String.IsNullOrEmpty(p.Key) Then cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
