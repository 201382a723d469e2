Imports Microsoft.Win32
Imports System.data.sqlclient
Imports system.configuration
Imports bravania.Comment
Imports bravania.Web.vb
Imports System.text

''' <summary>
''' Code-behind for a page that edits one bracket-blank question inside the paper named by the
''' "paperid" cookie. Page_Load checks that the user may edit the paper and, on first load, shows
''' the stored question. The click handlers validate and save the question, its scores and its
''' rules, or delete, generate or rescore items through examrule. State between requests travels in
''' the cookies paperid, stid, adr, point, theme and tx. All data access goes through the shared
''' SqlConnection1 and SqlCommand1, which are opened and closed around each call, with their
''' parameters cleared before each reuse.
''' </summary>
Public Class EditPaperPage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
		Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand

		'SqlCommand1
		'
		Me.SqlCommand1.Connection = Me.SqlConnection1

	End Sub

    '注: 以下占位符声明是 Web 窗体设计器所必需的。
    '请勿删除或移动它。
	Protected WithEvents RuleType1List As System.Web.UI.WebControls.DropDownList
	''' <summary>
	''' Comma-separated question numbers for rule row 1; each number must be between 1 and the count
	''' of bracket pairs in the question text.
	''' </summary>
	Protected WithEvents QuestionNumbers1 As System.Web.UI.WebControls.TextBox
	''' <summary>
	''' Keyword for rule row 1, required only when RuleType1List is set to 1.
	''' </summary>
	Protected WithEvents Keyword1 As System.Web.UI.WebControls.TextBox
	Protected WithEvents RuleType2List As System.Web.UI.WebControls.DropDownList
	''' <summary>
	''' Receives the count returned by examrule.autoGenerate, wrapped in two localized strings.
	''' </summary>
	Protected WithEvents span1 As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents QuestionNumbers2 As System.Web.UI.WebControls.TextBox
	Protected WithEvents Keyword2 As System.Web.UI.WebControls.TextBox
	Protected WithEvents Lbltitle As System.Web.UI.WebControls.Label
	Protected WithEvents RuleType3List As System.Web.UI.WebControls.DropDownList
	Protected WithEvents Lbltimu As System.Web.UI.WebControls.Label
	Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
	Protected WithEvents QuestionNumbers3 As System.Web.UI.WebControls.TextBox
	Protected WithEvents ModifyButton As System.Web.UI.WebControls.Button
	Protected WithEvents Btndeltheme As System.Web.UI.WebControls.Button
    Protected WithEvents Keyword3 As System.Web.UI.WebControls.TextBox
	''' <summary>
	''' Number of items to generate; read with Val into a Byte, and zero makes Btncreat_Click do
	''' nothing.
	''' </summary>
	Protected WithEvents GenerateCountBox As System.Web.UI.WebControls.TextBox
	Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
	Protected WithEvents Btncreat As System.Web.UI.WebControls.Button
	''' <summary>
	''' Single score applied by UpdatePointsButton through examrule.updatepoint.
	''' </summary>
	Protected WithEvents PointsBox As System.Web.UI.WebControls.TextBox
	Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents Lblep As System.Web.UI.WebControls.Label
	Protected WithEvents DifficultyList As System.Web.UI.WebControls.DropDownList

	Protected WithEvents Btndel As System.Web.UI.WebControls.Button
	Protected WithEvents UpdatePointsButton As System.Web.UI.WebControls.Button
	''' <summary>
	''' Comma-separated scores, one per bracket pair; it must hold 1 to 90 characters, and missing
	''' trailing entries repeat the last score.
	''' </summary>
	Protected WithEvents TextBoxfz As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Created in Page_Load on every request, so the click handlers that read localized error
    ''' messages depend on Page_Load having run before them.
    ''' </summary>
    Protected LocRM As System.Resources.ResourceManager ' declare Resource Manager to access to specific cultures


#End Region

    ''' <summary>
    ''' Builds the connection and command objects; Page_Load then supplies the connection string, so
    ''' the two must run in this order.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        'CODEGEN: Web 窗体设计器要求调用该方法
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included, so the permission and ownership checks below
    ''' guard every button handler as well.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        Response.Buffer = True
        ' An expiry in the past, together with no-cache headers, makes the browser fetch the page
        ' again instead of replaying a cached copy, so these checks always run.
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")

        ' Both cultures follow PageBase.UserLanguage, so LocRM.GetString returns messages in the
        ' user's language; CreateSpecificCulture is used for CurrentCulture because formatting
        ' needs a specific culture.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

        ' Loads the "strings" resources embedded in this page's assembly.
        LocRM = New System.Resources.ResourceManager("strings", GetType(EditPaperPage).Assembly)

        ' The connection string comes from application state under "cntstr".
        SqlConnection1.ConnectionString = Application("cntstr")

        Dim powerrig As Boolean
        Try
            ' Editing is allowed only when the first character of the user's "zjgl" field is "T";
            ' a missing Customer table or row raises NullReferenceException and sends the user to
            ' logon.aspx.
            powerrig = Customer.Tables("Users").Rows(0)("zjgl").ToString.Chars(0) = "T"
        Catch ex As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try


        If powerrig Then
            ' A paperid of 0 ends the load early, so the page renders with no data.
            Dim imax As Long = CType(Request.Cookies("paperid").Value, Long)
            If imax = 0 Then Exit Sub

            SqlCommand1.Parameters.Clear()
            ' dbo.[sjzz] returns the paper's owner id in @zz; if it differs from the current
            ' user's id, the user is sent to the error page with message "wqxgsj".
            SqlCommand1.CommandText = "dbo.[sjzz]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = imax

            SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
            SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Output
            SqlConnection1.Open()

            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            Dim s As String = SqlCommand1.Parameters("@zz").Value.ToString
            If s <> Customer.Tables("Users").Rows(0)("id").ToString Then
                Dim cok As New HttpCookie("error")
                cok.Value = LocRM.GetString("wqxgsj")
                Response.Cookies.Add(cok)
                ' Passing True ends the response, so nothing below runs for a user who does not
                ' own the paper.
                Response.Redirect("../error.aspx", True)
            End If

            ' Only the first GET fills the title, question and preview; on postbacks the controls
            ' keep their posted values.
            If Not IsPostBack Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.sjtitle"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = imax

                SqlCommand1.Parameters.Add("@title", SqlDbType.NVarChar, 50)
                SqlCommand1.Parameters("@title").Direction = ParameterDirection.Output
                SqlConnection1.Open()

                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                Lbltitle.Text = SqlCommand1.Parameters("@title").Value

                ' Query string "t" is the question's stid and "e" its text; the text is
                ' HTML-encoded before being shown.
                Dim kh As Long = CType(Request.QueryString("t"), Long)
                Dim theme As String = Request.QueryString("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(theme)

                'Clear the SQL command parameters and set the text and it's type.
                SqlCommand1.Parameters.Clear()
                ' dbo.[selectst2] returns the question for this sjid and stid; column 0 holds the
                ' question text and column 1 the rule string, which may be NULL.
                SqlCommand1.CommandText = "dbo.[selectst2]"
                SqlCommand1.CommandType = CommandType.StoredProcedure

                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = imax

                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = kh
                ' The stid is kept in a cookie because the edit and delete handlers read it from
                ' there.
                Response.Cookies("stid").Value = kh

                'Establish connection and SqlDataReader.
                SqlConnection1.Open()
                Dim myReader As SqlDataReader = SqlCommand1.ExecuteReader

                ' The "adr" value from the query string is passed to examrule and later stored in
                ' a cookie for the postback handlers.
                Dim com As String = Request.QueryString("adr")

                Dim maxx As String
                Dim qz As String
                If myReader.Read Then
                    maxx = myReader.GetSqlString(0).Value

                    Try
                        ' A NULL rule column becomes an empty string, so typetest2 gets text in
                        ' every case.
                        qz = myReader.GetSqlString(1).Value
                    Catch ex As System.Data.SqlTypes.SqlNullValueException
                        qz = ""
                    End Try


                    Dim exru As New examrule
                    ' The scores from query string "p" go into the "point" cookie, so an edit can
                    ' later tell whether they changed.
                    Dim ts As String = Request.QueryString("p")
                    Response.Cookies("point").Value = ts
                    Lblep.Text = exru.typetest2(com, maxx, qz, ts)

                Else
                    ' When no row matches, the preview is rendered from empty text, rule and
                    ' scores.
                    Dim exru As New examrule
                    Lblep.Text = exru.typetest2(com, "", "", "")
                End If

                myReader.Close()
                SqlConnection1.Close()

                ' These cookies carry the context into later postbacks; tx is set to 2, the same
                ' number this page passes as the last argument to appendtest, delTest and
                ' autoGenerate.
                Response.Cookies("adr").Value = com
                Response.Cookies("tx").Value = 2
                Response.Cookies("theme").Value = theme
                Response.Cookies("stid").Value = kh
            End If

        Else
            ' Users without the "T" permission are sent to the site's default page.
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Validates the posted question, scores and up to three rule rows, builds the rule string,
    ''' then inserts or updates according to "Tbmode" and refreshes the preview.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        ' Val yields 0 for text that is not a number, so a bad paperid ends the handler without
        ' saving.
        Dim imac As Long = Val(Request.Cookies("paperid").Value)
        If imac = 0 Then Exit Sub

        ' The score box must be non-empty and no longer than 90 characters.
        If TextBoxfz.Text = "" Or TextBoxfz.Text.Length > 90 Then
            Dim cok As New HttpCookie("error")
            cok.Value = LocRM.GetString("fzw0")
            Response.Cookies.Add(cok)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        '-----------------------------------------------------------
        '获取题目内容
        Dim strnr = Request.Form("tbnr")
        ' The question text is read from the raw form field "tbnr", not from a server control.
        If strnr = "" Then
            Dim cok As New HttpCookie("error")
            cok.Value = LocRM.GetString("stnr")
            Response.Cookies.Add(cok)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        ' Full-width parentheses are turned into ASCII ones, so blanks typed with a CJK input
        ' method are counted too.
        strnr = Replace(strnr, "（", "(")
        strnr = Replace(strnr, "）", ")")

        '检查题目所含括号的个数及每个括号内关键字是否存在
        Dim jtjt = 1
        ' abc counts bracket pairs; each pair marks one blank in the question.
        Dim abc As Integer = 0
        ' Each "(" must have a later ")" with non-empty text between them. For "a(x)b(y)": s=2,
        ' k=4, inner "x"; then s=6, k=8, inner "y"; abc ends at 2.
        Dim s = InStr(1, strnr, "(")
        Dim k As Integer
        While s
            k = InStr(s + 1, strnr, ")")
            If k = 0 Then
                Response.Cookies("error").Value = LocRM.GetString("kuohao")
                Response.Redirect("../error.aspx", True)
                Exit Sub
            Else
                Dim str = Mid(strnr, s + 1, k - s - 1)
                If str = "" Then
                    Response.Cookies("error").Value = LocRM.GetString("srkey")
                    Response.Redirect("../error.aspx", True)
                    Exit Sub
                End If
            End If
            s = InStr(k + 1, strnr, "(")
            abc += 1
        End While
        ' plocal, the number of blanks, sets how many scores are needed and the highest question
        ' number a rule may name; text with no brackets is rejected.
        Dim plocal = abc
        If plocal = 0 Then
            Response.Cookies("error").Value = LocRM.GetString("srkh")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        '------------------------------------------------------
        '检查分值是否合法

        Dim strfz = Replace(Trim(TextBoxfz.Text), "，", ",")
        ' A leading comma would make the first score empty, so it is rejected at once.
        If Left(strfz, 1) = "," Then
            Response.Cookies("error").Value = LocRM.GetString("fzerror")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        ' Gives exactly one score to each blank. For "2,3" with four blanks the result is 2,3,3,3,
        ' because once the list runs out (rrd) the last score repeats. For "1,2,3" with two blanks
        ' the result is 1,2, because extra scores are ignored.
        Dim p = 1
        Dim rrd As Boolean
        rrd = False
        Dim strauto As New StringBuilder
        Dim fz As Single
        For jtjt = 1 To plocal
            If Not rrd Then
                k = InStr(p, strfz, ",")
                If k = 0 Then
                    k = Len(strfz) + 1
                    rrd = True
                End If
                ' Val reads only a leading number, so "2a" gives 2, and an empty or non-numeric
                ' field gives 0, which is rejected below.
                fz = CSng(Val(Mid(strfz, p, k - p)))
                p = k + 1
                If Val(fz) = 0 Then
                    Dim cok As New HttpCookie("error")
                    cok.Value = LocRM.GetString("fzw0")
                    Response.Cookies.Add(cok)
                    Response.Redirect("../error.aspx", True)
                    Exit Sub
                End If
            End If
            strauto.Append(fz & ",")
        Next

        ' Drops the trailing comma, so strfz is now the normalised list with exactly plocal
        ' entries.
        strfz = Left(strauto.ToString, strauto.Length - 1)
        '------------------------------------------------------
        '检查每一题的归类方式及相对应的属性

        Dim gz1 = CType(Val(RuleType1List.SelectedItem.Value), Byte)
        Dim gz2 = CType(Val(RuleType2List.SelectedItem.Value), Byte)
        Dim gz3 = CType(Val(RuleType3List.SelectedItem.Value), Byte)

        Dim strg1, strg2, strg3, strg As String
        ' Row 1 is encoded as "numbers&type#", or as "numbers&type@keyword#" for type 1.
        If gz1 > 0 And gz1 < 4 Then
            Dim dx1 = Replace(QuestionNumbers1.Text, "，", ",")
            If dx1 = "" Or dx1 = Nothing Then
                Response.Cookies("error").Value = LocRM.GetString("gzcw")
                Response.Redirect("../error.aspx")
                Exit Sub
            End If

            Dim ari As New StringBuilder
            Dim lj1, lj2 As Byte
            ' lj1 is set to the comma position and Next then steps past it. For "1,3": lj1=1,
            ' lj2=2, kk=1; lj1 becomes 3, no further comma so lj2=4, kk=3; lj1 becomes 5 and the
            ' loop ends.
            For lj1 = 1 To Len(dx1)
                lj2 = InStr(lj1, dx1, ",")
                If lj2 = 0 Then lj2 = Len(dx1) + 1
                Dim kk = CType(Val(Mid(dx1, lj1, lj2 - lj1)), Byte)
                If kk = 0 Or kk > plocal Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    ari.Append(kk & ",")
                End If
                lj1 = lj2
            Next

            ' The keyword has "input" replaced by full-width letters and is URL-encoded, so any
            ' "&", "@" or "#" inside it cannot break the row format that Btnedit_Click splits on.
            If gz1 = 1 Then
                If Keyword1.Text = "" Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    strg1 = Left(ari.ToString, ari.Length - 1) & "&" & gz1 & "@" & Server.UrlEncode(Replace(Keyword1.Text, "input", "ｉｎｐｕｔ")) & "#"
                End If
            Else
                strg1 = Left(ari.ToString, ari.Length - 1) & "&" & gz1 & "#"
            End If
        End If

        ' Row 2 follows the same rules and encoding as row 1.
        If gz2 > 0 And gz2 < 4 Then
            Dim dx2 = Replace(QuestionNumbers2.Text, "，", ",")
            If dx2 = "" Or dx2 = Nothing Then
                Response.Cookies("error").Value = LocRM.GetString("gzcw")
                Response.Redirect("../error.aspx")
                Exit Sub
            End If

            Dim ari As New StringBuilder
            Dim lj1, lj2 As Byte
            For lj1 = 1 To Len(dx2)
                lj2 = InStr(lj1, dx2, ",")
                If lj2 = 0 Then lj2 = Len(dx2) + 1
                Dim kk = CType(Val(Mid(dx2, lj1, lj2 - lj1)), Byte)
                If kk = 0 Or kk > plocal Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    ari.Append(kk & ",")
                End If
                lj1 = lj2
            Next

            If gz2 = 1 Then
                If Keyword2.Text = "" Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    strg2 = Left(ari.ToString, ari.Length - 1) & "&" & gz2 & "@" & Server.UrlEncode(Replace(Keyword2.Text, "input", "ｉｎｐｕｔ")) & "#"
                End If
            Else
                strg2 = Left(ari.ToString, ari.Length - 1) & "&" & gz2 & "#"
            End If
        End If

        ' Row 3 follows the same rules and encoding as row 1.
        If gz3 > 0 And gz3 < 4 Then
            Dim dx3 = Replace(QuestionNumbers3.Text, "，", ",")
            If dx3 = "" Or dx3 = Nothing Then
                Response.Cookies("error").Value = LocRM.GetString("gzcw")
                Response.Redirect("../error.aspx")
                Exit Sub
            End If

            Dim ari As New StringBuilder
            Dim lj1, lj2 As Byte
            For lj1 = 1 To Len(dx3)
                lj2 = InStr(lj1, dx3, ",")
                If lj2 = 0 Then lj2 = Len(dx3) + 1
                Dim kk = CType(Val(Mid(dx3, lj1, lj2 - lj1)), Byte)
                If kk = 0 Or kk > plocal Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    ari.Append(kk & ",")
                End If
                lj1 = lj2
            Next

            If gz3 = 1 Then
                If Keyword3.Text = "" Then
                    Response.Cookies("error").Value = LocRM.GetString("gzcw")
                    Response.Redirect("../error.aspx")
                    Exit Sub
                Else
                    strg3 = Left(ari.ToString, ari.Length - 1) & "&" & gz3 & "@" & Server.UrlEncode(Replace(Keyword3.Text, "input", "ｉｎｐｕｔ")) & "#"
                End If
            Else
                strg3 = Left(ari.ToString, ari.Length - 1) & "&" & gz3 & "#"
            End If
        End If

        '将类型由小到大排列
        If gz1 > gz2 Then
            Dim lji As Byte
            lji = gz1
            gz1 = gz2
            gz2 = lji
            Dim LJSTR As String
            LJSTR = strg1
            strg1 = strg2
            strg2 = LJSTR
        End If
        If gz1 > gz3 Then
            Dim lji As Byte
            lji = gz1
            gz1 = gz3
            gz3 = lji
            Dim LJSTR As String
            LJSTR = strg1
            strg1 = strg3
            strg3 = LJSTR
        End If
        If gz2 > gz3 Then
            Dim lji As Byte
            lji = gz2
            gz2 = gz3
            gz3 = lji
            Dim LJSTR As String
            LJSTR = strg2
            strg2 = strg3
            strg3 = LJSTR
        End If

        ' An unset row string is Nothing, which VB concatenates as empty text.
        strg = strg1 & strg2 & strg3

        '-----------------------------------------------------------------------
        Dim sqlin = True

        ' Without an "adr" cookie nothing is saved.
        Dim com = Request.Cookies("adr").Value
        If com = "" Then Exit Sub
        ' Request("Tbmode") searches the query string, the form, the cookies and the server
        ' variables, in that order.
        Select Case Request("Tbmode")
            ' dbo.[insertst2] stores the question and returns its new id in @stid.
            Case "insert"
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[insertst2]"
                SqlCommand1.CommandType = CommandType.StoredProcedure

                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = imac

                SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@timu").Value = strnr

                SqlCommand1.Parameters.Add("@rule", SqlDbType.VarChar, 1000)
                SqlCommand1.Parameters("@rule").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@rule").Value = strg.ToString

                SqlCommand1.Parameters.Add("@kuohao", SqlDbType.Int)
                SqlCommand1.Parameters("@kuohao").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@kuohao").Value = plocal

                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
                SqlConnection1.Open()

                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                ' The extra parentheses around strfz make VB pass a copy, so strfz keeps its value
                ' whatever appendtest does with the argument. If appendtest returns False,
                ' dbo.deletest2 removes the row just inserted and sqlin stops the preview refresh.
                Dim idofst As Long = SqlCommand1.Parameters("@stid").Value
                Dim exru As New examrule
                If exru.appendtest(SqlConnection1, com, imac, idofst, (strfz), 2) = False Then
                    SqlCommand1.Parameters.Clear()
                    SqlCommand1.CommandText = "dbo.deletest2"
                    SqlCommand1.CommandType = CommandType.StoredProcedure

                    SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                    SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@sjid").Value = imac

                    SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                    SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@stid").Value = idofst

                    SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                    SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString

                    SqlConnection1.Open()
                    SqlCommand1.ExecuteNonQuery()
                    SqlConnection1.Close()
                    sqlin = False
                Else
                    ' On success the new id becomes the current stid for later edits and deletes.
                    Response.Cookies("adr").Value = com
                    Response.Cookies("stid").Value = idofst
                End If

            ' The update targets the stid kept in the cookie, not a posted value.
            Case "edit"
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[updatest2]"
                SqlCommand1.CommandType = CommandType.StoredProcedure

                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = imac

                SqlCommand1.Parameters.Add("@rule", SqlDbType.VarChar, 1000)
                SqlCommand1.Parameters("@rule").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@rule").Value = strg.ToString

                SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
                SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value

                SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@timu").Value = strnr

                SqlCommand1.Parameters.Add("@kuohao", SqlDbType.Int)
                SqlCommand1.Parameters("@kuohao").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@kuohao").Value = plocal

                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                ' Scores are rewritten through updatepoint only when the normalised list differs
                ' from the one saved in the "point" cookie.
                If strfz <> Request.Cookies("point").Value Then
                    Dim exru As New examrule
                    exru.updatepoint(SqlConnection1, com, imac, strfz, False)
                End If
        End Select
        ' The "point" cookie is updated on every path here, including an insert that was rolled
        ' back.
        Response.Cookies("point").Value = strfz

        If sqlin Then
            Dim exru As New examrule
            ' The preview is rebuilt from the submitted text, rule string and scores.
            Lblep.Text = exru.typetest2(com, strnr, strg.ToString, strfz)
        End If
    End Sub

    ''' <summary>
    ''' Sends the user to upyq.aspx.
    ''' </summary>
    Private Sub Btnxg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifyButton.Click
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' Fills the three rule rows back from the stored rule string, which is read from column 1 of
    ''' dbo.[selectst2] using the stid and paperid cookies.
    ''' </summary>
    Private Sub Btnedit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SqlCommand1.Parameters.Clear()
        SqlCommand1.CommandText = "dbo.[selectst2]"
        SqlCommand1.CommandType = CommandType.StoredProcedure

        SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
        SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
        SqlCommand1.Parameters("@stid").Value = Request.Cookies("stid").Value

        SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
        SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
        SqlCommand1.Parameters("@sjid").Value = Request.Cookies("paperid").Value


        SqlConnection1.Open()
        Dim myReader As SqlDataReader = SqlCommand1.ExecuteReader
        If myReader.Read Then
            Dim str As String

            Try
                str = myReader.GetSqlString(1).Value
            Catch ex As System.Data.SqlTypes.SqlNullValueException
                str = ""
            End Try

            ' Splits the string on "#". For "1,2&1@abc#3&2": the first part gives numbers "1,2",
            ' type 1 and keyword "abc"; the second has no "@", so thiskeya becomes wc+1 and it
            ' gives numbers "3" and type 2. A fourth part stops the loop.
            Dim p As Int16 = 1
            Dim strl As Int16
            strl = Len(str)
            Dim jstime As Int16 = 0
            While p <= strl
                Dim strx As Int16
                ' The search starts at p+1, so a "#" at the start of a part is taken into that
                ' part rather than ending it.
                strx = InStr(p + 1, str, "#")
                If strx = 0 Then strx = strl + 1
                Dim processd As String = Mid(str, p, strx - p)
                p = strx + 1
                jstime += 1

                Dim wc As Int16 = Len(processd)
                Dim thiskey As Int16 = InStr(processd, "&")
                Dim thiskeya As Int16 = InStr(processd, "@")
                If thiskeya = 0 Then thiskeya = wc + 1

                Dim thiszt As String = Left(processd, thiskey - 1)
                ' The text between "&" and "@" (or the end of the part) is converted implicitly to
                ' a Byte rule type.
                Dim thisgz As Byte = Mid(processd, thiskey + 1, thiskeya - thiskey - 1)
                Dim kq As String
                If thisgz = 1 Then
                    ' Only type 1 has a keyword; it is URL-decoded to reverse the encoding applied
                    ' when the rule was saved.
                    kq = Server.UrlDecode(Mid(processd, thiskeya + 1, wc - thiskeya))
                End If
                Select Case jstime
                    Case 1
                        ' The current item is deselected first, because a DropDownList allows only
                        ' one selected item.
                        RuleType1List.SelectedItem.Selected() = False
                        RuleType1List.Items.FindByValue(thisgz).Selected() = True
                        If thisgz = 1 Then
                            Keyword1.Text = kq & ""
                        End If
                        QuestionNumbers1.Text = thiszt
                    Case 2
                        RuleType2List.SelectedItem.Selected() = False
                        RuleType2List.Items.FindByValue(thisgz).Selected() = True
                        If thisgz = 1 Then
                            Keyword2.Text = kq & ""
                        End If
                        QuestionNumbers2.Text = thiszt
                    Case 3
                        RuleType3List.SelectedItem.Selected() = False
                        RuleType3List.Items.FindByValue(thisgz).Selected() = True
                        If thisgz = 1 Then
                            Keyword3.Text = kq & ""
                        End If
                        QuestionNumbers3.Text = thiszt
                    Case Else
                        Exit While
                End Select
            End While
            ' The scores come from the "point" cookie, not from the database row.
            TextBoxfz.Text = Request.Cookies("point").Value
            SqlConnection1.Close()

        End If
        SqlConnection1.Close()

    End Sub

    ''' <summary>
    ''' Deletes the current question through examrule.delTest; it needs a non-empty adr and non-zero
    ''' paperid and stid.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim com = Request.Cookies("adr").Value
        If com = "" Then Exit Sub

        Dim imac As Long = CType(Request.Cookies("paperid").Value, Long)
        If imac = 0 Then Exit Sub

        Dim idofst As Long = CType(Request.Cookies("stid").Value, Long)
        If idofst = 0 Then Exit Sub

        Dim exru As New examrule

        ' The length of com is compared before and after delTest; if it shrank, the user goes to
        ' editpaper.htm, otherwise back to sbjsj.aspx with adr in the query string.
        Dim wcx As Integer = Len(com)
        exru.delTest(SqlConnection1, Customer.Tables("Users").Rows(0)("id").ToString, com, imac, idofst, 2)
        Dim dqwc As Integer = Len(com)
        If dqwc < wcx Then
            Response.Redirect("editpaper.htm")
            Exit Sub
        End If
        Response.Cookies("adr").Value = com
        Response.Redirect("sbjsj.aspx?adr=" + com)

    End Sub

    ''' <summary>
    ''' Applies the single score typed in PointsBox through updatepoint, with True as its last
    ''' argument where the submit path passes False, then keeps that score in the "point" cookie.
    ''' </summary>
    Private Sub Btnupp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdatePointsButton.Click
        Dim imac As Long = CType(Request.Cookies("paperid").Value, Long)
        Dim com As String = Request.Cookies("adr").Value

        ' Val reads only the leading number; a zero score or a zero paperid exits without
        ' updating.
        Dim idofth As Single = CType(Val(PointsBox.Text), Single)
        If idofth = 0 Or imac = 0 Then Exit Sub

        Dim exru As New examrule
        exru.updatepoint(SqlConnection1, com, imac, idofth, True)
        Response.Cookies("point").Value = idofth
    End Sub

    ''' <summary>
    ''' Asks examrule.autoGenerate for up to GenerateCountBox items at the chosen difficulty and
    ''' shows the returned count in span1.
    ''' </summary>
    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        Dim cjtx As String = DifficultyList.SelectedItem.Value
        Dim idofth As Single
        Dim com As String
        Dim suittm As Byte = Val(GenerateCountBox.Text)
        Dim newid As Long
        If suittm = 0 Then Exit Sub
        Dim imac As Long = CType(Request.Cookies("paperid").Value, Long)
        If imac = 0 Then Exit Sub

        Dim exru As New examrule
        Dim contm As Integer
        ' Val stops at the first comma, so a score list "2,3" gives a single score of 2 here.
        idofth = CType(Val(TextBoxfz.Text), Single)
        If idofth = 0 Then
            Dim cok As New HttpCookie("error")
            cok.Value = LocRM.GetString("fzw0")
            Response.Cookies.Add(cok)
            Response.Redirect("../error.aspx", True)
        Else
            com = Request.Cookies("adr").Value
            ' newid is passed still holding its default value of 0.
            contm = exru.autoGenerate(SqlConnection1, com, imac, 2, suittm, cjtx, idofth, newid)
            span1.InnerHtml = LocRM.GetString("csl") & contm & LocRM.GetString("dst")
        End If
    End Sub

    ''' <summary>
    ''' Deletes the whole item set named by the "adr" cookie for this paper and the current user,
    ''' then returns to editpaper.htm.
    ''' </summary>
    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim com = Request.Cookies("adr").Value
        Dim imac As Long = CType(Request.Cookies("paperid").Value, Long)

        If com = "" Or imac = 0 Then Exit Sub

        Dim exru As New examrule
        exru.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0)("id").ToString, com, imac)

        Response.Redirect("editpaper.htm")
    End Sub
End Class
