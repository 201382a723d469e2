Option Strict On
Option Explicit On 

Imports bravania.DataAccess
Imports bravania.SystemFramework
Imports bravania.Common.Data
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Resources.ResourceManager
Imports System.Reflection
Imports System.Globalization
Imports System.Globalization.CultureInfo
Imports System.Threading
Imports System.Threading.Thread


''' <summary>
''' 考试记录.
''' </summary>
Public Class ExamPaperPage
	Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.SqlContenet = New System.Data.SqlClient.SqlConnection
		Me.SqlDataAdapter2 = New System.Data.SqlClient.SqlDataAdapter
		Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand
		Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
		Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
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
		Me.SqlSelectCommand2.CommandText = "dbo.[jsexam]"
		Me.SqlSelectCommand2.CommandType = System.Data.CommandType.StoredProcedure
		Me.SqlSelectCommand2.Connection = Me.SqlContenet
		Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 50))
		'
		'SqlCommand1
		'
		Me.SqlCommand1.CommandText = "dbo.[delexam]"
		Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
		Me.SqlCommand1.Connection = Me.SqlContenet
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@examid", System.Data.SqlDbType.NVarChar, 50))
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 20))
		'
		'SqlCommand2
		'
		Me.SqlCommand2.CommandText = "dbo.[exexam]"
		Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
		Me.SqlCommand2.Connection = Me.SqlContenet
		Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@examid", System.Data.SqlDbType.NVarChar, 50))
		Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 20))
		Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@cz", System.Data.SqlDbType.Bit, 1, System.Data.ParameterDirection.InputOutput, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		'
		'DsExam1
		'
		Me.DsExam1.DataSetName = "dsExam"
		Me.DsExam1.Locale = New System.Globalization.CultureInfo("zh-CN")
		Me.DsExam1.Namespace = "http://www.tempuri.org/dsExam.xsd"
		CType(Me.DsExam1, System.ComponentModel.ISupportInitialize).EndInit()

	End Sub
	Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
	Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
	Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand
	''' <summary>
	''' InitializeComponent creates DsExam1 fresh on every request, so each Fill starts from an
	''' empty dataset rather than adding to earlier rows.
	''' </summary>
	Protected WithEvents DsExam1 As bravania.Web.dsExam
	Protected WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
	Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
	Protected WithEvents SqlDataAdapter2 As System.Data.SqlClient.SqlDataAdapter

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求此方法调用
		'不要使用代码编辑器修改它
		InitializeComponent()
	End Sub

#End Region

	Protected _localResources As System.Resources.ResourceManager
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Thread.CurrentThread.CurrentCulture = CreateSpecificCulture(PageBase.UserLanguage())
		Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage())
		_localResources = New System.Resources.ResourceManager("strings", GetType(ExamPaperPage).Assembly)
		SqlContenet.ConnectionString = CStr(Application("cntstr"))
		Dim ok As Boolean
		Try
			ok = CType(Customer.Tables("Users").Rows(0).Item("ksgl"), Boolean)
		Catch nre As NullReferenceException
			Response.Redirect("logon.aspx")
		End Try
		If ok Then
			' Only the first GET queries the database. On later postbacks DataGrid2 rebuilds its
			' rows and DataKeys from view state.
			If Not IsPostBack Then
				' @zz receives the current user's id, so jsexam returns that user's exams.
				Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString()
				Me.SqlDataAdapter2.Fill(Me.DsExam1)
				Me.DataGrid2.DataBind()
			End If
		Else
			Response.Redirect("../Default.aspx")
		End If
	End Sub

	'分页函数
	Private Sub DataGrid2_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid2.PageIndexChanged

		' Fill runs before the new index is set, so DataBind shows the requested page of freshly
		' loaded rows.
		If DataGrid2.CurrentPageIndex >= 0 And DataGrid2.CurrentPageIndex < DataGrid2.PageCount Then
			Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString()
			Me.SqlDataAdapter2.Fill(Me.DsExam1)
			DataGrid2.CurrentPageIndex = e.NewPageIndex
			Me.DataGrid2.DataBind()
		End If
	End Sub
	Private Sub DataGrid2_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.ItemCommand
		If e.CommandName = "Select" Then
			' The DataKeys index is the row's position on the current page.
			Dim examid As String = DataGrid2.DataKeys(e.Item.ItemIndex).ToString()
			Dim sb As New StringBuilder(vb.PageBase.UrlBase)

			'检查试卷所有者
			Dim objexam As New Exams
			Dim uid As String
			Try
				' If the exam is not found or its zz value cannot be read, the exception is
				' swallowed and uid stays Nothing, so the owner comparison below fails.
				uid = CType(objexam.LoadExamById(examid).Tables("Exams").Rows(0).Item("zz"), String)
			Catch
			End Try
			objexam = Nothing


			'试卷所有者在考试前更新试卷内容
			Dim id As String
			Try
				id = Customer.Tables("Users").Rows(0).Item("id").ToString()
			Catch
			End Try

			' VB compares Nothing and "" as equal for strings, so this test passes for any
			' non-empty id.
			If id <> Nothing Or id <> "" Then
				If id = uid Then
					Dim cn As New SqlConnection
					cn.ConnectionString = CStr(Application("cntstr"))
					Dim xml As New vb.writefile
					' Only the owner triggers ExerciseXml. It receives the site root with a
					' trailing backslash and the user id, and a result of "error" puts the ioerror
					' message in an "error" cookie and redirects to the error page.
					Dim ret As String = xml.ExerciseXml(CStr(Application("paper_path")), examid, cn, Server.MapPath("..") & "\", id)
					If ret = "error" Then
						Dim Cookie As New System.Web.HttpCookie("error")
						Cookie.Value = _localResources.GetString("ioerror")
						Response.Cookies.Add(Cookie)
						Response.Redirect("../error.aspx")
					End If
				End If
			End If

			With sb
				.Append("/ckcj.aspx?id=")
				.Append(Server.UrlEncode(examid))
			End With
			' The exam id is URL-encoded, and passing True ends the request after the redirect.
			Response.Redirect(sb.ToString, True)
		End If

	End Sub

	Private Sub DataGrid2_DeleteCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.DeleteCommand
		Dim examid As String = DataGrid2.DataKeys(e.Item.ItemIndex).ToString()
		Dim uid As String = Customer.Tables("Users").Rows(0).Item("id").ToString()
		Dim examrule As New vb.examrule()
		' delexam receives the site root without a trailing backslash, unlike ExerciseXml above.
		' The list is then filled again for the same user and rebound so the grid shows the list
		' as it stands after delexam.
		examrule.delexam(Application("paper_path").ToString(), SqlContenet, uid, examid, Server.MapPath(".."))
		Me.SqlDataAdapter2.SelectCommand.Parameters("@zz").Value = uid
		Me.SqlDataAdapter2.Fill(Me.DsExam1)
		Me.DataGrid2.DataBind()
	End Sub
End Class
