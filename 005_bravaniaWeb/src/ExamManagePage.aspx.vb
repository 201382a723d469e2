Imports bravania.DataAccess

Public Class ExamManagePage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection
        Me.SqlDataAdapter2 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand
        Me.DsExam1 = New bravania.Web.dsExam
        CType(Me.DsExam1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlDataAdapter2
        '
        Me.SqlDataAdapter2.SelectCommand = Me.SqlSelectCommand2
        Me.SqlDataAdapter2.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "dbo.allexam", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("dh", "dh"), New System.Data.Common.DataColumnMapping("kksj", "kksj"), New System.Data.Common.DataColumnMapping("sc", "sc"), New System.Data.Common.DataColumnMapping("jc", "jc")})})
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "dbo.[allexam]"
        Me.SqlSelectCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlSelectCommand2.Connection = Me.SqlContenet
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.VarChar, 50))
        '
        'DsExam1
        '
        Me.DsExam1.DataSetName = "dsExam"
        Me.DsExam1.Locale = New System.Globalization.CultureInfo("zh-CN")
        Me.DsExam1.Namespace = "http://www.tempuri.org/dsExam.xsd"
        CType(Me.DsExam1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' The table mapping sends the procedure's first result set into the dbo.allexam table of
    ''' DsExam1, so Fill loads the dh, kksj, sc and jc columns there.
    ''' </summary>
    Protected WithEvents SqlDataAdapter2 As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DsExam1 As bravania.Web.dsExam

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

        LocRM = New System.Resources.ResourceManager("strings", GetType(ExamPaperListPage).Assembly)

        ' InitializeComponent leaves the connection string unset, and it must be in place before
        ' any Fill. Fill opens and closes the connection by itself.
        SqlContenet.ConnectionString = Application("cntstr")
        Dim frigh As Boolean
        Try
            ' The stored value is converted to Boolean implicitly. A missing Customer throws
            ' NullReferenceException, which redirects to logon.aspx.
            frigh = Customer.Tables("Users").Rows(0)("ksgl")
        Catch nrq As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If frigh = True Then
            ' Only the first request fills the grid here. On a postback, the grid handler below
            ' refills it.
            If Not IsPostBack Then
                SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString()
                SqlDataAdapter2.Fill(DsExam1)
                DataGrid2.DataBind()
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    Private Sub DataGrid2_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid2.PageIndexChanged

        ' The check uses the current page index, and e.NewPageIndex is assigned only after the
        ' check passes.
        If DataGrid2.CurrentPageIndex >= 0 And DataGrid2.CurrentPageIndex < DataGrid2.PageCount Then
            DataGrid2.CurrentPageIndex = e.NewPageIndex
            SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString()
            SqlDataAdapter2.Fill(DsExam1)
            DataGrid2.DataBind()
        End If
    End Sub

    Private Sub DataGrid2_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.EditCommand
        ' Setting EditItemIndex before the rebind makes that row render with text boxes in its
        ' editable columns.
        DataGrid2.EditItemIndex = e.Item.ItemIndex
        SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString()
        SqlDataAdapter2.Fill(DsExam1)
        DataGrid2.DataBind()
    End Sub

    Private Sub DataGrid2_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.CancelCommand
        ' -1 puts every row back into read-only display.
        DataGrid2.EditItemIndex = -1
        SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString()
        SqlDataAdapter2.Fill(DsExam1)
        DataGrid2.DataBind()

    End Sub

    Private Sub DataGrid2_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.UpdateCommand
        DataGrid2.EditItemIndex = -1
        Dim examid As String = DataGrid2.DataKeys(e.Item.ItemIndex).ToString()
        ' In edit mode, cells 1 and 2 each hold a TextBox as their first control; cell 1 becomes
        ' enddate and cell 2 becomes begindate.
        Dim d1 As System.Web.UI.WebControls.TextBox = CType(e.Item.Cells(1).Controls(0), System.Web.UI.WebControls.TextBox)
        Dim d2 As System.Web.UI.WebControls.TextBox = CType(e.Item.Cells(2).Controls(0), System.Web.UI.WebControls.TextBox)
        Dim enddate As Date
        Dim begindate As Date
        Try
            ' CType parses the text with the culture set in Page_Load, so the accepted date format
            ' follows the user's language. Text that can't be parsed writes the srrq message to
            ' the error cookie and redirects to ../error.aspx.
            enddate = CType(d1.Text, Date)
            begindate = CType(d2.Text, Date)
        Catch exp As InvalidCastException
            Response.Cookies("error").Value = LocRM.GetString("srrq")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End Try
        '检查日期是否可用
        If begindate > enddate Then
            Dim er As New bravania.Web.vb.examrule
            er.updateexam(SqlContenet, Customer.Tables("Users").Rows(0)("id").ToString(), examid, enddate, begindate)
        Else
            Response.Cookies("error").Value = LocRM.GetString("jsrq")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString()
        SqlDataAdapter2.Fill(DsExam1)
        DataGrid2.DataBind()
    End Sub

    Private Sub DataGrid2_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.DeleteCommand
        Dim uid As String
        uid = Customer.Tables("Users").Rows(0)("id").ToString()
        Dim examid As String = DataGrid2.DataKeys(e.Item.ItemIndex).ToString()

        Dim er As New bravania.Web.vb.examrule
        ' delexam receives the paper_path setting, the connection, the user id, the row key and
        ' the physical path of the parent folder. The grid is then refilled for the same user.
        er.delexam(Application("paper_path").ToString(), SqlContenet, uid, examid, Server.MapPath(".."))
        SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = uid
        SqlDataAdapter2.Fill(DsExam1)
        DataGrid2.DataBind()
    End Sub
End Class
