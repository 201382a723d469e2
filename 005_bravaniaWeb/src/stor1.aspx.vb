' Code-behind for a page that shows, adds, edits and deletes one stored question of a course, with
' a question text, options A to F, an answer key and two small-integer bounds. Page_Load checks
' the signed-in user's tkgl flag and, on a first request with kd (course) and td (question) in the
' query string, loads the question through sl_t1_More and renders it into Lblep. Bttj_Click checks
' the user against the course administrator, validates the posted fields, then inserts or updates
' according to Tbmode and renders the result the same way. Btndel_Click deletes by the posted
' serial. All handlers share SqlCnt and Command, opening and closing the connection around each
' call, and depend on Page_Load having set the connection string and LocalResources first.
Imports bravania.Web.vb
Public Class stor1
    Inherits PageBase

    ''' <summary>
    ''' Rebuilt in every Page_Load; the click handlers read their alert texts from it, which works
    ''' because Load runs before postback events.
    ''' </summary>
    Protected LocalResources As System.Resources.ResourceManager

    Protected WithEvents tbmink As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Reused by every query except the delete, so each use clears Parameters first; CommandType is
    ''' set to StoredProcedure once in InitializeComponent and is not reset before the sl_kcxx_adm
    ''' call.
    ''' </summary>
    Protected WithEvents Command As System.Data.SqlClient.SqlCommand
    Protected WithEvents MaxKeyBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents span1 As System.Web.UI.HtmlControls.HtmlGenericControl
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCnt = New System.Data.SqlClient.SqlConnection
        Me.Command = New System.Data.SqlClient.SqlCommand
        '
        'Command
        '
        Me.Command.CommandType = System.Data.CommandType.StoredProcedure
        Me.Command.Connection = Me.SqlCnt

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Webo 窗体设计器要求此调用。不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Buffer = True
        ' Expiry a day in the past plus the no-cache headers below make the browser fetch the page
        ' again instead of showing a stale question.
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache" '强制文件不在缓存中存储
        Response.AddHeader("Pragma", "No-Cache")
        Dim ckind As Long
        Dim cstid As Long
        Dim zqc, zdc As Short
        Dim ktit, kanda, kandb, kandc, kandd, kande, kandf As String
        Dim cnt As String


        'Put user code to initialize the page here
        '本地化代码
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        ' The culture comes from the browser's first preferred language.
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(PageBase.UserLanguage())
        ' Resource names such as zqfw or sjbwz are looked up here with the UI culture set above.
        LocalResources = New System.Resources.ResourceManager("strings", GetType(stor1).Assembly)

        ' Set on every request, before any handler opens SqlCnt.
        SqlCnt.ConnectionString = Application("cntstr")
        Dim Role As Boolean
        Try
            ' Only a value starting with upper-case T grants access. An empty tkgl value throws
            ' IndexOutOfRangeException, which this handler does not catch.
            Role = Customer.Tables("Users").Rows(0)("tkgl").ToString.Chars(0) = "T"
        Catch ex As NullReferenceException
            ' Response.Redirect with one argument ends the response, so the code below never runs
            ' without a user row.
            Response.Redirect("logon.aspx")
        End Try

        ' A user without the flag gets the page with nothing loaded and no message.
        If Role Then


            If IsPostBack Then
            Else
                ' Cookie tx is written only on the first GET for an allowed user.
                Response.Cookies("tx").value = "1"
                ' Query values convert implicitly to Long: a missing parameter gives 0, which
                ' skips the lookup, while non-numeric text throws InvalidCastException.
                ckind = Request.QueryString("kd")
                cstid = Request.QueryString("td")

                If cstid <> 0 And ckind <> 0 Then
                    Dim sqlr As SqlClient.SqlDataReader
                    Command.Parameters.Clear()
                    Command.CommandText = "dbo.[sl_t1_More]"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add("@id", SqlDbType.BigInt)
                    Command.Parameters("@id").Direction = ParameterDirection.Input
                    Command.Parameters("@id").Value = cstid
                    Command.Parameters.Add("@kcid", SqlDbType.BigInt)
                    Command.Parameters("@kcid").Direction = ParameterDirection.Input
                    Command.Parameters("@kcid").Value = ckind
                    SqlCnt.Open()
                    sqlr = Command.ExecuteReader()
                    If sqlr.Read = True Then
                        ktit = sqlr.GetSqlString(0).Value
                        kanda = sqlr.GetSqlString(1).Value
                        kandb = sqlr.GetSqlString(2).Value
                        ' Options C to F may be null. The first null makes .Value throw and the
                        ' empty Catch stops there, so with only A, B and C stored, kandd, kande
                        ' and kandf stay Nothing.
                        Try
                            kandc = sqlr.GetSqlString(3).Value
                            kandd = sqlr.GetSqlString(4).Value
                            kande = sqlr.GetSqlString(5).Value
                            kandf = sqlr.GetSqlString(6).Value
                        Catch
                        End Try
                        ' Columns 7 to 9 are read outside the Try, so a null key or bound throws.
                        cnt = sqlr.GetSqlString(7).Value
                        zqc = sqlr.GetSqlInt16(8).Value
                        zdc = sqlr.GetSqlInt16(9).Value

                        Dim et As New bravania.Web.vb.examrule
                        ' storetypetest0 turns the loaded fields into the label's content; the
                        ' insert/edit path calls it with the same argument order.
                        Lblep.Text = et.storetypetest0(cstid, zqc, zdc, ktit, kanda, kandb, kandc, kandd, kande, kandf, cnt)

                    End If
                    sqlr.Close()
                    SqlCnt.Close()

                End If
            End If


        End If


    End Sub

    ''' <summary>
    ''' Runs after Page_Load on postback, so LocalResources and the connection string are already
    ''' set.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim cnt As String
        Dim zuid As Long
        Dim zqcs, zdcs As Short
        Dim tr As Boolean

        Dim kind As Long
        kind = Request.QueryString("kd")
        ' A missing or zero kd makes the click do nothing.
        If kind = 0 Then

        Else
            Dim userid As String
            Dim sqlR As SqlClient.SqlDataReader
            userid = Customer.Tables("Users").Rows(0)("id").ToString
            ''判断是不是在增加本人科目的题目
            Command.Parameters.Clear()
            Command.CommandText = "dbo.sl_kcxx_adm"
            Command.Parameters.Add("@id", SqlDbType.BigInt)
            Command.Parameters("@id").Value = kind
            Dim kmgly As String
            kmgly = ""
            SqlCnt.Open()
            sqlR = Command.ExecuteReader()
            ' A missing row or a null column 0 leaves kmgly empty, which the check below rejects.
            If sqlR.Read Then
                Try
                    kmgly = sqlR.GetSqlString(0).Value
                Catch
                End Try
            End If
            SqlR.Close()
            SqlCnt.Close()
            ' Exact string comparison of the administrator column with the user's id; on mismatch
            ' nothing is written to the database.
            If kmgly = "" Or kmgly <> userid Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + LocalResources.GetString("zqfw") + "')")
                Response.Write("</script>")
                Exit Sub
            End If


            ' IsNumeric accepts decimal text, so "2.5" passes and is rounded to 2 by the Short
            ' conversion.
            If Not IsNumeric(tbmink.Text) Or Not IsNumeric(MaxKeyBox.Text) Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + LocalResources.GetString("dkbhf") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            ' The boxes are converted to Short, so out-of-range text throws here.
            zqcs = tbmink.Text
            zdcs = MaxKeyBox.Text
            ' Equal bounds are allowed; max below min exits without any alert.
            If zdcs < zqcs Then
                Exit Sub

            End If
            Dim ntit, kandd, kanda, kandb, kandc, kande, kandf As String
            ntit = Request.Form("tbnr")
            If ntit = "" Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + LocalResources.GetString("stnr") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            kanda = Request.Form("tbnra")
            kandb = Request.Form("tbnrb")
            ' Options A and B are required; C to F may be empty.
            If kanda = "" Or kandb = "" Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + LocalResources.GetString("abxx") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            kandc = Request.Form("tbnrc")
            kandd = Request.Form("tbnrd")
            kande = Request.Form("tbnre")
            kandf = Request.Form("tbnrf")

            cnt = Request.Form("key")
            If cnt = "" Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + LocalResources.GetString("srkey") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            ' Commas are stripped, so "A,B,D" becomes "ABD" before being sent as the six-character
            ' @key.
            cnt = Replace(cnt, ",", "")
            Dim qtype As String
            ' Only "insert" and "edit" reach the database; any other value skips both and still
            ' renders the posted fields with zuid 0.
            qtype = Request.Form("Tbmode")

            If qtype = "insert" Then
                Command.Parameters.Clear()
                Command.CommandText = "dbo.[in_t1]"

                Command.Parameters.Add("@kemu", SqlDbType.BigInt)
                Command.Parameters("@kemu").Value = kind
                Command.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                Command.Parameters("@timu").Value = ntit
                Command.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                Command.Parameters("@a").Value = kanda
                Command.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                Command.Parameters("@b").Value = kandb
                Command.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                Command.Parameters("@c").Value = kandc
                Command.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                Command.Parameters("@d").Value = kandd
                Command.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                Command.Parameters("@e").Value = kande
                Command.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                Command.Parameters("@f").Value = kandf

                Command.Parameters.Add("@key", SqlDbType.VarChar, 6)
                Command.Parameters("@key").Value = cnt
                Command.Parameters.Add("@mink", SqlDbType.SmallInt)
                Command.Parameters("@mink").Value = zqcs
                Command.Parameters.Add("@maxk", SqlDbType.SmallInt)
                Command.Parameters("@maxk").Value = zdcs

                ' Outputs: @succeed reports whether the insert happened, @stid is the id the page
                ' then renders.
                Command.Parameters.Add("@succeed", SqlDbType.Bit)
                Command.Parameters("@succeed").Direction = ParameterDirection.Output
                Command.Parameters.Add("@stid", SqlDbType.BigInt)
                Command.Parameters("@stid").Direction = ParameterDirection.Output

                SqlCnt.Open()
                Command.ExecuteNonQuery()
                SqlCnt.Close()
                ' Output parameters are filled once ExecuteNonQuery returns, so reading them after
                ' closing the connection works.
                tr = CBool(Command.Parameters("@succeed").Value)
                zuid = CLng(Command.Parameters("@stid").Value)
                ' On failure the stored record with id @stid is reloaded, replacing the posted
                ' values so the label shows what is already stored.
                If tr = False Then
                    Response.Write("<script language=javascript>")
                    Response.Write("alert('" + LocalResources.GetString("yjcz") + "')")
                    Response.Write("</script>")
                    '"试题已存在，录入失败！"
                    '读取字段
                    Command.Parameters.Clear()
                    Command.CommandText = "dbo.[sl_t1_More]"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add("@id", SqlDbType.BigInt)
                    Command.Parameters("@id").Direction = ParameterDirection.Input
                    Command.Parameters("@id").Value = zuid
                    Command.Parameters.Add("@kcid", SqlDbType.BigInt)
                    Command.Parameters("@kcid").Direction = ParameterDirection.Input
                    Command.Parameters("@kcid").Value = kind
                    SqlCnt.Open()
                    SqlR = Command.ExecuteReader()
                    If SqlR.Read = True Then
                        ntit = SqlR.GetSqlString(0).Value
                        kanda = SqlR.GetSqlString(1).Value
                        kandb = SqlR.GetSqlString(2).Value
                        ' Reset first so that, after the first null optional column, the remaining
                        ' options are empty instead of the posted values.
                        kandc = ""
                        kandd = ""
                        kande = ""
                        kandf = ""
                        Try
                            kandc = SqlR.GetSqlString(3).Value
                            kandd = SqlR.GetSqlString(4).Value
                            kande = SqlR.GetSqlString(5).Value
                            kandf = SqlR.GetSqlString(6).Value
                        Catch
                        End Try
                        cnt = SqlR.GetSqlString(7).Value
                        zqcs = SqlR.GetSqlInt16(8).Value
                        zdcs = SqlR.GetSqlInt16(9).Value

                    End If
                    SqlR.Close()
                    SqlCnt.Close()
                End If
            ElseIf qtype = "edit" Then
                ' Missing serial converts to 0 and gets the not-found alert.
                zuid = Request.Form("serial")
                If zuid = 0 Then

                    Response.Write("<script language=javascript>")
                    Response.Write("alert('" + LocalResources.GetString("sjbwz") + "')")
                    Response.Write("</script>")
                    Exit Sub
                Else
                    Command.Parameters.Clear()
                    Command.CommandText = "dbo.[sl_t1_More]"
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add("@id", SqlDbType.BigInt)
                    Command.Parameters("@id").Direction = ParameterDirection.Input
                    Command.Parameters("@id").Value = zuid
                    Command.Parameters.Add("@kcid", SqlDbType.BigInt)
                    Command.Parameters("@kcid").Direction = ParameterDirection.Input
                    Command.Parameters("@kcid").Value = kind
                    Dim inCourse As Boolean
                    SqlCnt.Open()
                    SqlR = Command.ExecuteReader()
                    ' Only whether a row exists matters: it confirms that question zuid is found
                    ' for course kind before the update is allowed.
                    inCourse = SqlR.Read()
                    SqlR.Close()
                    SqlCnt.Close()
                    If Not inCourse Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" + LocalResources.GetString("sjbwz") + "')")
                        Response.Write("</script>")
                        Exit Sub
                    End If

                    ' up_t1 takes no course id and returns no status, so the page cannot tell
                    ' whether a row changed.
                    Command.Parameters.Clear()
                    Command.CommandText = "dbo.[up_t1]"
                    Command.Parameters.Add("@id", SqlDbType.BigInt)

                    Command.Parameters("@id").Value = zuid
                    Command.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    Command.Parameters("@timu").Value = ntit
                    Command.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                    Command.Parameters("@a").Value = kanda
                    Command.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                    Command.Parameters("@b").Value = kandb
                    Command.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                    Command.Parameters("@c").Value = kandc
                    Command.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                    Command.Parameters("@d").Value = kandd
                    Command.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                    Command.Parameters("@e").Value = kande
                    Command.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                    Command.Parameters("@f").Value = kandf

                    Command.Parameters.Add("@key", SqlDbType.VarChar, 6)
                    Command.Parameters("@key").Value = cnt
                    Command.Parameters.Add("@mink", SqlDbType.SmallInt)
                    Command.Parameters("@mink").Value = zqcs
                    Command.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    Command.Parameters("@maxk").Value = zdcs
                    SqlCnt.Open()
                    Command.ExecuteNonQuery()
                    SqlCnt.Close()
                End If
            End If
            Dim et As New bravania.Web.vb.examrule
            ' Shared by both branches: after insert zuid is the new or existing id, after edit the
            ' posted serial.
            Lblep.Text = et.storetypetest0(zuid, zqcs, zdcs, ntit, kanda, kandb, kandc, kandd, kande, kandf, cnt)
        End If
    End Sub

    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim tr As Boolean
        Dim stid As Long
        ' Posted serial converts to Long; missing or 0 makes the click do nothing.
        stid = Request.Form("serial")
        If stid = 0 Then
        Else
            ' Separate command on the shared connection, so Command's parameters are left
            ' untouched.
            Dim sqlcmdr As New SqlClient.SqlCommand
            Dim userid As String
            ' No course-administrator lookup is made here; the user id is passed as @executer and
            ' the outcome comes only from @succeed.
            userid = Customer.Tables("Users").Rows(0)("id").ToString
            sqlcmdr.Connection = Me.SqlCnt
            sqlcmdr.CommandType = CommandType.StoredProcedure
            sqlcmdr.Parameters.Clear()
            sqlcmdr.CommandText = "dbo.dl_t1_DelTest"

            sqlcmdr.Parameters.Add("@executer", SqlDbType.NVarChar, 20)
            sqlcmdr.Parameters.Add("@delid", SqlDbType.BigInt)
            sqlcmdr.Parameters.Add("@succeed", SqlDbType.Bit)
            sqlcmdr.Parameters("@succeed").Direction = ParameterDirection.Output

            sqlcmdr.Parameters("@executer").Value = userid
            sqlcmdr.Parameters("@delid").Value = stid
            SqlCnt.Open()
            sqlcmdr.ExecuteNonQuery()
            SqlCnt.Close()

            ' The Bit output converts implicitly to Boolean.
            tr = sqlcmdr.Parameters("@succeed").Value
            Response.Write("<script language=javascript>")
            If tr = True Then
                Response.Write("alert('" + LocalResources.GetString("czcg") + "');")
                ' On success the label is cleared so the deleted question is no longer shown.
                Lblep.Text = ""
            Else
                Response.Write("alert('" + LocalResources.GetString("zqfw") + "');")
            End If

            Response.Write("</script>")

        End If

    End Sub

    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Protected WithEvents Ddlselect As System.Web.UI.WebControls.DropDownList
    Protected WithEvents EditButton As System.Web.UI.WebControls.Button
    Protected WithEvents AnswerCountBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Btndel As System.Web.UI.WebControls.Button
    Protected WithEvents ScoreBox As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Shared by Command and the delete command; each call opens it and closes it again before the
    ''' next one.
    ''' </summary>
    Protected WithEvents SqlCnt As System.Data.SqlClient.SqlConnection
    Protected WithEvents Lblep As System.Web.UI.WebControls.Label
End Class
