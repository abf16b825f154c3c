Namespace POSMySQL.POSControl

    Public Class CDBUtil
        'เปิด connection ตาม ConnectionString ใน Web.config
        Public Function EstablishConnection() As MySqlConnection
            ' The connection string comes from appSettings and the connection is returned already
            ' open; the caller owns it and must close it, as the search page does in Page_Unload.
            Dim cnn As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
            cnn.Open()
            Return cnn
        End Function

        'values ผูกกับ @p0, @p1, ... ตามลำดับ
        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            ' Returns the affected-row count, which callers here ignore.
            Return NewCommand(sql, cnn, values).ExecuteNonQuery()
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(NewCommand(sql, cnn, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            ' Names are built from the array index, so @p0 is always values(0) wherever it appears
            ' in the SQL; LoadDocumentDetail writes @p2 before @p0. AddWithValue infers each type
            ' from the .NET value.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function
    End Class

    Public Class FormatClass
        ''' <summary>
        ''' Used unchanged when numberformat has no row for the language.
        ''' </summary>
        Public MaterialQtyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction
        Public Sub FormatParam(ByRef format As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            Dim dt As DataTable = New CDBUtil().List("SELECT materialqtyformat FROM numberformat WHERE langid=@p0", cnn, langID)
            ' Only the first matching row is used.
            If dt.Rows.Count > 0 Then format.MaterialQtyFormat = CStr(dt.Rows(0)("materialqtyformat"))
        End Sub
    End Class

End Namespace
