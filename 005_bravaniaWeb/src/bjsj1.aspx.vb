Imports System.Web

''' <summary>
''' Code-behind for a teacher-only page that edits one multiple-choice question of a paper. The
''' paper id comes from the "paperid" cookie, and the question id, theme, score and "adr" value come
''' from the query string on the first request. The first request loads the paper title and the
''' question row through stored procedures, renders the question through vb.examrule.typetest0, and
''' stores adr, stid, theme and point in cookies. Postbacks read those cookies back: submit inserts
''' or updates the question, and the other buttons delete, rescore, auto-generate or delete a theme
''' through examrule. Every database call goes through the shared SqlConnection1/SqlCommand1 pair,
''' so each use clears the parameters and opens and closes the connection itself.
''' </summary>
Public Class PaperEditPage2
    Inherits PageBase


#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand1
        '
        Me.SqlCommand1.Connection = Me.SqlConnection1

    End Sub

    ''' <summary>
    ''' Init runs before Load, so SqlConnection1 and SqlCommand1 exist by the time Page_Load sets
    ''' the connection string and any click handler uses them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将所有的客户端脚本的初始化工作放到此方法中。以支持设计器
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Built in Page_Load after the thread UI culture is set, so GetString returns the localized
    ''' text for the user's language. Every error message written to the "error" cookie is read from
    ''' it.
    ''' </summary>
    Protected _resources As System.Resources.ResourceManager

    ''' <summary>
    ''' Shared by Page_Load, IsPaperAuthor and every handler, and passed into the examrule methods.
    ''' Its connection string is assigned only in Page_Load, which runs before the postback click
    ''' handlers.
    ''' </summary>
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Protected WithEvents Dropdownlist1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Textbox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents ThemeDropDown As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Textbox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxfz As System.Web.UI.WebControls.TextBox
    Protected WithEvents span1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Lbltitle As System.Web.UI.WebControls.Label
    Protected WithEvents UpdateScoreButton As System.Web.UI.WebControls.Button
    Protected WithEvents Lbltimu As System.Web.UI.WebControls.Label
    Protected WithEvents EditButton As System.Web.UI.WebControls.Button
    Protected WithEvents Btndeltheme As System.Web.UI.WebControls.Button
    Protected WithEvents Btndel As System.Web.UI.WebControls.Button
    Protected WithEvents QuestionCountBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Btncreat As System.Web.UI.WebControls.Button
    Protected WithEvents UpdateScoreBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Lblep As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Reused for every stored procedure call. Each use starts with Parameters.Clear, because
    ''' earlier parameters would otherwise be sent to the next procedure.
    ''' </summary>
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand

    ''' <summary>
    ''' Load runs on every request, including postbacks, so the teacher check and the
    ''' paper-ownership check also guard each button handler below.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Buffer = True
        ' A past absolute expiry, zero Expires and the no-cache headers make the browser fetch the
        ' page again instead of showing a stale copy of the question.
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")

        '设置本页区域语言
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        ' The UI culture must be set before the ResourceManager lookups below, because GetString
        ' resolves against CurrentUICulture.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        _resources = New System.Resources.ResourceManager("strings", GetType(PaperEditPage2).Assembly)

        ' The connection created in InitializeComponent has no connection string, so this
        ' assignment must come before any Open call.
        SqlConnection1.ConnectionString = CType(Application("cntstr"), String)
        '判断是否教师
        Dim Teacher As Boolean
        ' The teacher flag is the first character of the user's "zjgl" field. If the Users table
        ' is not available, the redirect to logon ends the response.
        Try
            Teacher = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If Teacher Then
            ' On postback the paperid cookie is checked again, because it could differ from the
            ' one checked on the first load. Val turns a non-numeric value into 0, which skips the
            ' check here, and the handlers then exit on paperid 0 themselves.
            If Page.IsPostBack Then
                Dim paperCookie As HttpCookie = Request.Cookies("paperid")
                If Not paperCookie Is Nothing Then
                    Dim postedPaperId As Long = CLng(Val(paperCookie.Value))
                    If postedPaperId <> 0 AndAlso Not IsPaperAuthor(postedPaperId) Then
                        Dim ck As New HttpCookie("error")
                        ck.Value = _resources.GetString("wqxgsj")
                        Response.Cookies.Add(ck)
                        Response.Redirect("../error.aspx", True)
                    End If
                End If
            End If
            ' First request only: load and render the question. Postbacks rely on the cookies
            ' written at the end of this block.
            If Not Page.IsPostBack = True Then

                Dim stid As Long, paperid As Long, theme As String

                ' A paperid of 0 stops loading silently, and the labels stay empty.
                paperid = CLng(Request.Cookies("paperid").Value)
                If paperid = 0 Then
                    Exit Sub
                End If

                '检查权限
                If Not IsPaperAuthor(paperid) Then
                    Dim ck As New HttpCookie("error")
                    ck.Value = _resources.GetString("wqxgsj")
                    Response.Cookies.Add(ck)
                    Response.Redirect("../error.aspx", True)
                End If


                '读取试卷题目
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.sjtitle"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@title", SqlDbType.NVarChar, 50)
                SqlCommand1.Parameters("@title").Direction = ParameterDirection.Output
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()
                ' Output parameters are filled after ExecuteNonQuery returns, so reading @title
                ' after Close is fine.
                Lbltitle.Text = SqlCommand1.Parameters("@title").Value

                ' CLng of a missing "t" value gives 0. The theme text is HTML-encoded before it is
                ' shown, because it comes straight from the query string.
                stid = CLng(Request.QueryString("t"))
                theme = Request.QueryString("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(theme)

                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[selectst1]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = stid
                Response.Cookies("stid").Value = stid
                SqlConnection1.Open()
                Dim reader As SqlClient.SqlDataReader
                reader = SqlCommand1.ExecuteReader()
                Dim adr As String = Request.QueryString("adr")
                ' Columns 0–7 hold the question text, options a–f and the answer key. When no row
                ' comes back, the else branch calls typetest0 with every content argument empty.
                If reader.Read() Then

                    Dim nr, asw, bsw, csw, dsw, esw, fsw, answer As String
                    Dim point As Single
                    nr = reader.GetSqlString(0).Value
                    asw = reader.GetSqlString(1).Value
                    bsw = reader.GetSqlString(2).Value
                    ' Options c–f may be NULL. GetSqlString(i).Value throws on a NULL, and the
                    ' empty Catch then leaves that option and the ones after it as Nothing. For
                    ' example, a NULL in column 4 keeps csw and leaves dsw, esw and fsw as
                    ' Nothing.
                    Try
                        csw = reader.GetSqlString(3).Value
                        dsw = reader.GetSqlString(4).Value
                        esw = reader.GetSqlString(5).Value
                        fsw = reader.GetSqlString(6).Value
                    Catch

                    End Try
                    answer = reader.GetSqlString(7).Value
                    ' The score comes from query value "p". It is stored in the "point" cookie so
                    ' SubmitButton_Click can tell whether it changed.
                    point = CSng(Request.QueryString("p"))

                    Dim rule As New vb.examrule

                    '写入cookie
                    Response.Cookies("point").Value = CStr(point)

                    Lblep.Text = rule.typetest0(adr, nr, asw, bsw, csw, dsw, esw, fsw, answer, CStr(point))

                Else
                    Dim rule As New vb.examrule

                    Lblep.Text = rule.typetest0(adr, "", "", "", "", "", "", "", "", "")
                End If

                ' The reader must be closed before the connection it reads from.
                reader.Close()
                SqlConnection1.Close()


                '写入cookie
                Response.Cookies("adr").Value = adr
                ' "tx" is set to 1, the same value passed as the last argument to appendtest,
                ' delTest and autoGenerate in this page.
                Response.Cookies("tx").Value = 1
                Response.Cookies("theme").Value = theme
                Response.Cookies("stid").Value = stid


            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    Private Function IsPaperAuthor(ByVal paperid As Long) As Boolean
        Dim authorid As String
        SqlCommand1.Parameters.Clear()
        SqlCommand1.CommandText = "dbo.[sjzz]"
        SqlCommand1.CommandType = CommandType.StoredProcedure
        SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
        SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
        SqlCommand1.Parameters("@sjid").Value = paperid
        SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
        SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Output
        SqlConnection1.Open()
        SqlCommand1.ExecuteNonQuery()
        SqlConnection1.Close()
        ' ToString turns a DBNull output into an empty string instead of throwing.
        authorid = SqlCommand1.Parameters("@zz").Value.ToString
        Return authorid = Customer.Tables("Users").Rows(0).Item("id").ToString
    End Function

    ''' <summary>
    ''' Validates the posted form in a fixed order: text, options a and b, key, then score. Each
    ''' failure stores a localized message in the "error" cookie, and the redirect with endResponse
    ''' True stops the handler.
    ''' </summary>
    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click


        Dim choice As Boolean = True
        Dim adr As String
        ' Val returns 0 for a missing or non-numeric cookie value, so the handler quietly does
        ' nothing.
        Dim paperid As Long = Val(Request.Cookies("paperid").Value)
        If paperid = 0 Then
            Exit Sub
        End If
        Dim nr As String = Request.Form("tbnr")
        Dim asw As String
        Dim bsw As String
        Dim csw As String
        Dim dsw As String
        Dim esw As String
        Dim fsw As String

        '检查题目
        If nr = "" Then
            Dim ck As New HttpCookie("error")
            ck.Value = _resources.GetString("stnr")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
        End If
        '检查答案
        asw = Request.Form("tbnra")
        bsw = Request.Form("tbnrb")
        If asw = "" Or bsw = "" Then
            Dim ck As New HttpCookie("error")
            ck.Value = _resources.GetString("abxx")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
        End If

        csw = Request.Form("tbnrc")
        dsw = Request.Form("tbnrd")
        esw = Request.Form("tbnre")
        fsw = Request.Form("tbnrf")

        ' Checked boxes sharing the name "key" post as a comma-joined value, so "A,C" becomes
        ' "AC". The result is sent as VarChar(6), one character per option a–f.
        Dim key As String = Replace(Request.Form("key"), ",", "")
        If key = "" Then
            Dim ck As New HttpCookie("error")
            ck.Value = _resources.GetString("srkey")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
        End If

        '检查分值
        Dim fz As Single = Val(TextBoxfz.Text)
        If fz = 0 Then
            Dim ck As New HttpCookie("error")
            ck.Value = _resources.GetString("fzw0")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
        End If


        ' adr is checked only after the form validation, so input errors are reported even when
        ' the adr cookie is empty.
        adr = Request.Cookies("adr").Value
        If adr = "" Then
            Exit Sub
        End If

        ' The hidden field Tbmode chooses the action. Any other value writes nothing to the
        ' database but still updates the point cookie and re-renders below.
        Select Case Request.Form("Tbmode")
            Case "insert"
                SqlCommand1.Parameters.Clear()

                SqlCommand1.CommandText = "dbo.[insertst1]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@timu").Value = nr
                SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@a").Value = asw
                SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@b").Value = bsw
                SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@c").Value = csw
                SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@d").Value = dsw
                SqlCommand1.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@e").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@e").Value = esw
                SqlCommand1.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@f").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@f").Value = fsw
                SqlCommand1.Parameters.Add("@key", SqlDbType.VarChar, 6)
                SqlCommand1.Parameters("@key").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@key").Value = key
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                ' insertst1 returns the new question id in @stid, which appendtest then uses.
                Dim stid As Long = SqlCommand1.Parameters("@stid").Value
                Dim rule As New vb.examrule
                ' If appendtest returns False, the just-inserted question is deleted again with
                ' the same paper id, question id and current user id. choice is then cleared so
                ' the form is not re-rendered with the rejected data.
                If Not rule.appendtest(SqlConnection1, adr, paperid, stid, CStr(fz), 1) Then
                    SqlCommand1.Parameters.Clear()
                    SqlCommand1.CommandText = "dbo.deletest1"
                    SqlCommand1.CommandType = CommandType.StoredProcedure
                    SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                    SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@sjid").Value = paperid
                    SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                    SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@stid").Value = stid
                    SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                    SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Input
                    SqlCommand1.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
                    SqlConnection1.Open()
                    SqlCommand1.ExecuteNonQuery()
                    SqlConnection1.Close()

                    choice = False
                Else
                    ' Storing the new stid means a later "edit" submit updates this question
                    ' instead of inserting another one.
                    Response.Cookies("adr").Value = adr
                    Response.Cookies("stid").Value = stid
                End If


            Case "edit"
                SqlCommand1.Parameters.Clear()

                SqlCommand1.CommandText = "dbo.[updatest1]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
                SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
                ' The question to update comes from the "stid" cookie written on the first load or
                ' after an insert. The key is passed as @da here instead of @key.
                SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value
                SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@timu").Value = nr
                SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@a").Value = asw
                SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@b").Value = bsw
                SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@c").Value = csw
                SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@d").Value = dsw
                SqlCommand1.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@e").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@e").Value = esw
                SqlCommand1.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                SqlCommand1.Parameters("@f").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@f").Value = fsw
                SqlCommand1.Parameters.Add("@da", SqlDbType.VarChar, 6)
                SqlCommand1.Parameters("@da").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@da").Value = key

                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                ' The cookie string is converted to a number for the comparison, so a cookie "2"
                ' and a score of 2 count as equal and updatepoint is skipped.
                If fz <> Request.Cookies("point").Value Then

                    Dim rule As New vb.examrule
                    rule.updatepoint(SqlConnection1, adr, paperid, fz, False)
                End If

        End Select

        '写入cookies
        Response.Cookies("point").Value = fz


        ' The preview is rebuilt from the posted values, not re-read from the database.
        If choice Then
            Dim rule As New vb.examrule
            Me.Lblep.Text = rule.typetest0(adr, nr, asw, bsw, csw, dsw, esw, fsw, key, CStr(fz))
        End If
    End Sub

    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' Every cookie it needs is checked first, and a missing value (empty adr, or 0 for either id)
    ''' exits without deleting anything.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click

        Dim adr As String = Request.Cookies("adr").Value
        If adr = "" Then
            Exit Sub
        End If

        Dim paperid As Long = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then
            Exit Sub
        End If

        Dim stid As Long = CLng(Request.Cookies("stid").Value)
        If stid = 0 Then
            Exit Sub
        End If

        Dim rule As New vb.examrule

        ' Strings are immutable, so len2 can differ from len1 only if delTest takes adr by
        ' reference and replaces it. A shorter adr sends the user to editpaper.htm. Otherwise the
        ' (possibly changed) adr is stored and the theme page is reloaded with it.
        Dim len1, len2 As Integer
        len1 = Len(adr)

        rule.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, paperid, stid, 1)

        len2 = Len(adr)
        If len2 < len1 Then
            Response.Redirect("editpaper.htm")
        Else
            Response.Cookies("adr").Value = adr
            Response.Redirect("sbjsj.aspx?adr=" & adr)
        End If
    End Sub


    ''' <summary>
    ''' Rescoring uses UpdateScoreBox and passes True as the last updatepoint argument, where the
    ''' per-question path in SubmitButton_Click passes False. A zero or non-numeric score, or
    ''' paperid 0, exits without any change.
    ''' </summary>
    Private Sub UpdateScoreButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateScoreButton.Click
        Dim paperid As Long = CLng(Request.Cookies("paperid").Value)
        Dim adr As String = Request.Cookies("adr").Value
        Dim point As Single = CSng(Val(UpdateScoreBox.Text))
        If point = 0 Or paperid = 0 Then
            Exit Sub
        End If
        Dim rule As New vb.examrule
        rule.updatepoint(SqlConnection1, adr, paperid, point, True)

        Response.Cookies("point").Value = point
    End Sub

    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        ' The selected theme value is later converted with CByte, so it must be numeric in the
        ' range 0–255.
        Dim nd As String = ThemeDropDown.SelectedItem.Value
        ' Assigning the Val result to a Byte rounds it (2.5 becomes 2), and values outside 0–255
        ' raise an overflow exception. A count of 0 exits silently.
        Dim zdsl As Byte = Val(QuestionCountBox.Text)
        If zdsl = 0 Then
            Exit Sub
        End If
        Dim paperid As Long = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then
            Exit Sub
        End If

        Dim rule As New vb.examrule
        ' A zero score is reported on the error page, unlike a zero count or paperid, which exit
        ' silently.
        Dim fz As Single = Val(TextBoxfz.Text)
        If fz = 0 Then
            Dim ck As New HttpCookie("error")
            ck.Value = _resources.GetString("fzw0")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
        End If

        Dim adr As String = Request.Cookies("adr").Value
        Dim cun As Long
        Dim i As Integer

        ' autoGenerate returns the count shown in span1 between the "csl" and "dst" resource
        ' strings. cun starts at 0 and is passed in as the last argument.
        i = rule.autoGenerate(SqlConnection1, adr, CLng(paperid), 1, CByte(zdsl), CByte(nd), CSng(fz), cun)
        Me.span1.InnerHtml = _resources.GetString("csl") & i & _resources.GetString("dst")

    End Sub

    ''' <summary>
    ''' Exits if either cookie is missing. Otherwise it deletes through examrule with the current
    ''' user's id and always goes back to editpaper.htm.
    ''' </summary>
    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim adr As String = Request.Cookies("adr").Value
        Dim paperid As Long = CLng(Request.Cookies("paperid").Value)
        If adr = "" Or paperid = 0 Then
            Exit Sub
        End If

        Dim rule As New vb.examrule
        rule.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, paperid)

        Response.Redirect("editpaper.htm")

    End Sub
End Class
