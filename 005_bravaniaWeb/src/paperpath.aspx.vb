Imports System.Web
Imports bravania.Common.Xml

Public Class paperpath
    Inherits PageBase

    Protected LocRM As System.Resources.ResourceManager
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        '
        'SqlCommand1
        '
        Me.SqlCommand1.Connection = Me.SqlConnection1

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的行！
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '输入用户代码以对页进行初始化

        Dim exampath As String
        Dim ei As String = Request.QueryString("ei")

        LocRM = New System.Resources.ResourceManager("strings", GetType(paperpath).Assembly)

        SqlConnection1.ConnectionString = Application("cntstr")
        Dim blcjks As Boolean
        Try
            ' Reads the first character of the cjks value as text, so a Boolean True ("True")
            ' passes. A missing Customer throws NullReferenceException and redirects to logon.
            blcjks = Customer.Tables("Users").Rows(0).Item("cjks").ToString.Chars(0) = "T"
        Catch onx As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If Not blcjks Then
            Response.Redirect("../Default.aspx", True)
            Exit Sub
        End If

        Dim examId As String

        examId = Request.QueryString("ei")
        ' Clearing first leaves @examid as the only parameter on the command.
        SqlCommand1.Parameters.Clear()
        SqlCommand1.CommandText = "dbo.readpaperpath"
        SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure

        Dim rtudmParam As System.Data.SqlClient.SqlParameter = _
        SqlCommand1.Parameters.Add( _
        "@examid", _
        System.Data.SqlDbType.NVarChar, _
        50)
        rtudmParam.Direction = System.Data.ParameterDirection.Input
        rtudmParam.Value = examId

        SqlConnection1.Open()

        Dim datd As System.Data.SqlClient.SqlDataReader = _
            SqlCommand1.ExecuteReader()

        ' Only the first column of the first row is used. With no row, exampath stays Nothing,
        ' which VB treats as equal to "" in the test below.
        If datd.Read Then
            Try
                exampath = datd.GetSqlString(0).Value
            Catch exn As System.Data.SqlTypes.SqlNullValueException
                ' A database NULL path is handled like no path.
                exampath = ""
            End Try
        End If

        SqlConnection1.Close()


        If exampath = "" Then
            ' The error text reaches error.aspx through the "error" cookie.
            Response.Cookies("error").Value = LocRM.GetString("wqck")
            Response.Redirect("../error.aspx")
        Else
            Response.ContentType = "text/xml"
            Dim myhu As New HttpUtility
            ' UrlEncode turns each backslash into %5c, and replacing that with "/" makes a stored
            ' path such as "a\b" into "../exercise/a/b.xml?ud=42". Non-ASCII characters stay UTF-8
            ' percent-encoded, and ud carries the current customer's id.
            Response.Redirect("../exercise/" & _
                HttpUtility.UrlEncode(exampath, _
                                    System.Text.Encoding.UTF8).Replace("%5c", "/") & _
                ".xml" & _
                "?ud=" & _
                Customer.Tables("Users").Rows(0).Item("id").ToString)

            Response.End()
        End If

    End Sub

End Class
