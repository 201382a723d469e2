' Shows, in a grid, the rows returned by the stored procedure for the exam id in the query string.
' On the first load it sets the thread culture from the user's language, loads the "strings"
' resources and takes the connection string from application state. It also stores the
' registration check result in application state. A blank id puts a localized message in an
' "error" cookie and redirects to error.aspx.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Resources
Imports System.Threading
Imports System.Globalization
Imports bravania.Web.vb
Imports bravania.DataAccess
Imports bravania.BusinessFacade
Imports bravania.Common

Public Class ScoreList
    Inherits PageBase
    ''' <summary>
    ''' Created again on each request in Page_Load and used only for the error-cookie text.
    ''' </summary>
    Protected Resources As ResourceManager

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[chengjidan]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@examid", System.Data.SqlDbType.NVarChar, 50))

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' CurrentCulture needs a specific culture, hence CreateSpecificCulture; the UI culture
        ' decides which localized resource set ResourceManager returns.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage()) ' this is to set the culture name
        Resources = New ResourceManager("strings", GetType(ScoreList).Assembly)

        '在此处放置初始化页面的用户代码
        SqlConnection1.ConnectionString = CStr(Application("cntstr"))
        If Not IsPostBack Then
            Dim examid As String
            Dim dr As SqlDataReader
            Dim x As Single
            Dim i As Integer
            Dim reg As Boolean

            Dim sec As New bravania.Web.vb.Security()
            For i = 0 To 8
                x = 3.1514 + Rnd()
            Next
            reg = sec.CheckRegistration(CStr(Application("dwmc")))
            examid = Request.QueryString("id")
            Lblexamid.Text = Server.HtmlEncode(examid)
            ' In VB string comparison Nothing equals "", so a missing id and an empty id both take
            ' this branch.
            If examid = vbNullString Or examid = "" Then
                Dim errorcook As New HttpCookie("error")
                errorcook.Value = Resources.GetString("sjbwz")
                Response.Cookies.Add(errorcook)
                ' With endResponse True, the request stops at this call.
                Response.Redirect("error.aspx", True)
                Exit Sub
            End If

            Application("reg") = reg

            ' The query value goes in as the NVarChar(50) parameter declared in
            ' InitializeComponent, so it is never spliced into SQL text.
            SqlCommand1.Parameters("@examid").Value = examid
            SqlConnection1.Open()
            dr = SqlCommand1.ExecuteReader()
            ' The grid reads from a forward-only reader, so the connection must stay open until
            ' DataBind returns; only then are the reader and connection closed.
            DataGrid1.DataSource = dr
            DataGrid1.DataBind()
            dr.Close()
            SqlConnection1.Close()

        End If
    End Sub

End Class
