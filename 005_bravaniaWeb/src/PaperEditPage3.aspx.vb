Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls.WebControl
Imports System.Data
Imports System.Data.SqlClient
Public Class PaperEditPage3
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
    ''' Rebuilt in every Page_Load, which runs before any click handler, so the handlers can call
    ''' GetString on it without checking for Nothing.
    ''' </summary>
    Protected LocalResources As System.Resources.ResourceManager
    ''' <summary>
    ''' Runs before Load, so SqlCommand1 is already bound to SqlConnection1 by the time Page_Load
    ''' sets the connection string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要修改用代码编辑器生成的内容。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Expires is set both to an absolute time one day back and to zero minutes, and no-cache
        ' is sent, so the browser reloads this page rather than showing a stale copy after an
        ' edit.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now())
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        '지역화 처리
        Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        ' Message keys such as "wqxgsj", "stnr" and "fzw0" are looked up in the "strings"
        ' resources of this assembly.
        LocalResources = New System.Resources.ResourceManager("strings", GetType(PaperEditPage3).Assembly)

        SqlConnection1.ConnectionString = Application("cntstr")
        Dim b As Boolean
        Try
            ' Only a "zjgl" value whose first character is "T" sets b. If no user data is loaded,
            ' the NullReferenceException sends the user to the logon page, and Redirect ends the
            ' response there.
            If Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T" Then
                b = True
            Else
                b = False
            End If
        Catch ex As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If b Then
                Dim dr As SqlDataReader
                ' A paperid of 0 ends the load with nothing filled in.
                Dim paperid As Long = Request.Cookies("paperid").Value
                If paperid = 0 Then Exit Sub
                SqlCommand1.Parameters.Clear()
                ' dbo.[sjzz] returns the paper's @zz value through an output parameter, which is
                ' readable only after ExecuteNonQuery and is compared with the current user's id.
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
                Dim checkid As String
                checkid = SqlCommand1.Parameters("@zz").Value.ToString
                If checkid <> Customer.Tables("Users").Rows(0).Item("id").ToString Then
                    ' The error page takes its text from the "error" cookie, so the cookie must be
                    ' added before the redirect.
                    Dim ck As New HttpCookie("error")
                    ck.Value = LocalResources.GetString("wqxgsj")
                    Response.Cookies.Add(ck)
                    Response.Redirect("../error.aspx", True)
                End If
            ' The title, preview and cookies are set only on the first request; on a postback the
            ' controls keep their state and the button handler does the work.
            If Not IsPostBack Then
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
                Lbltitle.Text = SqlCommand1.Parameters("@title").Value
                Dim stid As Long
                Dim ss, sj As String
                ' The query string gives the question id (t), the theme text (e), the adr value
                ' and the score (p). The theme is HTML-encoded before it is shown in the label.
                stid = Request.QueryString("t")
                sj = Request.QueryString("e")
                Lbltimu.Text = HttpUtility.HtmlEncode(sj)
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.sl_tt4_More"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = paperid
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = stid
                Response.Cookies("stid").Value = stid
                SqlConnection1.Open()
                ' SequentialAccess requires the columns to be read in order, so column 0 (question
                ' text) must be read before column 1 (answer).
                dr = SqlCommand1.ExecuteReader(CommandBehavior.SequentialAccess)
                ss = Request.QueryString("adr")
                ' When dbo.sl_tt4_More returns a row, the preview is built from the stored text
                ' and answer with the score from "p"; otherwise it is built with empty values.
                If dr.Read Then
                    Dim timu, daan As String
                    Dim fz As Single
                    timu = dr.GetSqlString(0).Value
                    daan = dr.GetSqlString(1).Value
                    fz = Request.QueryString("p")
                    ' This cookie holds the score the question had when the page loaded;
                    ' Bttj_Click compares against it to decide whether to call updatepoint.
                    Response.Cookies("point").Value = fz

                    Dim db As New bravania.Web.vb.examrule
                    Lblep.Text = db.typetest4(ss, timu, daan, fz)
                Else
                    Dim db As New bravania.Web.vb.examrule
                    Lblep.Text = db.typetest4(ss, "", "", "")
                End If
                dr.Close()
                SqlConnection1.Close()
                ' These cookies carry the page state to the button handlers, which read adr, stid
                ' and point from them instead of the query string.
                Response.Cookies("adr").Value = ss
                Response.Cookies("tx").Value = 4
                Response.Cookies("theme").Value = sj
                Response.Cookies("stid").Value = stid
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Inputs are checked in order: paperid, question text (tbnr), answer (tbnra), score, then the
    ''' adr cookie. A missing text, answer or score sends the matching localized message to the
    ''' error page. Val returns 0 for non-numeric input, so "abc" fails the score check, while
    ''' "2.5pts" gives 2.5.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim pp As Long
        pp = Val(Request.Cookies("paperid").Value)
        If pp = 0 Then Exit Sub
        Dim ts1, ts2 As String
        ts1 = Request.Form("tbnr")
        If ts1 = "" Then
            Dim ck As New HttpCookie("error")
            ck.Value = LocalResources.GetString("stnr")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        ts2 = Request.Form("tbnra")
        If ts2 = "" Then
            Dim ck As New HttpCookie("error")
            ck.Value = LocalResources.GetString("srkey")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        Dim fz As Single
        fz = Val(TextBoxfz.Text)
        If fz = 0 Then
            Dim ck As New HttpCookie("error")
            ck.Value = LocalResources.GetString("fzw0")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
            Exit Sub

        End If
        ' ssx stays True unless a new question could not be appended; only then is the preview
        ' left unrefreshed.
        Dim ssx As Boolean = True
        Dim adr As String = Request.Cookies("adr").Value
        If adr = "" Then
            Exit Sub
        End If
        ' Tbmode selects the insert or edit path. Any other value skips the database, but the
        ' point cookie and the preview are still updated.
        Dim ptx As String = Request.Form("Tbmode")
        If ptx = "insert" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[insertst4]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = pp
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = ts1
            SqlCommand1.Parameters.Add("@key", SqlDbType.NText)
            SqlCommand1.Parameters("@key").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@key").Value = ts2
            SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Output
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            ' dbo.[insertst4] returns the new question's id through @stid, and the next steps need
            ' it.
            Dim stid As Long = SqlCommand1.Parameters("@stid").Value
            Dim db As New bravania.Web.vb.examrule()

            ' If appendtest reports failure, the row just inserted is removed again through
            ' dbo.deletest4 with the user's id, so no question is left stored outside the paper.
            If Not db.appendtest(SqlConnection1, adr, pp, stid, fz, 4) Then
                SqlCommand1.Parameters.Clear()
                SqlCommand1.CommandText = "dbo.deletest4"
                SqlCommand1.CommandType = CommandType.StoredProcedure
                SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@sjid").Value = pp
                SqlCommand1.Parameters.Add("@stid", SqlDbType.BigInt)
                SqlCommand1.Parameters("@stid").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@stid").Value = stid
                SqlCommand1.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
                SqlCommand1.Parameters("@zz").Direction = ParameterDirection.Input
                SqlCommand1.Parameters("@zz").Value = Customer.Tables("Users").Rows(0).Item("id").ToString
                SqlConnection1.Open()
                SqlCommand1.ExecuteNonQuery()
                SqlConnection1.Close()
                ssx = False
            Else
                ' On success the cookies point to the new question, so a later delete or edit acts
                ' on it.
                Response.Cookies("adr").Value = adr
                Response.Cookies("stid").Value = stid
            End If
        ElseIf ptx = "edit" Then
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[updatest4]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            SqlCommand1.Parameters.Add("@sjid", SqlDbType.BigInt)
            SqlCommand1.Parameters("@sjid").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@sjid").Value = pp
            SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
            SqlCommand1.Parameters("@id").Direction = ParameterDirection.Input
            ' The question id comes from the stid cookie, set in Page_Load or by a previous
            ' insert.
            SqlCommand1.Parameters("@id").Value = Request.Cookies("stid").Value
            SqlCommand1.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            SqlCommand1.Parameters("@timu").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@timu").Value = ts1
            SqlCommand1.Parameters.Add("@da", SqlDbType.NText)
            SqlCommand1.Parameters("@da").Direction = ParameterDirection.Input
            SqlCommand1.Parameters("@da").Value = ts2
            SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()
            SqlConnection1.Close()
            ' updatepoint runs only when the score changed. For example, with cookie "5" and a
            ' typed 5 the cookie converts to 5 and no call is made.
            If (fz <> Request.Cookies("point").Value) Then
                Dim db As New bravania.Web.vb.examrule()
                db.updatepoint(SqlConnection1, adr, pp, fz, False)
            End If
        End If
        ' Saving the new score makes the next submit compare against it.
        Response.Cookies("point").Value = fz
        If ssx Then
            Dim db As New bravania.Web.vb.examrule()
            Lblep.Text = db.typetest4(adr, ts1, ts2, fz)
        End If

    End Sub

    Private Sub Btnxg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        Response.Redirect("upyq.aspx")
    End Sub

    ''' <summary>
    ''' The adr, paperid and stid cookies must all be set and non-zero; otherwise nothing is
    ''' deleted.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim adr As String = Request.Cookies("adr").Value
        If adr = "" Then Exit Sub
        Dim pxh As Long = Request.Cookies("paperid").Value
        If pxh = 0 Then Exit Sub
        Dim pb As Long = Request.Cookies("stid").Value
        If pb = 0 Then
            Exit Sub
        End If

        Dim db As New bravania.Web.vb.examrule()
        Dim a, b As Integer
        ' The length of adr is taken before and after delTest. A shorter adr afterwards sends the
        ' user to editpaper.htm; otherwise adr is saved back and passed to sbjsj.aspx.
        a = Len(adr)
        db.delTest(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, pxh, pb, 4)
        b = Len(adr)
        If b < a Then
            Response.Redirect("editpaper.htm")
        Else
            Response.Cookies("adr").Value = adr
            Response.Redirect("sbjsj.aspx?adr=" & adr)
        End If
    End Sub

    ''' <summary>
    ''' A score that Val reads as 0, or a missing paperid, stops the update. updatepoint is called
    ''' here with True, while the edit path in Bttj_Click passes False.
    ''' </summary>
    Private Sub Btnupp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateScoreButton.Click
        Dim pxh As Long = Request.Cookies("paperid").Value
        Dim adr As String = Request.Cookies("adr").Value
        Dim fz As Single
        fz = Val(UpdateScoreTextBox.Text)
        If fz = 0 Or pxh = 0 Then
            Exit Sub
        End If
        Dim db As New bravania.Web.vb.examrule()
        db.updatepoint(SqlConnection1, adr, pxh, fz, True)

        Response.Cookies("point").Value = fz
    End Sub

    Private Sub Btncreat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncreat.Click
        ' Difficulty is the value of the selected item, passed through to autoGenerate unchanged.
        Dim nd As String = Me.DifficultyDropDown.SelectedItem.Value


        Dim zztl As Byte


        ' The count must fit in a Byte (0–255): a fraction is rounded and a larger number makes
        ' the conversion throw. A count of 0 does nothing.
        zztl = Val(CountTextBox.Text)
        If zztl = 0 Then
            Exit Sub
        End If



        Dim pp As Long
        pp = Request.Cookies("paperid").Value
        If pp = 0 Then Exit Sub
        Dim db As New bravania.Web.vb.examrule()
        Dim fz As Single
        fz = Val(TextBoxfz.Text)
        If fz = 0 Then
            Dim ck As New HttpCookie("error")
            ck.Value = LocalResources.GetString("fzw0")
            Response.Cookies.Add(ck)
            Response.Redirect("../error.aspx", True)
            Exit Sub

        End If
        Dim adr As String = Request.Cookies("adr").Value
        Dim dd As Integer
        Dim stid As Long


        ' autoGenerate returns how many questions it created, and the count is shown between the
        ' "csl" and "dst" strings. stid is still 0 when it is passed in.
        dd = db.autoGenerate(SqlConnection1, adr, pp, 4, zztl, nd, fz, stid)
        span1.InnerHtml = LocalResources.GetString("csl") & dd & LocalResources.GetString("dst")
    End Sub

    ''' <summary>
    ''' Both the adr and paperid cookies are required. After delTheme runs with the user's id, the
    ''' user always returns to editpaper.htm.
    ''' </summary>
    Private Sub Btndeltheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndeltheme.Click
        Dim adr As String = Request.Cookies("adr").Value
        Dim pxh As Long = Request.Cookies("paperid").Value
        If adr = "" Or pxh = 0 Then
            Exit Sub
        End If

        Dim db As New bravania.Web.vb.examrule()

        db.delTheme(SqlConnection1, Customer.Tables("Users").Rows(0).Item("id").ToString, adr, pxh)


        Response.Redirect("editpaper.htm")

    End Sub
End Class
