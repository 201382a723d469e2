Imports bravania.Web.vb
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data.SqlTypes
Imports System.Web.UI.WebControls
''' <summary>
'''	result 的摘要说明。
''' </summary>
Public Class result
	Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Command = New System.Data.SqlClient.SqlCommand
		Me.SqlCnt = New System.Data.SqlClient.SqlConnection
		Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand
		Me.SqlInsertCommand1 = New System.Data.SqlClient.SqlCommand
		Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand
		Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand
		Me.SqlDataAdapter1 = New System.Data.SqlClient.SqlDataAdapter
		'
		'Command
		'
		Me.Command.CommandType = System.Data.CommandType.StoredProcedure
		'
		'SqlCnt
		'
		'
		'SqlSelectCommand1
		'
		'
		'SqlInsertCommand1
		'
		'
		'SqlUpdateCommand1
		'
		'
		'SqlDeleteCommand1
		'
		'
		'SqlDataAdapter1
		'
		Me.SqlDataAdapter1.DeleteCommand = Me.SqlDeleteCommand1
		Me.SqlDataAdapter1.InsertCommand = Me.SqlInsertCommand1
		Me.SqlDataAdapter1.SelectCommand = Me.SqlSelectCommand1
		Me.SqlDataAdapter1.UpdateCommand = Me.SqlUpdateCommand1

	End Sub
	Protected WithEvents SqlCnt As System.Data.SqlClient.SqlConnection
	Protected WithEvents ScoreTextBox As System.Web.UI.WebControls.TextBox
	Protected WithEvents NextPageButton As System.Web.UI.WebControls.LinkButton
	Protected WithEvents Command As System.Data.SqlClient.SqlCommand
	Protected WithEvents PrevPageButton As System.Web.UI.WebControls.LinkButton
	Protected WithEvents SqlDataAdapter1 As System.Data.SqlClient.SqlDataAdapter
	Protected WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求此调用。
		'不要使用代码编辑器修改它。
		InitializeComponent()
	End Sub

#End Region
	Protected WithEvents Button1 As System.Web.UI.WebControls.Button
	Protected WithEvents TypeLabel As System.Web.UI.WebControls.Label
	Protected WithEvents SqlInsertCommand1 As System.Data.SqlClient.SqlCommand
	Protected WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
	''' <summary>
	''' Each item's Value is the first column of a fetched row (the question id), which
	''' Button1_Click reads back as Long. Its Text is the display markup built in display.
	''' </summary>
	Protected WithEvents Cblseek As System.Web.UI.WebControls.CheckBoxList
	Protected WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand

	''' <summary>
	''' Created on each load from the "strings" resources in CourseManagePage's assembly. It is
	''' looked up with the UI culture set just before.
	''' </summary>
	Protected Resources As System.Resources.ResourceManager

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The thread culture comes from PageBase.UserLanguage. It must be set before the
		' ResourceManager is used so GetString returns that language's text.
		System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
		System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

		'实例化资源文件,一会儿要用
		Resources = New System.Resources.ResourceManager("strings", GetType(CourseManagePage).Assembly)

		'设置数据库连接串
		SqlCnt.ConnectionString = Application("cntstr")

		' Only the first request builds the list and type label. Postbacks rely on Cblseek's view
		' state and on the paging handlers instead.
		If Me.Page.IsPostBack = False Then
			Dim sql As String = ""
			Try
				sql = Session("sql")
			Catch
			End Try

			' VB compares Nothing equal to "", so a missing session query also ends the load here.
			If sql = "" Then Exit Sub
			' The question type is the single character right after "from t" in the stored query.
			' For "select ... from t3 where (kemu=7)", InStr finds "from t" and +6 lands on "3".
			' That selects the label below and, in Button1_Click, the insert path.
			Dim dqbl As String = Mid(sql, InStr(sql.ToLower, "from t") + 6, 1)
			' The page index must be reset before display, which multiplies it by 15 to get the
			' row offset.
			Me.ViewState("PageIndex") = 0
			display(sql)

			'显示呢?
			Select Case dqbl
				Case "0"
					TypeLabel.Text = Resources.GetString("dxjg") '显示结果中单选的内容，下同
				Case "1"
					TypeLabel.Text = Resources.GetString("duxjg")
				Case "2"
					TypeLabel.Text = Resources.GetString("tkt")
				Case "3"
					TypeLabel.Text = Resources.GetString("panduan")
				Case "4"
					TypeLabel.Text = Resources.GetString("wenda")
				Case "5"
					TypeLabel.Text = Resources.GetString("yybx")
				Case "8"
					TypeLabel.Text = Resources.GetString("ydlj")
				Case Else
					TypeLabel.Text = Resources.GetString("other")
			End Select

		End If

	End Sub

	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		'定义函数返回量st位返回试题ID

		Dim st As Long
		Dim test As String
		Dim answer As String

		'定义经过考试规则处理后的题目、答案和分值

		Dim timu As String
		Dim anwser1 As String

		'建立试卷的对象
		Dim sjid As Long
		Dim adr As String

		Dim tx As String = Session("sql")
		Dim dqbl As String = Mid(tx, InStr(tx.ToLower, "from t") + 6, 1)



		'建立考试规则的对象
		'考生列出数据表的记录点击确定。同时生成t3或t4、t5、t6、t7、t8、t16表的一条记录.

		'再次查询分值，确保分值无误。不能为零！！！
		Dim fzs As String
		' Val keeps only the leading number, so text like "abc" gives 0 and is rejected below. fzs
		' is the score as a string, e.g. "2.5".
		Dim fzz As Single = Val(ScoreTextBox.Text)
		fzs = fzz
		If fzs = 0 Then
			Response.Cookies("error").Value = Resources.GetString("fzw0")
			Response.Redirect("../error.aspx", True)
		ElseIf (Request.Cookies("adr") Is Nothing) Or (Request.Cookies("paperid") Is Nothing) Then
			Response.Write("<script language=javascript>")
			Response.Write("alert('" & Resources.GetString("sjbwz") & "');")
			Response.Write("</script>")
		Else
			' The paper id and address come only from cookies set elsewhere. Both are checked for
			' presence just above.
			sjid = Request.Cookies("paperid").Value

			adr = Request.Cookies("adr").Value

			Command.Connection = SqlCnt
			Command.Parameters.Clear()

			' The score is stored for the next page. Type "2" overwrites it with the per-blank
			' list.
			Response.Cookies("point").Value = fzs
			Select Case dqbl
				Case "4"

					Dim i As Short
					' Type 4: each selected question is read with its answer, copied into the
					' paper by in_tt4, and registered with examrule.appendtest.
					For i = 0 To Cblseek.Items.Count - 1
						If Cblseek.Items(i).Selected = True Then
							Dim k As Long = Cblseek.Items(i).Value

							Command.CommandText = "dbo.sl_t4_More1"
							Command.Parameters.Clear()

							Command.Parameters.Add("@id", SqlDbType.BigInt)
							Command.Parameters("@id").Value = k
							SqlCnt.Open()

							' SequentialAccess requires the columns to be read in order, so column
							' 0 (question) is fetched before column 1 (answer).
							Dim srd1 As SqlDataReader = Command.ExecuteReader(CommandBehavior.SequentialAccess)
							If srd1.Read = True Then
								timu = srd1.GetSqlString(0).Value
								anwser1 = srd1.GetSqlString(1).Value
							End If

							srd1.Close()
							SqlCnt.Close()

							Command.Parameters.Clear()
							Command.CommandText = "dbo.in_tt4"
							Command.Parameters.Add("@sjid", SqlDbType.BigInt)
							Command.Parameters("@sjid").Value = sjid

							Command.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
							Command.Parameters("@timu").Value = timu

							Command.Parameters.Add("@key", SqlDbType.NText)
							Command.Parameters("@key").Value = anwser1

							Command.Parameters.Add("@stid", SqlDbType.BigInt)
							' in_tt4 returns the new question id in @stid, which is read after the
							' connection closes.
							Command.Parameters("@stid").Direction = ParameterDirection.Output

							SqlCnt.Open()
							Command.ExecuteNonQuery()
							SqlCnt.Close()
							'返回刚才插入的试题ID
							st = Command.Parameters("@stid").Value
							'--

							Dim crule4 As New bravania.Web.vb.examrule

							' CByte(dqbl) passes the type as a number, here 4.
							crule4.appendtest(SqlCnt, adr, sjid, st, fzs, CByte(dqbl))

						End If
					Next

				Case "0", "1", "3", "5"
					' The procedure name is built from the type, e.g. type "3" calls
					' dbo.autoinsertst3. The parameters are added once, and only @rnid changes per
					' selected item.
					Command.CommandText = "dbo.autoinsertst" & dqbl
					Command.CommandType = CommandType.StoredProcedure
					Command.Parameters.Add("@stid", SqlDbType.BigInt)
					Command.Parameters("@stid").Direction = ParameterDirection.Output
					Command.Parameters.Add("@sjid", SqlDbType.BigInt)
					Command.Parameters("@sjid").Direction = ParameterDirection.Input
					Command.Parameters("@sjid").Value = sjid
					Command.Parameters.Add("@rnid", SqlDbType.BigInt)
					Command.Parameters("@rnid").Direction = ParameterDirection.Input

					Dim i As Short
					For i = 0 To Cblseek.Items.Count - 1
						If Cblseek.Items(i).Selected = True Then

							Dim k As Long = Cblseek.Items(i).Value
							Command.Parameters("@rnid").Value = k
							SqlCnt.Open()

							Command.ExecuteNonQuery()
							SqlCnt.Close()
							'返回刚才插入的试题ID
							test = fzs
							st = Command.Parameters("@stid").Value
							'--

							Dim crule4 As New bravania.Web.vb.examrule

							crule4.appendtest(SqlCnt, adr, sjid, st, fzs, CByte(dqbl))
						End If

					Next

				Case "2"
					' Type 2 uses the same pattern plus an output @kuohao giving the number of
					' blanks in the inserted question.
					Command.CommandText = "dbo.autoinsertst" & dqbl
					Command.CommandType = CommandType.StoredProcedure
					Command.Parameters.Add("@stid", SqlDbType.BigInt)
					Command.Parameters("@stid").Direction = ParameterDirection.Output
					Command.Parameters.Add("@sjid", SqlDbType.BigInt)
					Command.Parameters("@sjid").Direction = ParameterDirection.Input
					Command.Parameters("@sjid").Value = sjid
					Command.Parameters.Add("@kuohao", SqlDbType.SmallInt)
					Command.Parameters("@kuohao").Direction = ParameterDirection.Output
					Command.Parameters.Add("@rnid", SqlDbType.BigInt)
					Command.Parameters("@rnid").Direction = ParameterDirection.Input
					Dim i As Short
					For i = 0 To Cblseek.Items.Count - 1
						If Cblseek.Items(i).Selected = True Then
							Dim k As Long = Cblseek.Items(i).Value
							Command.Parameters("@rnid").Value = k
							SqlCnt.Open()
							Command.ExecuteNonQuery()
							SqlCnt.Close()
							Dim t As Byte
							answer = fzs

							'将括号内的个数乘以分值加到试卷中
							Dim j As Byte = Command.Parameters("@kuohao").Value - 1
							For t = 1 To j
								answer += "," & fzs
							Next
							'--

							st = Command.Parameters("@stid").Value
							'--

							'--
							Dim crule4 As New bravania.Web.vb.examrule
							crule4.appendtest(SqlCnt, adr, sjid, st, answer, CByte(dqbl))

						End If
					Next
					' The cookie receives the list built for the last selected question.
					Response.Cookies("point").Value = answer

				Case "8" '阅读理解
					' Type 8: the passage text is inserted as a question, then its sub-questions
					' are added from XML via examrule.readtest.
					Command.CommandText = "dbo.autoinsertst" & dqbl
					Command.CommandType = CommandType.StoredProcedure
					Command.Parameters.Add("@stid", SqlDbType.BigInt)
					Command.Parameters("@stid").Direction = ParameterDirection.Output
					Command.Parameters.Add("@sjid", SqlDbType.BigInt)
					Command.Parameters("@sjid").Direction = ParameterDirection.Input
					Command.Parameters("@sjid").Value = sjid
					Command.Parameters.Add("@text", SqlDbType.NText)
					Command.Parameters("@text").Direction = ParameterDirection.Input
					Dim i As Short

					For i = 0 To Cblseek.Items.Count - 1
						If Cblseek.Items(i).Selected = True Then
							Dim k As Long = Cblseek.Items(i).Value

							Dim sqlcmd1 As New SqlClient.SqlCommand
							sqlcmd1.Connection = SqlCnt
							sqlcmd1.CommandText = "dbo.[readtextkey]"
							sqlcmd1.CommandType = CommandType.StoredProcedure
							sqlcmd1.Parameters.Add("@stid", SqlDbType.BigInt)
							sqlcmd1.Parameters("@stid").Direction = ParameterDirection.Input
							sqlcmd1.Parameters("@stid").Value = k
							Dim xmlst As New XmlDocument
							Dim xmlanswer As New XmlDocument
							' With the resolvers cleared, LoadXml does not fetch external entities
							' or DTDs referenced by the stored XML.
							xmlst.XmlResolver = Nothing
							xmlanswer.XmlResolver = Nothing
							SqlCnt.Open()
							Dim srd As SqlDataReader = sqlcmd1.ExecuteReader(CommandBehavior.SequentialAccess)
							If srd.Read = True Then
								xmlst.LoadXml(srd.GetSqlString(0).Value)
								xmlanswer.LoadXml(srd.GetSqlString(1).Value)
							Else
								srd.Close()
								SqlCnt.Close()
								' When readtextkey returns no row, this item is skipped and the
								' loop moves to the next selection.
								GoTo continue1
							End If
							srd.Close()

							' Command already uses SqlCnt, which is still open from the reader
							' call. The passage is taken from /test/describe/content.
							Command.Parameters("@text").Value = xmlst.SelectSingleNode("/test/describe/content").InnerText
							Command.ExecuteNonQuery()
							SqlCnt.Close()
							Dim etestrule As New bravania.Web.vb.examrule

							'返回刚才插入的试题ID
							st = Command.Parameters("@stid").Value
							'--

							etestrule.appendtest(SqlCnt, adr, sjid, st, "0", 8)

							' Grading rules and theme nodes are passed together so readtest can
							' pair each sub-question with its rule.
							Dim xmlanswerrule As XmlNodeList = xmlanswer.SelectNodes("/GradeRule/TestQuestions")

							Dim xmlst1 As XmlNodeList = xmlst.SelectNodes("/test/theme")

							etestrule.readtest(SqlCnt, adr, sjid, xmlst1, xmlanswerrule)

							' adr is cut before its second "/". For "a/b/c", the slashes are at 2
							' and 4, giving "a/b". With fewer than two slashes, InStr returns 0
							' and adr is unchanged.
							Dim i1 As Byte = InStr(adr, "/")
							i1 = InStr(i1 + 1, adr, "/")
							If i1 <> 0 Then adr = Left(adr, i1 - 1)
							' Only the first selected passage that has data is processed.
							Exit For
						End If
continue1:
					Next

			End Select

			' The last inserted question id and the possibly shortened address go to editpaper.htm
			' through cookies. Redirect with True ends the response here.
			Response.Cookies("stid").Value = st
			Response.Cookies("adr").Value = adr

			Response.Redirect("editpaper.htm", True)

		End If
	End Sub

	''' <summary>
	''' display runs the stored query and loads one page of up to 15 rows into Cblseek. It returns
	''' the row count, which the paging handlers use to disable buttons.
	''' </summary>
	Private Function display(ByVal sql As String) As Long
		Dim ds As DataSet
		Dim rst As Long
		Dim i As Short
		Dim jmsg As String

		' The tx cookie must exist, otherwise .Value fails on Nothing.
		Dim tx As String = Request.Cookies("tx").Value

		Dim text, text1, text2 As String
		Dim g As Short
		' The subject value is cut from "(kemu=...)". For "(kemu=12)", Mid skips the 6 characters
		' of "(kemu=" and Left stops before ")", giving "12".
		g = InStr(sql, "(kemu=")
		jmsg = Mid(sql, g + 6)
		g = InStr(jmsg, ")")
		jmsg = Left(jmsg, g - 1)

		'显示题目
		Command.Connection = SqlCnt
		Command.CommandText = sql

		Command.CommandType = CommandType.Text

		SqlDataAdapter1.SelectCommand.CommandText = sql
		SqlDataAdapter1.SelectCommand.CommandType = CommandType.Text
		SqlDataAdapter1.SelectCommand.Connection = SqlCnt
		ds = New DataSet()
		' Fill skips PageIndex*15 rows and keeps 15, so page 2 returns rows 31-45. The last two
		' characters of the query name the DataSet table.
		SqlDataAdapter1.Fill(ds, ViewState("PageIndex") * 15, 15, Right(sql, 2))
		SqlCnt.Close()
		Cblseek.Items.Clear()

		rst = ds.Tables(0).Rows.Count
		For i = 0 To ds.Tables(0).Rows.Count - 1

			text2 = ds.Tables(0).Rows(i).Item(0).ToString

			Dim f As String = "<a href='tkgl.aspx?kd=" & jmsg & "&td=" & text2 & "&tx=" & Server.UrlEncode(tx) & "'><font color=red>" & Resources.GetString("edit") & "[" & text2 & "]</font></a> "

			' The edit link to tkgl.aspx is prefixed for every type except 8.
			If tx <> 8 Then
				text = f & ds.Tables(0).Rows(i).Item(1).ToString
			Else
				text = ds.Tables(0).Rows(i).Item(1).ToString
			End If

			' Item text over 440 characters is cut to 440 plus "...". The cut can fall inside the
			' link markup.
			If Len(text) > 440 Then
				text1 = Left(text, 440) & "..."
			Else
				text1 = text
			End If

			Cblseek.Items.Add(New ListItem(text1, text2))
		Next

		Return rst

	End Function


	Private Sub Lbtnnex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPageButton.Click
		Dim sql As String = ""

		sql = Session("sql")

		If sql = "" Then
			Exit Sub
		End If
		PrevPageButton.Enabled = True
		' The page index is advanced before display. An empty result only disables Next, and the
		' index stays at the empty page.
		Me.ViewState("PageIndex") = Me.ViewState("PageIndex") + 1
		Dim rst As Long = display(sql)
		If rst = 0 Then
			NextPageButton.Enabled = False
		End If
	End Sub

	Private Sub Lbtnpre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPageButton.Click
		Dim sql As String = ""
		Dim PageIndex As Int16 = Me.ViewState("PageIndex")

		' At page 0 there is nothing earlier, so Previous is disabled and nothing is reloaded.
		If PageIndex <= 0 Then
			PrevPageButton.Enabled = False
			Exit Sub
		End If
		sql = Session("sql")
		If sql = "" Then Exit Sub
		NextPageButton.Enabled = True
		Me.ViewState("PageIndex") = PageIndex - 1
		If Me.ViewState("PageIndex") >= 0 Then
			Dim rst As Long = display(sql)
			' Previous is disabled only when the reloaded page comes back empty, not when it
			' reaches page 0.
			If rst = 0 Then
				PrevPageButton.Enabled = False
			End If
		End If
	End Sub

End Class
