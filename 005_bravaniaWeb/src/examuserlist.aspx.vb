Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports bravania.Common
Imports bravania.DataAccess
Imports System.Resources.ResourceManager
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Thread
Imports System.Globalization
Imports System.Globalization.CultureInfo

''' <summary>
''' 考试用户管理.
''' </summary>
Public Class examuserlist
	Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.SqlCmdallstu = New System.Data.SqlClient.SqlCommand
		Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
		Me.SqlCmdallstu.CommandText = "dbo.[examallstudent]"
		Me.SqlCmdallstu.CommandType = System.Data.CommandType.StoredProcedure
		Me.SqlCmdallstu.Connection = Me.SqlConnection1
		Me.SqlCmdallstu.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		Me.SqlCmdallstu.Parameters.Add(New System.Data.SqlClient.SqlParameter("@examid", System.Data.SqlDbType.NVarChar, 50))

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求此方法调用
		'不要使用代码编辑器修改它
		InitializeComponent()
	End Sub

#End Region

	Protected WithEvents Btndel As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
	Protected WithEvents dgallstud As System.Web.UI.WebControls.DataGrid
	Protected WithEvents SqlCmdallstu As System.Data.SqlClient.SqlCommand
	Protected WithEvents ReexamButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected _localResources As System.Resources.ResourceManager

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' CreateSpecificCulture turns a neutral language name into a specific culture for
		' formatting. The UI culture decides which localized strings _localResources returns.
		Thread.CurrentThread.CurrentCulture = CreateSpecificCulture(PageBase.UserLanguage())
		Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage())

		' The button handlers read their messages through this manager, so they depend on
		' Page_Load having run first in the request.
		_localResources = New System.Resources.ResourceManager("strings", GetType(examuserlist).Assembly)

		SqlConnection1.ConnectionString = CStr(Application("cntstr"))
		Dim ok As Boolean
		Try
			' A missing Customer object or Users table raises NullReferenceException and sends the
			' user to logon. Any other exception is not caught here.
			ok = CType(Customer.Tables("Users").Rows(0).Item("ksgl"), Boolean)
		Catch nre As NullReferenceException
			Response.Redirect("logon.aspx")
		End Try
		' A false flag sends the user to the site default page.
		If ok Then
			Dim examid As String = Request.QueryString("id")
			' In VB, = "" is also true for Nothing, so a missing or empty id leaves the grid
			' unbound.
			If examid = "" Then
				Exit Sub
			End If
			Me.SqlCmdallstu.Parameters("@examid").Value = examid
			SqlConnection1.Open()
			' The reader is bound directly and the connection is closed only after DataBind has
			' consumed every row. This runs on postbacks too, and handlers that change data bind
			' the grid again afterwards.
			Dim read As SqlDataReader = Me.SqlCmdallstu.ExecuteReader()
			dgallstud.DataSource = read
			dgallstud.DataBind()
			SqlConnection1.Close()
		Else
			Response.Redirect("../Default.aspx")
		End If
	End Sub

	Private Sub Btndel_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btndel.ServerClick
		Dim arrUserId As String = Request.Form("select")
		' Checked boxes that share the name "select" arrive as one comma-joined value, so "u1,u2"
		' gives two ids.
		Dim userid() As String = Split(arrUserId, ",")
		' Split returns a one-element array for an empty string, so an empty selection is caught
		' by the arrUserId test. VB's = Nothing also matches "" for strings.
		If userid.Length = 0 Or arrUserId = Nothing Then
			Exit Sub
		End If

		Dim examid As String = Request.QueryString("id")
		'检查试卷所有者
		Dim objexam As New vb.examrule
		' The value examauthor returns is compared as a string with the current user's id. On a
		' mismatch the zqfw message is written and the response ends before any command runs.
		Dim uid As String = objexam.examauthor(SqlConnection1, examid)
		If Customer.Tables("Users").Rows(0).Item("id").ToString <> uid Then
			Response.Write(_localResources.GetString("zqfw"))
			Response.End()
			Exit Sub
		End If

		Dim Sqlcmd As New SqlCommand
		Sqlcmd.CommandType = CommandType.StoredProcedure
		Sqlcmd.Connection = SqlConnection1
		Sqlcmd.CommandText = "dbo.delksh"
		Sqlcmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
		Sqlcmd.Parameters.Add("@uid", SqlDbType.NVarChar, 20)

		Sqlcmd.Parameters("@examid").Value = examid
		' SqlCmdallstu is pointed at the same exam so the grid can be reloaded over the connection
		' that is already open once the loop ends.
		Me.SqlCmdallstu.Parameters("@examid").Value = examid
		SqlConnection1.Open()

		Dim iCommandCount As Int16
		Dim ex As SqlException
		' One ExecuteNonQuery runs per selected id, and only @uid changes between calls. CShort
		' throws OverflowException if there are more than 32767 ids.
		For iCommandCount = 1 To CShort(userid.Length)
			Sqlcmd.Parameters("@uid").Value = userid(iCommandCount - 1)
			Try
				Sqlcmd.ExecuteNonQuery()
			Catch ex
				' The first SqlException closes the connection, writes its message and skips the
				' remaining ids. No transaction wraps the loop, so calls that already ran are not
				' rolled back here.
				If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
				Response.Write(ex.Message)
				Exit Sub
			End Try
		Next
		' The grid is bound again after the loop so the updated list replaces the one bound in
		' Page_Load.
		Dim read As SqlDataReader = Me.SqlCmdallstu.ExecuteReader()
		dgallstud.DataSource = read
		dgallstud.DataBind()
		SqlConnection1.Close()

		Response.Write("<script language=javascript>")
		' The resource text is inserted into the JavaScript string literal as it is.
		Response.Write("alert('" + _localResources.GetString("czcg") + "')")
		Response.Write("</script>")
	End Sub

	''' <summary>
	''' Follows the same steps as Btndel_ServerClick, including the owner check and the loop that
	''' stops on the first error, but calls up_chengji_0 for each selected id. A change to one
	''' handler's checks usually needs to be made in both.
	''' </summary>
	Private Sub btnreexam_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReexamButton.ServerClick
		Dim arrUserId As String = Request.Form("select")
		Dim userid() As String = Split(arrUserId, ",")
		If userid.Length = 0 Or arrUserId = Nothing Then
			Exit Sub
		End If

		Dim examid As String = Request.QueryString("id")
		'检查试卷所有者
		Dim objexam As New vb.examrule
		Dim uid As String = objexam.examauthor(SqlConnection1, examid)
		If Customer.Tables("Users").Rows(0).Item("id").ToString <> uid Then
			Response.Write(_localResources.GetString("zqfw"))
			Response.End()
			Exit Sub
		End If

		Dim Sqlcmd As New SqlCommand
		Sqlcmd.CommandType = CommandType.StoredProcedure
		Sqlcmd.Connection = SqlConnection1
		Sqlcmd.CommandText = "dbo.up_chengji_0"
		Sqlcmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
		Sqlcmd.Parameters.Add("@uid", SqlDbType.NVarChar, 20)

		Sqlcmd.Parameters("@examid").Value = examid
		Me.SqlCmdallstu.Parameters("@examid").Value = examid
		SqlConnection1.Open()

		Dim iCommandCount As Int16
		Dim ex As SqlException
		For iCommandCount = 1 To CShort(userid.Length)
			Sqlcmd.Parameters("@uid").Value = userid(iCommandCount - 1)
			Try
				Sqlcmd.ExecuteNonQuery()
			Catch ex
				If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
				Response.Write(ex.Message)
				Exit Sub
			End Try
		Next
		Dim read As SqlDataReader = Me.SqlCmdallstu.ExecuteReader()
		dgallstud.DataSource = read
		dgallstud.DataBind()
		SqlConnection1.Close()

		Response.Write("<script language=javascript>")
		Response.Write("alert('" + _localResources.GetString("czcg") + "')")
		Response.Write("</script>")
	End Sub

	'分页函数
	Private Sub dgallstud_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgallstud.PageIndexChanged

		' The bounds test uses the current index before it is replaced by e.NewPageIndex. For
		' example, with PageCount 3, a move from page 0 to page 2 passes because 0 < 3. The grid
		' is then queried and bound again, because a DataReader source keeps no rows between
		' postbacks.
		If dgallstud.CurrentPageIndex >= 0 And dgallstud.CurrentPageIndex < dgallstud.PageCount Then
			dgallstud.CurrentPageIndex = e.NewPageIndex

			Dim examid As String = Request.QueryString("id")
			If examid = "" Then
				Exit Sub
			End If
			Me.SqlCmdallstu.Parameters("@examid").Value = examid
			SqlConnection1.Open()
			Dim read As SqlDataReader = Me.SqlCmdallstu.ExecuteReader()
			dgallstud.DataSource = read
			dgallstud.DataBind()
			SqlConnection1.Close()
		End If
	End Sub
End Class
