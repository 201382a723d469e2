Imports System.Resources
Imports System.Globalization
Imports System.Globalization.CultureInfo
Imports System.Threading.Thread
Imports System.Data.SqlClient
Imports System.Web

Public Class PaperQuestionPage
    Inherits PageBase

    ''' <summary>
    ''' Created anew in every request by Page_Load. ASP.NET runs Page_Load before the button click
    ''' handlers on a postback, so every handler that reads an error or message string finds this
    ''' already set for the user's language.
    ''' </summary>
    Protected _localResources As ResourceManager

    Public Sub New()
        MyBase.New()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand1
        '
        Me.SqlCommand1.Connection = Me.SqlConnection1

    End Sub

    ''' <summary>
    ''' Builds SqlConnection1 and SqlCommand1 in the Init stage. Page_Load and all the click
    ''' handlers reuse that single command and connection, so they must exist before Load runs.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的。
        InitializeComponent()


    End Sub
    '进入页面，处理参数
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Buffer = True
        ' Sets the absolute expiry one day before the current time, so a request at noon is
        ' already stale as of noon the previous day. Together with the lines below, this keeps
        ' browsers and proxies from showing a cached copy of the editor.
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        '''''''''''''''''''set the language''''''''''''''''''

        System.Threading.Thread.CurrentThread.CurrentCulture = CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage())
        ' Every later GetString call, including the error texts placed in the "error" cookie,
        ' looks up keys in the "strings" resources of this assembly.
        _localResources = New ResourceManager("strings", GetType(PaperQuestionPage).Assembly)
        SqlConnection1.ConnectionString = Application("cntstr")
        
        Dim isValidated As Boolean
        Try
            ' The user is validated only when the first character of the zjgl column in the first
            ' Users row is "T". If reading it throws NullReferenceException, the user is sent to
            ' logon.aspx.
            isValidated = (Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T")
        Catch e1 As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try


        If isValidated Then
                ' Takes the paper id from the "paperid" cookie. A value of 0 leaves the page
                ' without content and skips the ownership check.
                Dim id As Long = CType(Request.Cookies("paperid").Value(), Long)
                If id = 0 Then Exit Sub
                Dim theme, adr As String
                Dim myreader As SqlDataReader
                ' Clears the parameters because the one SqlCommand1 is reused for each stored
                ' procedure. Without this, parameters left from an earlier call would be sent
                ' again.
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[sjzz]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = id
                SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Output
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                ' The output parameter @zz can be read only after ExecuteNonQuery has finished, so
                ' the value is taken after the connection is closed.
                SqlConnection1.Close()
                Dim zz As String
                zz = SqlCommand1.Parameters("@zz").Value.ToString
                ' Compares the @zz value that sjzz returns for the paper against the current
                ' user's id. A mismatch stores the localized "wqxgsj" text in the "error" cookie
                ' and ends the request with a redirect to the error page.
                If zz <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
                    Dim myerrorcookie As HttpCookie
                    myerrorcookie = New HttpCookie("error")
                    myerrorcookie.Value = _localResources.GetString("wqxgsj")
                    Response.Cookies.Add(myerrorcookie)
                    Response.Redirect("../error.aspx", True)
                End If
            ' Loading the title and the question happens only on the first GET. On a postback the
            ' labels keep their view state, and the click handlers then act on the cookies written
            ' here.
            If Not IsPostBack Then
                '由id获得paper的turetitle
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.sjtitle"
                ' The value 4 is CommandType.StoredProcedure.
                SqlCommand1.CommandType = 4
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = id
                SqlCommand1.Parameters.Add("@title", SqlDbType.NVarChar, 50)
                SqlCommand1.Parameters("@title").Direction = ParameterDirection.Output
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()
                Lbltitle.Text = CType(SqlCommand1.Parameters("@title").Value(), String)
                'e为择是否
                Dim tid As Long
                ' Query string "t" holds the question id and "e" the theme. The theme is
                ' HTML-encoded before it is shown, because it comes straight from the URL.
                tid = CType(Request.QueryString("t"), Long)
                theme = Request.QueryString("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(theme)
                '检查是否存在id，为真则放入，否则为零
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[selectst3]"
                SqlCommand1.CommandType = 4
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = id
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = tid
                ' The question id goes into the "stid" cookie. The edit branch of
                ' SubmitButton_Click and Btndel_Click read it back later.
                Response.Cookies("stid").Value = tid
                SqlConnection1.Open()
                ' The reader holds the connection open until the reader and the connection are
                ' closed after the preview is built.
                myreader = SqlCommand1.ExecuteReader()

                '由e获得adr为题目位置1，由stid产生点分，条目内容，关键字

                adr = Request.QueryString("adr")
                If myreader.Read Then

                    Dim onetest As String
                    Dim key As String
                    Dim point As Single
                    onetest = myreader.GetSqlString(0).Value
                    ' The boolean answer column is converted to its string form ("True" or
                    ' "False") before it is passed to typetest3.
                    key = myreader.GetSqlBoolean(1).Value
                    ' The score from query string "p" is saved in the "point" cookie.
                    ' SubmitButton_Click compares against it to decide whether updatepoint must be
                    ' called.
                    point = CType(Request.QueryString("p"), Single)
                    Response.Cookies("point").Value = point
                    Dim mytest3 As New vb.examrule
                    Lblep.Text = mytest3.typetest3(adr, onetest, key, point)
                Else
                    Dim mytest3 As New vb.examrule
                    ' When selectst3 returns no row, the preview is built from the address alone
                    ' with empty content, key and score. This is the state shown for a new
                    ' question.
                    Lblep.Text = mytest3.typetest3(adr, "", "", "")
                End If
                myreader.Close()
                SqlConnection1.Close()
                Response.Cookies("adr").Value = adr
                ' Question type 3 matches the literal 3 passed to appendtest, delTest and
                ' autoGenerate in the handlers below.
                Response.Cookies("tx").Value = 3
                Response.Cookies("theme").Value = theme
                Response.Cookies("stid").Value = tid
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Saves the form as a new question or as changes to the current one, depending on the hidden
    ''' Tbmode field. Validation failures put a localized message in the "error" cookie and redirect
    ''' to the error page.
    ''' </summary>
    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click

        Dim sjid As Long
        ' Val turns a missing or non-numeric cookie value into 0, and that exits without saving
        ' anything.
        sjid = CLng(Val(Request.Cookies("paperid").Value()))
        If sjid = 0 Then Exit Sub
        Dim timu As String
        timu = Request.Form("tbnr")

        If timu = "" Then
            Dim myerrorcookie As HttpCookie
            myerrorcookie = New HttpCookie("error")
            myerrorcookie.Value = _localResources.GetString("stnr")
            Response.Cookies.Add(myerrorcookie)
            Response.Redirect("../error.aspx", True)
        End If
        Dim key As String
        Dim point As Single
        key = Ddlselect.SelectedItem.Value
        ' Val reads the leading number, so "2.5" gives 2.5 and "abc" gives 0. A score of 0 counts
        ' as missing, because comparing a Single with Nothing compares it with zero.
        point = CType(Val(TextBoxfz.Text), Single)
        If point = Nothing Then
            Dim myerrorcookie As HttpCookie
            myerrorcookie = New HttpCookie("error")
            myerrorcookie.Value = _localResources.GetString("fzw0")
            Response.Cookies.Add(myerrorcookie)
            Response.Redirect("../error.aspx", True)
        End If
        ' xs stays True unless the new question cannot be appended at adr. Only then is the
        ' preview left unchanged.
        Dim xs As Boolean = True
        Dim adr As String = Request.Cookies("adr").Value
        If adr = "" Then Exit Sub
        Dim mode As String
        mode = Request.Form("Tbmode")
        ' A Tbmode value other than "insert" or "edit" writes nothing to the database but still
        ' refreshes the point cookie and the preview.
        If mode = "insert" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[insertst3]"
            SqlCommand1.CommandType = 4
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = sjid
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = timu
            SqlCommand1.Parameters.Add("@key", SqlDbType.Bit, 1)
            SqlCommand1.Parameters("@key").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@key").Value = key
            SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            Dim id As Long
            id = CType(SqlCommand1.Parameters("@stid").Value(), Long)
            Dim mytest3 As New vb.examrule
            ' If appendtest returns False, the row just inserted is removed again through
            ' deletest3, passing the current user's id. This keeps the paper from holding an
            ' orphaned question.
            If Not mytest3.appendtest(SqlConnection1, adr, sjid, id, point, 3) Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.deletest3"
                SqlCommand1.CommandType = 4
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = sjid
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = id
                SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()
                xs = False
            Else
                Response.Cookies("adr").Value = adr
                Response.Cookies("stid").Value = id
            End If
        ElseIf mode = "edit" Then
            '修改语句
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[updatest3]"
            SqlCommand1.CommandType = 4
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = sjid
            SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
            SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
            ' The question being edited is identified by the "stid" cookie that Page_Load or the
            ' last insert wrote.
            SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = timu
            SqlCommand1.Parameters.Add("@da", SqlDbType.Bit, 1)
            SqlCommand1.Parameters("@da").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@da").Value = key
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            ' updatepoint (last argument 0) runs only when the score entered differs from the
            ' score stored in the cookie. For example, changing 2 to 3 triggers it, while leaving
            ' 2 does not.
            If point <> CType(Request.Cookies("point").Value(), Double) Then
                Dim mytest As New vb.examrule
                mytest.updatepoint(SqlConnection1, adr, sjid, point, 0)
            End If

        End If
        ' The cookie is refreshed so that the next edit compares against the score just saved.
        Response.Cookies("point").Value = point

        If xs Then
            Dim mytest3 As New vb.examrule
            Lblep.Text = mytest3.typetest3(adr, timu, key, point)
        End If
    End Sub
    'open，不判断，进入修改列表
    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        ' Goes to upyq.aspx without checking any state.
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' Needs non-empty "adr", "paperid" and "stid" cookies. It exits quietly when any of them is
    ''' empty or 0.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim adr As String
        adr = Request.Cookies("adr").Value
        If adr = "" Then Exit Sub
        Dim id As Long
        id = Request.Cookies("paperid").Value()
        If id = 0 Then Exit Sub
        'stid
        Dim stid As Long
        stid = Request.Cookies("stid").Value()
        If stid = 0 Then Exit Sub
        Dim mytest As New vb.examrule
        Dim l1 As Integer
        ' The length of adr is recorded before and after delTest. A shorter value afterwards sends
        ' the user to editpaper.htm. Otherwise the user returns to sbjsj.aspx at the same address.
        l1 = Len(adr)
        mytest.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, id, stid, 3)
        Dim l2 As Integer
        l2 = Len(adr)
        If l2 < l1 Then
            Response.Redirect("editpaper.htm")
        Else
            Response.Cookies("adr").Value = adr
            Response.Redirect("sbjsj.aspx?adr=" & adr)
        End If
    End Sub

    Private Sub UpdatePointsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdatePointsButton.Click
        Dim sjid As Long
        Dim adr As String
        Dim point As Single
        sjid = CType(Request.Cookies("paperid").Value(), Long)
        adr = Request.Cookies("adr").Value
        point = CType(Val(UpdatePointsBox.Text), Single)
        ' A zero or non-numeric score, or a missing paper id, exits without changes. "Or"
        ' evaluates both sides here.
        If point = Nothing Or sjid = Nothing Then Exit Sub
        Dim mytest As New vb.examrule
        ' The last argument is 1 here, whereas the score-change path in SubmitButton_Click passes
        ' 0.
        mytest.updatepoint(SqlConnection1, adr, sjid, point, 1)
        Response.Cookies("point").Value = point
    End Sub

    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        Dim nandu As String
        Dim sjid As Long
        Dim num As Byte
        nandu = LevelSelect.SelectedItem.Value
        ' Val returns a Double that is converted implicitly to Byte. Fractions are rounded, a
        ' value above 255 raises OverflowException, and 0 exits.
        num = Val(CountBox.Text)
        If num = Nothing Then Exit Sub
        Dim stid As Long
        sjid = CType(Request.Cookies("paperid").Value(), Long)
        If sjid = 0 Then Exit Sub
        Dim mytest As New vb.examrule
        Dim point As Single
        point = Val(TextBoxfz.Text)
        If point = Nothing Then
            Dim myerrorcookie As HttpCookie
            myerrorcookie = New HttpCookie("error")
            myerrorcookie.Value = _localResources.GetString("fzw0")
            Response.Cookies.Add(myerrorcookie)
            Response.Redirect("../error.aspx", True)
        End If
        '得到cookies(adr)
        Dim adr As String
        adr = Request.Cookies("adr").Value
        Dim num1 As Integer
        ' stid is passed while still 0. The returned count is shown between the localized "csl"
        ' and "dst" texts.
        num1 = mytest.autoGenerate(SqlConnection1, adr, sjid, 3, num, nandu, point, stid)
        span1.InnerHtml = _localResources.GetString("csl") & num1 & _localResources.GetString("dst")
    End Sub

    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim adr As String
        Dim id As Long
        adr = Request.Cookies("adr").Value
        id = Request.Cookies("paperid").Value
        ' Does nothing unless there is a non-empty address and a non-zero paper id. After delTheme
        ' runs for the current user, it returns to editpaper.htm.
        If adr = "" Or id = Nothing Then Exit Sub
        Dim mytest As New vb.examrule
        mytest.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, id)
        Response.Redirect("editpaper.htm")
    End Sub

End Class
