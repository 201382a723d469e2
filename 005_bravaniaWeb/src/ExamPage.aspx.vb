Imports System.Xml

Partial Public Class ExamPage
	Inherits PageBase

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

	'注意: 以下占位符声明是 Web 窗体设计器所必需的。
	'不要删除或移动它。
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该方法调用
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Serves an exam paper for the exam code held in the "examid" cookie. The user must have a
	''' cjks flag starting with "T". dbo.ksyj must report that the current time lies within the exam
	''' window, and dbo.[userexam] must return a nonzero count for this user and code. On the first
	''' request the paper loads from a fixed XML file, or falls back to a .ran file that
	''' examrule.randomxml turns into a per-user document. The shared SqlCommand1 is cleared and set
	''' up again before each procedure.
	''' </summary>
	Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
	Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
	Protected Resources As System.Resources.ResourceManager

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Resources = New System.Resources.ResourceManager("strings", GetType(ExamPage).Assembly)
		SqlConnection1.ConnectionString = Application("cntstr")
		' Without an exam code the user is sent to cjks.aspx, and the true argument ends the
		' response at once.
		If Request.Cookies("examid") Is Nothing Then
			Response.Redirect("cjks.aspx", True)
		Else
			'验证用户身份
			Dim b As Boolean
			Try
				' Same check as other pages, but on the cjks column; missing Customer data leads
				' to logon.aspx.
				b = (Customer.Tables("Users").Rows(0).Item("cjks").ToString().Chars(0) = "T")
			Catch ex As NullReferenceException
				Response.Redirect("logon.aspx")
			End Try
			If b Then
				'是否在考试时间内
				Dim code As String = Request.Cookies("examid").Value
				' Clearing is needed because SqlCommand1 may already hold parameters; ksyj returns
				' the record id, a flag and the start and end times through output parameters.
				SqlCommand1.Parameters.Clear()
				SqlCommand1.CommandText = "dbo.ksyj"
				SqlCommand1.CommandType = CommandType.StoredProcedure
				SqlCommand1.Parameters.Add("@dh", SqlDbType.NVarChar, 50)
				SqlCommand1.Parameters("@dh").Direction = ParameterDirection.Input
				SqlCommand1.Parameters("@dh").Value = code
				SqlCommand1.Parameters.Add("@dwid", SqlDbType.BigInt)
				SqlCommand1.Parameters("@dwid").Direction = ParameterDirection.Output
				SqlCommand1.Parameters.Add("@jc", SqlDbType.Bit)
				SqlCommand1.Parameters("@jc").Direction = ParameterDirection.Output
				SqlCommand1.Parameters.Add("@kksj", SqlDbType.SmallDateTime)
				SqlCommand1.Parameters("@kksj").Direction = ParameterDirection.Output
				SqlCommand1.Parameters.Add("@jssj", SqlDbType.SmallDateTime)
				SqlCommand1.Parameters("@jssj").Direction = ParameterDirection.Output
				SqlConnection1.Open()
				SqlCommand1.ExecuteNonQuery()
				SqlConnection1.Close()
				' Output values can be read after Close because ExecuteNonQuery has already stored
				' them in the parameters.
				Dim kcid As Long = SqlCommand1.Parameters("@dwid").Value
				Dim jc As Boolean = SqlCommand1.Parameters("@jc").Value
				Dim startTime As Date = SqlCommand1.Parameters("@kksj").Value
				' The exam opens only between start and end. With start 9:00 and end 11:00, a
				' request at 8:50 gets "sjwd" and one at 11:10 gets "yjjs".
				If startTime > Now() Then
					Response.Write(Resources.GetString("sjwd"))
					Response.End()
					Exit Sub
				End If
				Dim endTime As Date = SqlCommand1.Parameters("@jssj").Value
				If endTime < Now() Then
					Response.Write(Resources.GetString("yjjs"))
					Response.End()
					Exit Sub
				End If
				SqlCommand1.Parameters.Clear()
				SqlCommand1.CommandText = "dbo.[userexam]"
				SqlCommand1.CommandType = CommandType.StoredProcedure
				SqlCommand1.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
				SqlCommand1.Parameters("@examid").Direction = ParameterDirection.Input
				SqlCommand1.Parameters("@examid").Value = code
				SqlCommand1.Parameters.Add("@user", SqlDbType.NVarChar, 20)
				SqlCommand1.Parameters("@user").Direction = ParameterDirection.Input
				Dim userid As String = Customer.Tables("Users").Rows(0).Item("id").ToString()
				' The user id is also written to a "user" response cookie.
				Response.Cookies("user").Value = userid
				SqlCommand1.Parameters("@user").Value = userid
				SqlCommand1.Parameters.Add("@count", SqlDbType.SmallInt)
				SqlCommand1.Parameters("@count").Direction = ParameterDirection.Output
				SqlConnection1.Open()
				SqlCommand1.ExecuteNonQuery()
				SqlConnection1.Close()
				' A count of 0 from dbo.[userexam] stops the page with the "zqfw" message.
				If SqlCommand1.Parameters("@count").Value = 0 Then
					Response.Write(Resources.GetString("zqfw"))
					Response.End()
					Exit Sub
				End If
				If Not IsPostBack Then
					Dim doc As New XmlDocument
					Dim xslPath As String
					Try
						' The plain paper path is paper_path plus code plus ".xml"; e.g.
						' paper_path "P\" and code "A1" give "P\A1.xml".
						doc.Load(Application("paper_path").ToString() & code & ".xml")
						xslPath = "/examroot/css/4.xsl"
					Catch ex1 As System.IO.IOException
						Try
							' If that file can't be read, the page falls back to "P\.A1\A1.ran" in
							' the same example. That file is passed to randomxml with the user id
							' and connection, and the result uses the r4.xsl stylesheet instead of
							' 4.xsl.
							doc.Load(Application("paper_path").ToString & "." & code & "\" & code & ".ran")
							Dim evn As New bravania.Web.vb.examrule
							doc = evn.randomxml(Application("paper_path").ToString, code, userid, SqlConnection1, doc)
							xslPath = "/examroot/css/r4.xsl"
						Catch ex2 As System.IO.IOException
							Response.Write(Resources.GetString("wjzbd"))
							Response.End()
							Exit Sub
						End Try
					End Try
					Dim ver As Integer = Request.Browser.MajorVersion
					' For a browser major version below 6, the page shows an alert and applies the
					' XSL on the server through an Xml control. Otherwise it sends the raw XML as
					' text/xml in GB2312 and ends the response.
					If ver < 6 Then
						Response.Write("<script language=javascript>")
						Response.Write("alert('" & Resources.GetString("iever") & "')")
						Response.Write("</script>")
						Dim xml As New System.Web.UI.WebControls.Xml
						xml.DocumentContent = doc.OuterXml
						xml.TransformSource = xslPath
						Me.Controls.Add(xml)
					Else
						Response.ContentType = "text/xml"
						Response.Charset = "GB2312"
						Response.Write(doc.OuterXml)
						Response.End()
					End If
				End If
			Else
				Response.Redirect("../Default.aspx")
			End If
		End If
	End Sub

End Class
