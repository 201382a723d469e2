Imports System.Data.SqlClient
Imports bravania.Web.vb
Imports System.Resources
Imports System.Threading
Imports System.Globalization

''' <summary>
''' Page for editing one question of a paper. The paper id, question id, answer layout (adr) and
''' score travel between requests in cookies: the first GET fills them from the query string, and
''' the button handlers read them back on postback. Database work shares the one SqlCommand1 and
''' SqlConnection1 pair.
''' </summary>
Public Class PaperEditPage
    Inherits PageBase
#Region " Windows 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlCommand1.Connection = Me.SqlConnection1
    End Sub

    ''' <summary>
    ''' Init runs before Load, so the command and connection exist by the time Page_Load and the
    ''' click handlers use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该调用。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Set in Page_Load on each request from the "strings" resources of this assembly. The error
    ''' paths look up their messages here by key, so it must be set before any of them runs.
    ''' </summary>
    Protected _localResources As System.Resources.ResourceManager


#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents span1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Protected WithEvents Ddlselect As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Lbltitle As System.Web.UI.WebControls.Label
    Protected WithEvents DifficultyDropDown As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Lbltimu As System.Web.UI.WebControls.Label
    Protected WithEvents ModifyButton As System.Web.UI.WebControls.Button
    Protected WithEvents Btndeltheme As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxfz As System.Web.UI.WebControls.TextBox
    Protected WithEvents QuestionCountBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Btncreat As System.Web.UI.WebControls.Button
    Protected WithEvents PointsTextBox As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Shared by every stored-procedure call on the page. Each use clears Parameters and sets a new
    ''' CommandText, so output parameters must be read before the command is reused.
    ''' </summary>
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents UpdatePointsButton As System.Web.UI.WebControls.Button
    Protected WithEvents Lblep As System.Web.UI.WebControls.Label
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents Btndel As System.Web.UI.WebControls.Button

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The past expiry, the zero Expires and the two no-cache headers make the browser fetch
        ' the page again each time. Its content depends on cookies that change between requests.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now())
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        ' CreateSpecificCulture gives a culture that can format numbers and dates. The UI culture
        ' decides which resource strings the ResourceManager returns.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage())
        _localResources = New ResourceManager("strings", GetType(PaperEditPage).Assembly)
        ''Put user code to initialize the page here
        SqlConnection1.ConnectionString = Application("cntstr")
        Dim z As Boolean

        Try
            ' Only the first character of zjgl counts: "True" gives "T" and passes, while "False"
            ' gives "F" and falls to the redirect at the bottom. A missing Customer table raises
            ' NullReferenceException, which sends the user to log on instead.
            z = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch ex As NullReferenceException
            ' Redirect ends the response here, so the code below does not run with z left False.
            Response.Redirect("logon.aspx")
        End Try
        If z = True Then
            ' Only the first GET loads the question. Postbacks just re-check ownership and leave
            ' the work to the button handler.
            If Me.IsPostBack = False Then
                Dim paperid As New Int64
                paperid = CLng(Request.Cookies("paperid").Value)
                ' A zero paper id ends loading with the labels left empty.
                If paperid = 0 Then
                    Exit Sub
                End If

                ' Runs before any paper data is read. On a mismatch it redirects to the error page
                ' and ends the response.
                EnsurePaperOwner(paperid)

                '获得标题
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

                ' ExecuteNonQuery fills the output parameter, and it stays readable after the
                ' connection is closed.
                Lbltitle.Text = SqlCommand1.Parameters("@title").Value

                Dim cs As Int64                 '试题id
                Dim theme As String             '试题所属的章节
                ' t is the question id and e the theme text from the query string. The theme is
                ' HTML-encoded before it goes into the label, so its characters show literally.
                cs = CLng(Request.QueryString("t"))
                theme = Request.QueryString("e")
                Me.Lbltimu.Text = HttpUtility.HtmlEncode(theme)


                ' selectst0 is keyed by both the paper id and the question id.
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[selectst0]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = cs

                '获得当前指针位置
                Response.Cookies("stid").Value = cs

                SqlConnection1.Open()
                Dim dr As SqlClient.SqlDataReader
                dr = SqlCommand1.ExecuteReader

                Dim adr As String
                adr = Request.QueryString("adr")

                Dim ta As String
                Dim tb As String
                Dim tc As String
                Dim td As String
                Dim te As String
                Dim tf As String
                Dim key As String
                Dim db As String
                Dim point As Single
                ' Columns 0 to 7 are read by position, so the column order returned by selectst0
                ' must stay fixed.
                If dr.Read Then
                    ta = dr.GetSqlString(0).Value
                    tb = dr.GetSqlString(1).Value
                    tc = dr.GetSqlString(2).Value
                    ' SqlString.Value throws on a NULL column, and the empty Catch carries on, so
                    ' every column after the first NULL in 3 to 6 stays Nothing. Example: if
                    ' column 4 is NULL, td is set while te, tf and key stay Nothing.
                    Try
                        td = dr.GetSqlString(3).Value
                        te = dr.GetSqlString(4).Value
                        tf = dr.GetSqlString(5).Value
                        key = dr.GetSqlString(6).Value
                    Catch
                    End Try
                    ' Column 7 is read outside the Try, so a NULL there is not caught.
                    db = dr.GetSqlString(7).Value
                    ' The score comes from query string p, not from the database. It is saved in
                    ' the point cookie, which SubmitButton_Click compares against to see whether
                    ' the score changed.
                    point = CSng(Request.QueryString("p"))
                    Response.Cookies("point").Value = point

                    Dim er As New examrule

                    Me.Lblep.Text = er.typetest0(adr, ta, tb, tc, td, te, tf, key, db, point)
                Else
                    Dim er As New examrule
                    Me.Lblep.Text = er.typetest0(adr, "", "", "", "", "", "", "", "", "")
                End If
                dr.Close()
                SqlConnection1.Close()

                '更新cookies
                Response.Cookies("adr").Value = adr
                ' The postback handlers read these cookies back, and tx is reset to 0.
                Response.Cookies("tx").Value = 0
                Response.Cookies("theme").Value = theme
                Response.Cookies("stid").Value = cs

            Else
                ' On postback, a missing or zero paperid cookie skips the owner check. Val turns a
                ' non-numeric value into 0.
                Dim paperCookie As HttpCookie = Request.Cookies("paperid")
                If Not paperCookie Is Nothing Then
                    Dim postedPaperId As Int64 = CLng(Val(paperCookie.Value))
                    If postedPaperId <> 0 Then
                        EnsurePaperOwner(postedPaperId)
                    End If
                End If
            End If
        Else
            ' Users whose zjgl value does not start with "T" are sent to the site's default page.
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    Private Sub EnsurePaperOwner(ByVal paperid As Int64)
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

        Dim temp1 As String
        temp1 = SqlCommand1.Parameters("@zz").Value.ToString
        If temp1 <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
            Dim hcerr As New HttpCookie("error")

            hcerr.Value = _localResources.GetString("wqxgsj")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
        End If
    End Sub

    ''' <summary>
    ''' Saves the question posted from the page's plain form fields (tbnr, tbnra to tbnrf, key,
    ''' Tbmode) rather than from server controls. Checks run in a fixed order: question text,
    ''' options a and b, key, score, adr. The first failure sends the user to the error page with
    ''' its message in the error cookie.
    ''' </summary>
    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click

        ' Val keeps a non-numeric cookie from throwing: "12x" gives 12, and "abc" gives 0 and
        ' exits.
        Dim paperid As Int64 = CLng(Val(Request.Cookies("paperid").Value))
        If paperid = 0 Then
            Exit Sub
        End If
        Dim fz As Single

        Dim str5 As String = Request.Form("tbnr")
        If str5 = "" Then
            Dim hcerr As New HttpCookie("error")
            hcerr.Value = _localResources.GetString("stnr")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        Dim sa As String = Request.Form("tbnra")
        Dim sb As String = Request.Form("tbnrb")
        ' Only options a and b are required; c to f may be empty.
        If sa = "" Or sb = "" Then
            Dim hcerr As New HttpCookie("error")
            hcerr.Value = _localResources.GetString("abxx")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
            Exit Sub


        End If
        Dim sc As String = Request.Form("tbnrc")
        Dim sd As String = Request.Form("tbnrd")
        Dim se As String = Request.Form("tbnre")
        Dim sf As String = Request.Form("tbnrf")
        Dim key As String = Request.Form("key")

        If key = "" Then
            Dim hcerr As New HttpCookie("error")
            hcerr.Value = _localResources.GetString("srkey")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        ' Val reads the leading number: "2.5" gives 2.5, while "abc" or an empty box gives 0 and
        ' is rejected.
        fz = Val(TextBoxfz.Text)
        If fz = 0 Then
            Dim hcerr As New HttpCookie("error")
            hcerr.Value = _localResources.GetString("fzw0")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        Dim isupdate As Boolean
        isupdate = True

        ' adr is the cookie set in Page_Load. If it is empty, the save is skipped without an error
        ' page.
        Dim adr As String = Request.Cookies("adr").Value

        If adr = "" Then
            Exit Sub
        End If

        ' A mode other than "insert" or "edit" changes nothing in the database but still reaches
        ' the cookie and label update at the end.
        Dim mode As String = Request.Form("Tbmode")

        ' insertst0 creates the question and returns its new id in @stid. appendtest then adds
        ' that id to adr with the score.
        If mode = "insert" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[insertst0]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = paperid
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = str5
            SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@a").Value = sa
            SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@b").Value = sb
            SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@c").Value = sc
            SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@d").Value = sd
            SqlCommand1.Parameters.Add("@e", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@e").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@e").Value = se
            SqlCommand1.Parameters.Add("@f", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@f").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@f").Value = sf
            ' @key is Char(1), so only a one-character key fits.
            SqlCommand1.Parameters.Add("@key", SqlDbType.Char, 1)
            SqlCommand1.Parameters("@key").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@key").Value = key
            SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output

            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()

            Dim stid As Int64
            stid = CLng(SqlCommand1.Parameters("@stid").Value)

            Dim ert As New examrule
            ' If appendtest returns False, deletest0 removes the row just inserted, using the
            ' current user's id. isupdate is cleared so the label is not redrawn for a question
            ' that no longer exists.
            If Not ert.appendtest(SqlConnection1, adr, paperid, stid, CStr(fz), 0) Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.deletest0"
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
                isupdate = False
            Else
                ' On success the cookies now name the new question, so a following edit or delete
                ' acts on it.
                Response.Cookies("adr").Value = adr
                Response.Cookies("stid").Value = stid
            End If
        ElseIf mode = "edit" Then

            ' In edit mode the question id comes from the stid cookie, and the key is passed as
            ' @da instead of @key.
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[updatest0]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = paperid
            SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
            SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = str5
            SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@a").Value = sa
            SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@b").Value = sb
            SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@c").Value = sc
            SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@d").Value = sd
            SqlCommand1.Parameters.Add("@e", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@e").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@e").Value = se
            SqlCommand1.Parameters.Add("@f", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@f").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@f").Value = sf
            SqlCommand1.Parameters.Add("@da", SqlDbType.Char, 1)
            SqlCommand1.Parameters("@da").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@da").Value = key

            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()

            ' The score is rewritten only when it differs from the point cookie. Cookie "5" with
            ' fz 5 skips the call; fz 6 calls updatepoint with "6".
            If fz <> CDbl(Request.Cookies("point").Value) Then
                Dim ert As New examrule
                ert.updatepoint(SqlConnection1, adr, paperid, CStr(fz), False)
            End If

        End If

        ' Saved in every mode, so the next comparison uses the score just entered.
        Response.Cookies("point").Value = fz
        If isupdate = True Then
            Dim er As New examrule
            Me.Lblep.Text = er.typetest0(adr, str5, sa, sb, sc, sd, se, sf, key, fz)
        End If

    End Sub

    ''' <summary>
    ''' Leaves for upyq.aspx without saving anything.
    ''' </summary>
    Private Sub ModifyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifyButton.Click
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' Deletes the current question named by the adr, paperid and stid cookies. If any of them is
    ''' empty or zero, nothing happens.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click

        Dim adr As String
        adr = Request.Cookies("adr").Value
        If adr = "" Then
            Exit Sub
        End If

        Dim paperid As Int64
        paperid = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then
            Exit Sub
        End If

        Dim stid As Int64
        stid = CLng(Request.Cookies("stid").Value)
        If stid = 0 Then
            Exit Sub
        End If

        Dim er As New examrule

        Dim length1 As Integer
        Dim length2 As Integer
        ' adr is measured before and after delTest. If the call leaves it shorter, the user goes
        ' back to editpaper.htm; otherwise the cookie is refreshed and sbjsj.aspx is reloaded with
        ' adr in its query string.
        length1 = Len(adr)
        er.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, paperid, stid, 0)
        length2 = Len(adr)

        If length2 < length1 Then
            Response.Redirect("editpaper.htm")
        Else
            Response.Cookies("adr").Value = adr
            Response.Redirect("sbjsj.aspx?adr=" & adr)
        End If
    End Sub

    ''' <summary>
    ''' Sets the score from PointsTextBox through updatepoint, passing True as the last argument
    ''' where the edit path in SubmitButton_Click passes False. A zero score or a zero paper id does
    ''' nothing; non-numeric text becomes 0 through Val.
    ''' </summary>
    Private Sub UpdatePointsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdatePointsButton.Click

        Dim fz As Single
        Dim paperid As Int64
        Dim adr As String

        paperid = CLng(Request.Cookies("paperid").Value)
        adr = Request.Cookies("adr").Value

        fz = CSng(Val(PointsTextBox.Text))
        If fz = 0 Or paperid = 0 Then
            Exit Sub
        End If


        Dim er As New examrule
        er.updatepoint(SqlConnection1, adr, paperid, CStr(fz), True)
        Response.Cookies("point").Value = fz
    End Sub


    ''' <summary>
    ''' Asks autoGenerate for num questions of the chosen difficulty and shows how many it returned.
    ''' num is a Byte, so the count must be 1 to 255, and a zero count exits before any work.
    ''' </summary>
    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        Dim type As String
        Dim adr As String
        Dim paperid As Int64
        Dim num As Byte
        Dim fz As Single

        ' This value is later converted to Byte with CType, so the dropdown item values must be
        ' numeric.
        type = DifficultyDropDown.SelectedItem.Value
        num = Val(QuestionCountBox.Text)
        If num = 0 Then
            Exit Sub
        End If

        paperid = CLng(Request.Cookies("paperid").Value)
        If paperid = 0 Then
            Exit Sub
        End If

        Dim er As New examrule

        fz = CSng(Val(TextBoxfz.Text))
        If fz = 0 Then
            Dim hcerr As New HttpCookie("error")
            hcerr.Value = _localResources.GetString("fzw0")
            Response.Cookies.Add(hcerr)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        Dim num2 As Integer
        adr = Request.Cookies("adr").Value
        Dim sjid As Int64
        ' sjid is passed with its default of 0.
        num2 = er.autoGenerate(SqlConnection1, adr, paperid, 0, num, CType(type, Byte), fz, sjid)

        ' The count is placed between the localized csl and dst strings; for example, num2 = 3
        ' gives csl & "3" & dst.
        Me.span1.InnerHtml = _localResources.GetString("csl") & num2 & _localResources.GetString("dst")
    End Sub

    ''' <summary>
    ''' Removes the theme given by adr from the paper under the current user's id, then returns to
    ''' editpaper.htm. An empty adr or a zero paper id does nothing.
    ''' </summary>
    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim adr As String
        Dim paperid As Int64

        adr = Request.Cookies("adr").Value
        paperid = CLng(Request.Cookies("paperid").Value)
        If adr = "" Or paperid = 0 Then
            Exit Sub
        End If

        Dim ert As New examrule
        ert.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, paperid)
        Response.Redirect("editpaper.htm")

    End Sub
End Class
