' Lists the signed-in user's exam papers in a paged grid. From the grid the user can open a paper
' for editing, export it as XML, or delete it. Page_Load first checks a permission flag on the
' user's row. After that, every handler re-runs the sjlist procedure with the user's id and
' rebinds the grid, because InitializeComponent builds a new, empty dataset on each request.
' Deletion runs the delpaper procedure on the same connection. Export results are reported through
' an "error" cookie and a redirect to the shared error page.
#Region "声明"

Imports bravania.common
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Web.UI.Control
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data.SqlClient
#End Region
Public Class PaperListPage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '注意: 以下过程是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '使用 Web 窗体设计器修改此过程。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        'CODEGEN: Web 窗体设计器要求该方法调用。
        '不要使用代码编辑器修改它
        Me.SqlDataAdapter1 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlCommand3 = New System.Data.SqlClient.SqlCommand
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand
        Me.DsPaper1 = New bravania.Web.dsPaper
        CType(Me.DsPaper1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlDataAdapter1
        '
        Me.SqlDataAdapter1.DeleteCommand = Me.SqlCommand3
        Me.SqlDataAdapter1.SelectCommand = Me.SqlSelectCommand1
        Me.SqlDataAdapter1.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "exam_paper", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("biaoti", "biaoti"), New System.Data.Common.DataColumnMapping("creat_time", "creat_time"), New System.Data.Common.DataColumnMapping("id", "id"), New System.Data.Common.DataColumnMapping("fz", "fz")})})
        '
        'SqlCommand3
        '
        Me.SqlCommand3.CommandText = "dbo.[delpaper]"
        Me.SqlCommand3.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand3.Connection = Me.SqlConnection1
        Me.SqlCommand3.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand3.Parameters.Add(New System.Data.SqlClient.SqlParameter("@papername", System.Data.SqlDbType.BigInt))
        Me.SqlCommand3.Parameters.Add(New System.Data.SqlClient.SqlParameter("@author", System.Data.SqlDbType.NVarChar, 50))
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "dbo.[sjlist]"
        Me.SqlSelectCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlSelectCommand1.Connection = Me.SqlConnection1
        Me.SqlSelectCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlSelectCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 20))
        '
        'DsPaper1
        '
        Me.DsPaper1.DataSetName = "dsPaper"
        Me.DsPaper1.Locale = New System.Globalization.CultureInfo("zh-CN")
        Me.DsPaper1.Namespace = "http://www.tempuri.org/dsPaper.xsd"
        CType(Me.DsPaper1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
#End Region
    Protected LocRM As System.Resources.ResourceManager


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' InitializeComponent leaves the connection string empty, so it is set here on every
        ' request, before any Fill or delete runs.
        Me.SqlConnection1.ConnectionString = Application.Item("cntstr")
        '在此处放置使用代码以初始化页
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(PaperListPage).Assembly)
        Dim auth As Boolean
        Try
            ' Access needs the first character of the "zjgl" column to be "T". If the user data is
            ' absent, the NullReferenceException sends the visitor to logon.
            auth = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch onullex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If auth = True Then
            If Not IsPostBack Then
                ' The procedure gets the user's id, so the grid holds only that user's papers.
                Me.SqlDataAdapter1.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
                Me.SqlDataAdapter1.Fill(Me.DsPaper1)

                Me.DataGrid1.DataBind()
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If


    End Sub


    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' The range test checks the index from before the change. The pager's new index is then
        ' applied, and the full result set is fetched again so the grid can slice out that page.
        If Me.DataGrid1.CurrentPageIndex >= 0 And Me.DataGrid1.CurrentPageIndex < Me.DataGrid1.PageCount Then
            Me.DataGrid1.CurrentPageIndex = e.NewPageIndex
            Me.SqlDataAdapter1.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
            Me.SqlDataAdapter1.Fill(Me.DsPaper1)
            Me.DataGrid1.DataBind()
        End If
    End Sub


    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
        Dim GridRow As String
        Dim command As String = e.CommandName

        Select Case command
            Case "Select"
                ' DataKeys is indexed by the row's position on the current page. The key reaches
                ' editpaper.htm through the "paperid" cookie.
                GridRow = Me.DataGrid1.DataKeys.Item(e.Item.ItemIndex).ToString
                Response.Cookies("paperid").Value = GridRow
                Response.Redirect("editpaper.htm", True)

            Case "xml"
                Dim cookie As HttpCookie = New HttpCookie("error")
                Dim wrfile As bravania.Web.vb.writefile = New bravania.Web.vb.writefile
                ' The export gets the site root one level above this folder, the paper key, the
                ' user id, an empty string and the connection. A False result is shown as the
                ' "ioerror" message.
                If wrfile.exampaperxml(Server.MapPath(".."), Me.DataGrid1.DataKeys.Item(e.Item.ItemIndex).ToString, Customer.Tables("Users").Rows(0).Item("id").ToString, "", Me.SqlConnection1) = False Then
                    cookie.Value = LocRM.GetString("ioerror")
                    Response.Cookies.Add(cookie)
                    Response.Redirect("../error.aspx", True)
                End If
                ' On success, the "czcg" message is shown on the same error page.
                Response.Cookies("error").Value = LocRM.GetString("czcg")
                Response.Redirect("../error.aspx", True)
        End Select

    End Sub

    Private Sub DataGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.DeleteCommand
        Dim paperbs As String
        paperbs = Me.DataGrid1.DataKeys.Item(e.Item.ItemIndex).ToString
        ' The delete command is run directly, not through the adapter's Update. That is why the
        ' connection is opened here when closed and closed again right after.
        Me.SqlDataAdapter1.DeleteCommand.Parameters("@papername").Value = paperbs
        Me.SqlDataAdapter1.DeleteCommand.Parameters("@author").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
        If Me.SqlConnection1.State = ConnectionState.Closed Then
            Me.SqlConnection1.Open()
        End If

        Me.SqlDataAdapter1.DeleteCommand.ExecuteNonQuery()
        Me.SqlConnection1.Close()
        ' The list is fetched again so the deleted paper drops out of the grid.
        Me.SqlDataAdapter1.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
        Me.SqlDataAdapter1.Fill(Me.DsPaper1)
        Me.DataGrid1.DataBind()
    End Sub


End Class
