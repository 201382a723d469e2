Public Class Units

    ' The organisation's name: that of the top unit, which updatadwmc renames.
    Public Function LoadUnitName() As String
        Dim cmd As SqlClient.SqlCommand = Db.Command("SELECT dwmc FROM dw WHERE id = 1")
        cmd.Connection.Open()
        Try
            Return CStr(cmd.ExecuteScalar())
        Finally
            cmd.Connection.Close()
        End Try
    End Function

End Class
