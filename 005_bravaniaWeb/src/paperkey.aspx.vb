Public Class paperkey
    Inherits PageBase
    Protected WithEvents Xml1 As System.Web.UI.WebControls.Xml
    Protected LocRM As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Session("pass") Is Nothing Then Response.Redirect("jiaoshi.aspx", True) : Exit Sub
        If Session("pass").ToString().Chars(4) = "T" Then
            Response.ContentType = "text/xml"

            Dim paperid As Long
            paperid = Request.Cookies("paperid").Value
            If paperid = 0 Then Exit Sub
            Dim author As String = Customer.Tables("Users").Rows(0)("id").ToString
            Dim sqlcnt As New System.Data.SqlClient.SqlConnection()
            sqlcnt.ConnectionString = Application("cntstr")
            Dim cmd As New System.Data.SqlClient.SqlCommand
            cmd.Connection = sqlcnt
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "dbo.[paperkey]"


            cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
            cmd.Parameters.Add("@author", SqlDbType.NVarChar, 20)
            cmd.Parameters.Item("@sjid").Value = paperid
            cmd.Parameters.Item("@author").Value = author
            sqlcnt.Open()
            Dim result As System.Data.SqlClient.SqlDataReader = _
                cmd.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim resxml As String
            If result.Read() Then resxml = result.GetSqlString(0).Value
            result.Close()
            sqlcnt.Close()
            result = Nothing
            sqlcnt = Nothing

            Xml1.DocumentContent = resxml
        End If
    End Sub

End Class
