Imports bravania.Common.Data

Public Class UsersSystem

    ' The user's data when the id and the password match, Nothing otherwise. Passwords are kept as
    ' their MD5 hash, as ChangePasswordPage and newuser store them.
    Public Function GetUserByUid(ByVal uid As String, ByVal pwd As String) As UserData
        Dim data As New UserData
        Dim cmd As New SqlClient.SqlCommand("SELECT id, email, password, name, sj AS PhoneNumber, dwid, tkgl, ksgl, kcgl, cjks, zjgl FROM [user] WHERE id = @uid AND password = @pwd", New SqlClient.SqlConnection(bravania.Common.bravaniaConfiguration.ConnectionString))
        cmd.Parameters.AddWithValue("@uid", uid)
        cmd.Parameters.AddWithValue("@pwd", bravania.Common.Security.EncryptPassword(pwd, "md5"))
        Dim adapter As New SqlClient.SqlDataAdapter(cmd)
        adapter.Fill(data, UserData.USERS_TABLE)
        If data.Tables(UserData.USERS_TABLE).Rows.Count = 0 Then Return Nothing
        Return data
    End Function

End Class
