Imports System.Web

''' <summary>
''' Page for viewing, adding, editing, deleting and auto-generating type 8 questions in one paper.
''' Cookies carry the state between requests: paperid picks the paper, adr carries the position
''' string, and stid names the current question. Page_Load writes adr, stid, tx, theme and point so
''' the button handlers can read them on postback.
''' </summary>
Public Class PaperQuestionPage2
    Inherits PageBase
    ''' <summary>
    ''' Built fresh in each Page_Load over the "strings" resources. The click handlers use it for
    ''' localized error and status text, which works because Load always runs before postback
    ''' events.
    ''' </summary>
    Protected LocalResources As System.Resources.ResourceManager
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlCommand1.Connection = Me.SqlConnection1
    End Sub
    ''' <summary>
    ''' Runs InitializeComponent in Init so SqlConnection1 and SqlCommand1 exist before Page_Load
    ''' sets the connection string. All handlers reuse this one command, clearing its parameters
    ''' before each call.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These headers stop the browser and proxies from caching the page, so going back
        ' re-requests it and does not show stale question data.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        ' Formatting and resource lookups follow the user's language, so LocalResources.GetString
        ' returns text in that language.
        Threading.Thread.CurrentThread.CurrentCulture = _
        System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = _
             New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", _
                             GetType(PaperQuestionPage2).Assembly)
        ' The connection string comes from Application state under "cntstr".
        SqlConnection1.ConnectionString = Application("cntstr")
        Dim tag As Boolean
        Try
            ' Access is granted only when the first character of the user's zjgl field is "T". If
            ' the Customer data is missing, the NullReferenceException sends the user to
            ' logon.aspx.
            tag = (Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T")
        Catch ex As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        ' A user who is signed in but lacks the "T" flag is sent to ../Default.aspx.
        If tag Then
            ' The display setup runs only on the first GET, because postbacks keep the label
            ' values in view state.
            If IsPostBack = False Then
                Dim paperid As Long
                Dim adr As String
                Dim tm As String
                ' A paperid of 0 means no paper is selected, so the page stays empty.
                paperid = CLng(Request.Cookies("paperid").Value)
                If paperid = 0 Then Exit Sub
                SqlCommand1.Parameters.Clear()
                ' This is the same owner check as RequirePaperOwner: sjzz returns the paper's
                ' owner in @zz, which is compared with the current user's id as text.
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
                Dim zz As String
                zz = SqlCommand1.Parameters("@zz").Value.ToString
                If zz <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
                    Dim errcook As New HttpCookie("error")
                    errcook.Value = LocalResources.GetString("wqxgsj")
                    Response.Cookies.Add(errcook)
                    ' Passing True ends the response, so none of the later queries run for a user
                    ' who is not the owner.
                    Response.Redirect("../error.aspx", True)
                End If
                SqlCommand1.Parameters.Clear()
                ' sjtitle returns the paper title through @title, which fills Lbltitle.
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
                Lbltitle.Text = SqlCommand1.Parameters("@title").Value
                Dim stid As Long
                ' The question id comes from query key "t", and the question text from key "e".
                ' The text is HTML-encoded before display because it comes straight from the URL.
                stid = CLng(Request.QueryString.Get("t"))
                tm = Request.QueryString.Get("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(tm)
                SqlCommand1.Parameters.Clear()
                ' selectst8 reads the stored content of question stid in this paper.
                SqlCommand1.CommandText = "dbo.[selectst8]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = stid
                Response.Cookies("stid").Value = stid
                SqlConnection1.Open()
                ' SequentialAccess requires columns to be read in order; only column 0 is read
                ' here.
                Dim theme As SqlClient.SqlDataReader = SqlCommand1.ExecuteReader(CommandBehavior.SequentialAccess)
                adr = Request.QueryString.Get("adr")
                ' When no row exists, typetest8 still renders, using empty content, so the label
                ' is filled either way.
                If theme.Read Then
                    Dim content As String = theme.GetSqlString(0).Value
                    Dim exr As New vb.examrule
                    ' The point cookie is reset to 0 whenever stored content is shown.
                    Response.Cookies("point").Value = 0
                    Lblep.Text = exr.typetest8(adr, content)
                Else
                    Lblep.Text = (New vb.examrule).typetest8(adr, "")
                End If
                theme.Close()
                SqlConnection1.Close()
                ' These cookies carry the position, type 8, question text and question id into the
                ' Submit, Delete and Create handlers.
                Response.Cookies("adr").Value = adr
                Response.Cookies("tx").Value = 8
                Response.Cookies("theme").Value = tm
                Response.Cookies("stid").Value = stid
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    Private Sub RequirePaperOwner(ByVal paperid As Long)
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
        If SqlCommand1.Parameters("@zz").Value.ToString <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
            Dim errcook As New HttpCookie("error")
            errcook.Value = LocalResources.GetString("wqxgsj")
            Response.Cookies.Add(errcook)
            Response.Redirect("../error.aspx", True)
        End If
    End Sub

    ''' <summary>
    ''' Saves the question text posted in tbnr. Form field Tbmode chooses the path: "insert" creates
    ''' a question and links it at adr, and "edit" updates the question named by the stid cookie.
    ''' Any other mode changes nothing in the database but still re-renders the preview.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim paperid As Long
        Dim adr As String
        Dim flg As Boolean
        ' Val turns a non-numeric cookie into 0, which the next line treats as "no paper".
        paperid = Val(Request.Cookies("paperid").Value)
        If paperid = 0 Then Exit Sub
        RequirePaperOwner(paperid)
        Dim tm As String
        tm = Request.Form("tbnr")
        ' Empty question text is refused with the localized "stnr" error.
        If tm = "" Then
            Dim errcook As New HttpCookie("error")
            errcook.Value = LocalResources.GetString("stnr")
            Response.Cookies.Add(errcook)
            Response.Redirect("../error.aspx", True)
        End If
        ' flg says whether the preview is rebuilt at the end. It is cleared only when an insert is
        ' rolled back.
        flg = True
        adr = Request.Cookies("adr").Value
        If adr = "" Then Exit Sub
        Dim fax As String
        fax = Request.Form("Tbmode")
        ' insertst8 returns the new id in @stid. appendtest then places that id into adr with
        ' arguments 0 and 8. If placing fails, deletest8 removes the new row so no unplaced
        ' question is left behind.
        If fax = "insert" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[insertst8]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = paperid
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NText)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = tm
            SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            Dim stid As Long
            stid = SqlCommand1.Parameters("@stid").Value
            If Not (New vb.examrule).appendtest(SqlConnection1, adr, paperid, stid, 0, 8) Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.deletest8"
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
                flg = False
            Else
                ' After a successful insert, the cookies point at the new question, so a later
                ' edit or delete targets it.
                Response.Cookies("adr").Value = adr
                Response.Cookies("stid").Value = stid
            End If
        ElseIf fax = "edit" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[updatest8]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = paperid
            SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
            SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NText)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = tm
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
        End If
        Response.Cookies("point").Value = 0
        If flg Then
            ' The preview is rebuilt from the submitted text rather than reread from the database.
            Lblep.Text = (New vb.examrule).typetest8(adr, tm)
        End If
    End Sub

    ''' <summary>
    ''' Redirects to upyq.aspx without touching any question data.
    ''' </summary>
    Private Sub Btnxg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' Deletes the current question. It needs nonzero adr, paperid and stid cookies and exits
    ''' silently if any is missing or 0. The user id is passed to delTest together with the position
    ''' and type 8.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim adr As String
        adr = Request.Cookies("adr").Value
        If adr = "" Then Exit Sub
        Dim paperid As Long
        paperid = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then Exit Sub
        Dim stid As Long
        stid = CLng(Request.Cookies("stid").Value)
        If stid = 0 Then Exit Sub
        Dim intMax As Integer
        Dim exr As New vb.examrule()
        ' The length of adr is recorded before delTest and compared after. The two can differ only
        ' if delTest changes adr through a ByRef parameter. A shorter adr goes to editpaper.htm;
        ' otherwise the user returns to sbjsj.aspx with adr both in the query string and saved in
        ' the cookie.
        intMax = Len(adr)
        exr.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, _
        adr, paperid, stid, 8)
        Dim intAlert As Integer
        intAlert = Len(adr)
        If (intAlert < intMax) Then
            Dim str As String = "editpaper.htm"
            Response.Redirect(str)
        Else
            Response.Cookies("adr").Value = adr
            Response.Redirect("sbjsj.aspx?adr=" + adr)
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only if wired elsewhere. It redirects to dmt.htm and ends
    ''' the response.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Response.Redirect("dmt.htm", True)
    End Sub

    ''' <summary>
    ''' Auto-generates questions for the paper after the owner check. autoGenerate8 returns a count,
    ''' which is shown between the localized "csl" and "dst" strings.
    ''' </summary>
    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        Dim adr As String
        Dim paperid As Long
        Dim avg As Byte
        ' Val then CByte parses the box. For example, "3.6" becomes 3.6 and rounds to 4. Empty
        ' text or letters give 0, which exits on the next line. A value above 255, such as "300",
        ' raises OverflowException.
        avg = CByte(Val(QuestionCountBox.Text))
        If avg = 0 Then Exit Sub
        paperid = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then Exit Sub
        RequirePaperOwner(paperid)
        Dim cnt As Integer
        Dim ert As New vb.examrule()
        Dim stid As Long
        adr = Request.Cookies("adr").Value
        cnt = ert.autoGenerate8(SqlConnection1, adr, paperid, avg, stid)
        span1.InnerHtml = LocalResources.GetString("csl") & cnt & LocalResources.GetString("dst")
    End Sub

    ''' <summary>
    ''' Removes the theme at adr for this paper, passing the user id to delTheme, then returns to
    ''' editpaper.htm. It needs both the adr and paperid cookies to be set. Since Or evaluates both
    ''' sides, both cookies are always read.
    ''' </summary>
    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim adr As String
        Dim paperid As Long
        adr = Request.Cookies("adr").Value
        paperid = CLng(Request.Cookies("paperid").Value)
        If adr = "" Or paperid = 0 Then Exit Sub
        Call (New vb.examrule).delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, paperid)
        Response.Redirect("editpaper.htm")
    End Sub
End Class
