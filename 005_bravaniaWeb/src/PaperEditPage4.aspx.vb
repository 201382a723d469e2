Imports bravania.Common
''' <summary>
''' Code-behind for one question-editing page: Page_Load checks the user's rights and that the user
''' owns the paper in the paperid cookie, then the click handlers add, update, delete or generate
''' questions through stored procedures and the examrule helper. State between requests travels in
''' the paperid, adr, stid, point and theme cookies. SqlCommand1 and SqlConnection1 are reused by
''' every handler.
''' </summary>
Public Class PaperEditPage4
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand()
        '
        'SqlCommand1
        '
        Me.SqlCommand1.Connection = Me.SqlConnection1

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Built in Page_Load on every request, before any click handler runs, so the handlers can read
    ''' error texts from it.
    ''' </summary>
    Protected LocalResources As System.Resources.ResourceManager

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Buffering plus an expiry one day in the past, Expires 0 and both no-cache headers keep
        ' browsers and proxies from showing a stale copy of the question.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        ' The cultures must be set before the ResourceManager is used, so that GetString returns
        ' the user's language.
        Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", GetType(PaperEditPage4).Assembly)
        ' Every Open below depends on this connection string from application state.
        SqlConnection1.ConnectionString = Application.Item("cntstr")
        Dim strSQL As String
        Dim paperOwner As String
        Dim flag As Boolean


        Try
            ' flag is true only when the first character of the zjgl column is "T". For example
            ' "True" gives True and "F" gives False. An empty value throws
            ' IndexOutOfRangeException, which this Catch does not handle.
            flag = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch ex As System.NullReferenceException
            ' A missing Customer table or row ends up here. Redirect ends the request, so flag is
            ' never read as False.
            Response.Redirect("logon.aspx")
        End Try
        ' The ownership check below runs on postbacks too, so every button handler is guarded by
        ' it.
        If flag Then


                ' CLng throws if the paperid cookie is absent or not numeric. A value of 0 leaves
                ' the page without content.
                Dim sjid As Long = CLng(Request.Cookies("paperid").Value)

                If sjid = 0 Then
                    Exit Sub
                End If
                ' SqlCommand1 is shared, so it must be cleared each time. Otherwise a second @sjid
                ' would be added to the old parameters.
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[sjzz]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = sjid

                SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Output
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()
                ' The output parameter can be read only after ExecuteNonQuery. Closing the
                ' connection first does not lose it.
                paperOwner = SqlCommand1.Parameters("@zz").Value.ToString
                ' The @zz output is compared with the current user's id column. If they differ,
                ' the localized message goes into an error cookie, and Redirect with True stops
                ' all further processing.
                If paperOwner <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
                    Dim co As New HttpCookie("error")
                    co.Value = LocalResources.GetString("wqxgsj")
                    Response.Cookies.Add(co)
                    Response.Redirect("../error.aspx", True)
                End If
            ' Display data is loaded only on the first GET. Postbacks keep the label values from
            ' view state.
            If Not IsPostBack Then

                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.sjtitle"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = sjid
                SqlCommand1.Parameters.Add("@title", SqlDbType.NVarChar, 50)
                SqlCommand1.Parameters("@title").Direction = ParameterDirection.Output

                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                Lbltitle.Text = SqlCommand1.Parameters("@title").Value

                Dim questionId As Long
                ' The question id comes from query key t, and the text from key e is HTML-encoded
                ' for display. Both are also saved in cookies for the click handlers.
                questionId = CLng(Request.QueryString("t"))
                strSQL = Request.QueryString("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(strSQL)



                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.[selectst5]"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = sjid

                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = questionId
                Response.Cookies("stid").Value = questionId

                SqlConnection1.Open()
                Dim reader As SqlClient.SqlDataReader = SqlCommand1.ExecuteReader
                Dim tj As String
                tj = Request.QueryString("adr")
                ' If no row matches sjid and stid, typetest5 gets empty strings and produces the
                ' blank form.
                If reader.Read Then
                    Dim optionA, optionB, optionC, optionD As String
                    optionA = reader.GetSqlString(0).Value
                    optionB = reader.GetSqlString(1).Value
                    ' Columns 2 and 3 may be NULL. Calling .Value on a null SqlString throws, and
                    ' the empty Catch swallows it. If C is null, D is never read, so both stay
                    ' Nothing.
                    Try
                        optionC = reader.GetSqlString(2).Value
                        optionD = reader.GetSqlString(3).Value
                    Catch
                    End Try

                    Dim ans As String
                    ' Column 4 holds the stored answer that is passed to typetest5.
                    ans = reader.GetSqlString(4).Value()

                    Dim dds As Single
                    ' The score comes from query key p. It is stored in the point cookie so that
                    ' Bttj_Click can later tell whether it changed.
                    dds = CSng(Request.QueryString("p"))

                    Dim test As New bravania.Web.vb.examrule
                    Response.Cookies("point").Value = dds
                    Lblep.Text = test.typetest5(tj, optionA, optionB, optionC, optionD, ans, CStr(dds))



                Else
                    Dim test As New bravania.Web.vb.examrule
                    Lblep.Text = test.typetest5(tj, "", "", "", "", "", "")
                End If

                ' The reader must be closed before the connection, and before SqlCommand1 is
                ' reused on this connection.
                reader.Close()
                SqlConnection1.Close()
                '添加新题目时要用
                Response.Cookies("adr").Value = tj
                ' 5 is the same type code that the handlers pass to appendtest, autoGenerate and
                ' delTest.
                Response.Cookies("tx").Value = 5
                Response.Cookies("theme").Value = strSQL
                Response.Cookies("stid").Value = questionId
            End If
        Else
            ' Users whose flag is not "T" are sent back to the site start page.
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bttj.Click

        Dim point As Single
        ' Val is used here instead of CLng, so a non-numeric cookie gives 0 and the handler simply
        ' exits.
        Dim sjid As Long = Val(Request.Cookies("paperid").Value)
        If sjid = 0 Then
            Exit Sub
        End If
        Dim optionA, optionB As String

        Dim bs As Boolean
        bs = True

        optionA = Request.Form("tbnra")
        optionB = Request.Form("tbnrb")

        ' Options A and B are required, while C and D may be empty. Each Redirect(..., True) below
        ' ends the request, so later checks never see invalid input.
        If optionA = "" Or optionB = "" Then
            Dim co As New HttpCookie("error")
            co.Value = LocalResources.GetString("abxx")
            Response.Cookies.Add(co)
            Response.Redirect("../error.aspx", True)
        End If

        Dim optionC, optionD As String

        optionC = Request.Form("tbnrc")
        optionD = Request.Form("tbnrd")
        Dim key As String
        key = Request.Form("key")

        If key = "" Then
            Dim cookie As New HttpCookie("error")
            cookie.Value = LocalResources.GetString("srkey")
            Response.Cookies.Add(cookie)
            Response.Redirect("../error.aspx", True)
        End If

        ' Val reads the leading number only. For example "2.5pt" gives 2.5, while "abc" or ""
        ' gives 0, which is rejected.
        point = Val(TextBoxfz.Text)
        If point = 0 Then
            Dim cookie As New HttpCookie("error")
            cookie.Value = LocalResources.GetString("fzw0")
            Response.Cookies.Add(cookie)
            Response.Redirect("../error.aspx", True)

        End If

        Dim themeid As String
        ' adr holds the theme id written by Page_Load. Without it nothing is saved.
        themeid = Request.Cookies("adr").Value
        If themeid = "" Then
            Exit Sub
        End If

        Dim str As String
        ' The hidden field Tbmode chooses the action: "insert" creates a question, "edit" updates
        ' the one in the stid cookie, and any other value changes nothing but the point cookie.
        str = Request.Form("Tbmode")
        If str = "insert" Then
            SqlCommand1.Parameters.Clear()

            SqlCommand1.CommandText = "dbo.[insertst5]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = sjid

            SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@a").Value = optionA

            SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@b").Value = optionB

            SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@c").Value = optionC

            SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@d").Value = optionD

            ' The key is sent as a one-character Char, so a longer value from the form is cut to
            ' its first character by the parameter size.
            SqlCommand1.Parameters.Add("@key", SqlDbType.Char, 1)
            SqlCommand1.Parameters("@key").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@key").Value = key


            SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            Dim newid As Long
            ' @stid is an output parameter, so the new question id is valid only after
            ' ExecuteNonQuery returns.
            newid = SqlCommand1.Parameters("@stid").Value
            Dim test As New bravania.Web.vb.examrule
            ' When appendtest returns False, the question row just inserted is removed again
            ' through deletest5 with the same sjid and new id. bs is then cleared so that the
            ' label is not refreshed.
            If Not test.appendtest(SqlConnection1, themeid, sjid, newid, point, 5) Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.deletest5"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = sjid


                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = newid

                SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Input
                ' The current user's id is passed as @zz alongside the paper and question ids.
                SqlCommand1.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString

                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()

                bs = False
            Else
                ' On success the stid cookie points at the new question, so a following edit or
                ' delete acts on it.
                Response.Cookies("adr").Value = themeid

                Response.Cookies("stid").Value = newid
            End If
        End If
        If str = "edit" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[updatest5]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = sjid

            SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
            SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
            ' The question to update comes from the stid cookie, which is set by Page_Load or by a
            ' previous insert.
            SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value

            SqlCommand1.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@a").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@a").Value = optionA


            SqlCommand1.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@b").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@b").Value = optionB


            SqlCommand1.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@c").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@c").Value = optionC


            SqlCommand1.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@d").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@d").Value = optionD

            ' Here the answer goes to @da, whereas the insert procedure names it @key.
            SqlCommand1.Parameters.Add("@da", SqlDbType.Char, 1)
            SqlCommand1.Parameters("@da").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@da").Value = key


            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            ' The score is recalculated only when it differs from the cookie value. For example,
            ' cookie "2" and field "3" call updatepoint, while "2" and "2" skip it.
            If point <> CDbl(Request.Cookies("point").Value) Then
                Dim BJtest As New bravania.Web.vb.examrule
                BJtest.updatepoint(SqlConnection1, themeid, sjid, point, False)
            End If

        End If


        ' The cookie is updated after both branches, so the next comparison uses the score just
        ' submitted.
        Response.Cookies("point").Value = point

        If bs Then
            Dim test As New bravania.Web.vb.examrule
            Lblep.Text = test.typetest5(themeid, optionA, optionB, optionC, optionD, key, point)
        End If

    End Sub

    Private Sub Btnxg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btnxg.Click
        Response.Redirect("upyq.aspx")

    End Sub

    ''' <summary>
    ''' Reads the question named by the stid and paperid cookies and fills TextBoxfz from the point
    ''' cookie.
    ''' </summary>
    Private Sub Btnedit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SqlCommand1.Parameters.Clear()
        SqlCommand1.CommandText = "dbo.[selectst5]"
        SqlCommand1.CommandType = CommandType.StoredProcedure
        SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
        SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
        SqlCommand1.Parameters("@stid").Value = Request.Cookies("stid").Value

        SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
        SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
        SqlCommand1.Parameters("@sjid").Value = Request.Cookies("paperid").Value


        Dim str As String
        SqlConnection1.Open()
        Dim reader As SqlClient.SqlDataReader = SqlCommand1.ExecuteReader
        If reader.Read Then
            Try

            Catch
            End Try
            str = reader.GetSqlString(4).Value()
            Select Case str
                Case Is = "a"

                Case Is = "b"

                Case Is = "c"

                Case Is = "d"

            End Select
            TextBoxfz.Text = Request.Cookies("point").Value

            SqlConnection1.Close()
        End If
    End Sub

    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click


        Dim tj As String, tjb, tja As Integer
        Dim sjid As Long

        ' All three cookies must hold non-empty, non-zero values before delTest is called. Missing
        ' stid or paperid cookies make CLng throw.
        tj = Request.Cookies("adr").Value
        If tj = "" Then
            Exit Sub
        End If

        sjid = CLng(Request.Cookies("paperid").Value)
        If sjid = 0 Then
            Exit Sub
        End If

        Dim stid As Long
        stid = CLng(Request.Cookies("stid").Value)
        If stid = 0 Then
            Exit Sub
        End If

        Dim test As New bravania.Web.vb.examrule
        ' The length of tj is taken before and after delTest. If it shrank, the editor goes back
        ' to editpaper.htm. Otherwise tj is stored again and the theme page is reopened with it.
        tjb = Len(tj)
        test.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, tj, sjid, stid, 5)
        tja = Len(tj)

        If tja < tjb Then
            Response.Redirect("editpaper.htm")
            Exit Sub
        End If

        Response.Cookies("adr").Value = tj
        Response.Redirect("sbjsj.aspx?adr=" + tj)


    End Sub

    Private Sub Btnupp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btnupp.Click
        Dim sjid As Long
        Dim tj As String, point As Single
        sjid = CLng(Request.Cookies("paperid").Value)
        tj = Request.Cookies("adr").Value
        ' A zero score or paper id makes the handler exit without changing anything. Non-numeric
        ' text becomes 0 through Val.
        point = CSng(Val(Tbfz.Text))
        If point = 0 Or sjid = 0 Then
            Exit Sub
        End If

        Dim test As New bravania.Web.vb.examrule
        ' Passes True as the last argument, while Bttj_Click passes False for the same call.
        test.updatepoint(SqlConnection1, tj, sjid, point, True)
        Response.Cookies("point").Value = point


    End Sub

    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        Dim cr As String
        cr = Ddlnd.SelectedItem.Value

        Dim amount As Byte
        ' Val returns a Double that is converted to Byte. For example "2.6" becomes 3, "" becomes
        ' 0 and exits, and "300" throws OverflowException.
        amount = Val(Tbzdsl.Text)
        If amount = 0 Then
            Exit Sub
        End If

        Dim sjid As Long
        sjid = CLng(Request.Cookies("paperid").Value)
        If sjid = 0 Then
            Exit Sub
        End If
        Dim test As New bravania.Web.vb.examrule


        Dim point As Single
        ' This uses the same zero-score check as Bttj_Click and is done before any generation
        ' starts.
        point = Val(TextBoxfz.Text)
        If point = 0 Then
            Dim cookie As New HttpCookie("error")
            cookie.Value = LocalResources.GetString("fzw0")
            Response.Cookies.Add(cookie)
            Response.Redirect("../error.aspx", True)
        End If

        Dim themeid As String
        themeid = Request.Cookies("adr").Value

        Dim ktid As Long
        Dim count As Integer
        ' The selected dropdown value is converted with CByte, so it must be a number from 0 to
        ' 255. ktid is passed to autoGenerate uninitialised.
        count = test.autoGenerate(SqlConnection1, themeid, sjid, 5, amount, CByte(cr), point, ktid)
        ' The count returned by autoGenerate is placed between two localized resource strings.
        span1.InnerHtml = LocalResources.GetString("csl") & count & LocalResources.GetString("dst")

    End Sub

    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click

        Dim themeid As String
        themeid = Request.Cookies("adr").Value

        Dim sjid As Long
        sjid = CLng(Request.Cookies("paperid").Value)
        ' Both the theme id and a non-zero paper id are required. After delTheme the user returns
        ' to editpaper.htm.
        If themeid = "" Or sjid = 0 Then
            Exit Sub
        End If

        Dim test As New bravania.Web.vb.examrule
        test.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, themeid, sjid)

        Response.Redirect("editpaper.htm")
    End Sub
End Class
