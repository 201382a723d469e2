' Shows the signed-in user's exams in a paged grid whose start and end times can be edited.
' Page_Load checks the "ksgl" permission. Every handler re-runs the zzexam procedure with the
' user's id and rebinds, because the dataset is created empty on each request. Edit and cancel
' only set EditItemIndex before rebinding, which decides which row shows text boxes. Update parses
' the two boxes, requires the end to be after the start, and passes the change to
' examrule.updateexam. Parse or order failures go to the error page through an "error" cookie.
#Region "声明"


Imports bravania.common
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data.SqlClient
#End Region
Public Class ExamEditPage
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
        Me.SqlSelectCommand2.CommandText = "dbo.[zzexam]"
        Me.SqlSelectCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlSelectCommand2.Connection = Me.SqlContenet
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 50))
        '
        'DsExam1
        '
        Me.DsExam1.DataSetName = "dsExam"
        Me.DsExam1.Locale = New System.Globalization.CultureInfo("zh-CN")
        Me.DsExam1.Namespace = "http://www.tempuri.org/dsExam.xsd"
        CType(Me.DsExam1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    '注意: 以下过程是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '使用 Web 窗体设计器修改此过程。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(ExamPaperListPage).Assembly)

        ' The connection string comes from application state and must be set before the first
        ' Fill.
        Me.SqlContenet.ConnectionString = Application.Item("cntstr")
        '在此处放置使用代码以初始化页
        Dim auth As Boolean
        Try
            ' The column value is assigned straight to a Boolean, so it must convert to one.
            ' Missing user data raises NullReferenceException and leads to logon.
            auth = Customer.Tables("Users").Rows(0).Item("ksgl")
        Catch onullex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If auth = True Then
            If Not IsPostBack Then
                Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
                Me.SqlDataAdapter2.Fill(Me.DsExam1)
                Me.DataGrid2.DataBind()
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If


    End Sub

    Private Sub DataGrid2_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid2.PageIndexChanged
        If DataGrid2.CurrentPageIndex >= 0 And DataGrid2.CurrentPageIndex < DataGrid2.PageCount Then
            ' The check uses the old index; the new index from the pager is applied, and the data
            ' is reloaded for the rebind.
            DataGrid2.CurrentPageIndex = e.NewPageIndex
            Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
            Me.SqlDataAdapter2.Fill(Me.DsExam1)
            Me.DataGrid2.DataBind()
        End If
    End Sub

    Private Sub DataGrid2_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.EditCommand
        ' ItemIndex counts rows on the current page only, matching how EditItemIndex is read.
        Me.DataGrid2.EditItemIndex = e.Item.ItemIndex
        Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
        Me.SqlDataAdapter2.Fill(Me.DsExam1)

        Me.DataGrid2.DataBind()
    End Sub

    Private Sub DataGrid2_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.CancelCommand
        ' -1 means no row is in edit mode, so the grid renders read-only again.
        Me.DataGrid2.EditItemIndex = -1
        Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
        Me.SqlDataAdapter2.Fill(Me.DsExam1)

        Me.DataGrid2.DataBind()

    End Sub

    Private Sub DataGrid2_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.UpdateCommand
        ' Edit mode is cleared first so the final rebind shows plain rows.
        Me.DataGrid2.EditItemIndex = -1
        Dim paperbs As String, DateBegin, DateEnd As Date
        Dim FormatBegin, FormatEnd As TextBox
        paperbs = Me.DataGrid2.DataKeys.Item(e.Item.ItemIndex).ToString
        ' In edit mode, cells 1 and 2 hold the start and end text boxes as their first controls.
        FormatBegin = e.Item.Cells(1).Controls(0)
        FormatEnd = e.Item.Cells(2).Controls(0)
        Try
            ' Parsing follows the thread culture set in Page_Load. Text that is not a date throws
            ' InvalidCastException and is reported as "srrq".
            DateBegin = CType(FormatBegin.Text, DateTime)
            DateEnd = CType(FormatEnd.Text, DateTime)
        Catch ex As InvalidCastException
            Response.Cookies("error").Value = LocRM.GetString("srrq")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End Try

        ' The test is strict, so identical start and end values are rejected with "jsrq".
        If DateEnd > DateBegin Then

            Dim rule As New bravania.Web.vb.examrule
            rule.updateexam(Me.SqlContenet, Customer.Tables("Users").Rows(0).Item("id").ToString, paperbs, DateBegin, DateEnd)
        Else
            Response.Cookies("error").Value = LocRM.GetString("jsrq")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        ' Reloading after the update makes the grid show the stored times.
        Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
        Me.SqlDataAdapter2.Fill(Me.DsExam1)
        Me.DataGrid2.DataBind()

    End Sub

End Class
