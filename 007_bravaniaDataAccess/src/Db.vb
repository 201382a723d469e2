Imports System.Data.SqlClient

' The commands of the data access classes, on the connection string of bravaniaConfiguration.
Friend Module Db

    Friend Function Command(ByVal sql As String, ByVal ParamArray parameters() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, New SqlConnection(bravania.Common.bravaniaConfiguration.ConnectionString))
        Dim i As Integer
        For i = 0 To parameters.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Fill opens the closed connection itself and closes it again. The table name picks or creates
    ''' the DataSet table that receives the rows.
    ''' </summary>
    Friend Sub Fill(ByVal data As DataSet, ByVal table As String, ByVal sql As String, ByVal ParamArray parameters() As Object)
        Dim adapter As New SqlDataAdapter(Command(sql, parameters))
        adapter.Fill(data, table)
    End Sub

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery. Finally closes the connection even when
    ''' the statement throws, and the exception still reaches the caller.
    ''' </summary>
    Friend Function Execute(ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
        Dim cmd As SqlCommand = Command(sql, parameters)
        cmd.Connection.Open()
        Try
            Return cmd.ExecuteNonQuery()
        Finally
            cmd.Connection.Close()
        End Try
    End Function

    ' Runs the statement once for every row of the table, with the row's columns as its parameters.
    Friend Function ExecuteRows(ByVal table As DataTable, ByVal sql As String) As Boolean
        ' One connection serves every row. An empty table runs no statement and returns True.
        Dim cnt As New SqlConnection(bravania.Common.bravaniaConfiguration.ConnectionString)
        cnt.Open()
        Try
            Dim row As DataRow
            For Each row In table.Rows
                Dim cmd As New SqlCommand(sql, cnt)
                Dim column As DataColumn
                For Each column In table.Columns
                    ' AddWithValue takes its SQL type from the row's value. A DBNull value is sent
                    ' as NULL.
                    cmd.Parameters.AddWithValue("@" & column.ColumnName, row(column))
                Next
                cmd.ExecuteNonQuery()
            Next
            Return True
        Catch ex As SqlException
            ' Only a SqlException becomes False, and other exceptions propagate. There is no
            ' transaction, so rows written before the failing one stay written.
            Return False
        Finally
            cnt.Close()
        End Try
    End Function

End Module
