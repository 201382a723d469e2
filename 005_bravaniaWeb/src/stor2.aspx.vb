' Serves a page where a user with the right permission writes a fill-in question with bracketed
' blanks for a course, attaches up to three scoring rules, and saves, edits or deletes the
' question through stored procedures. Page_Load checks the permission flag of the signed-in user.
' On first view with both ids in the query string, it reads the stored question back and passes it
' to vb.examrule.storetypetest2, whose returned markup goes into Lblep. The save handler checks
' course ownership, parses the brackets and rule lists into one rule string, then inserts or
' updates by the posted mode and renders the question the same way. The delete handler removes the
' posted question and reports the result.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Globalization
Imports System.Threading
Imports System.Resources

Public Class stor2
    Inherits PageBase

    ''' <summary>
    ''' Receives the markup returned by vb.examrule.storetypetest2 after a load or save, and is
    ''' emptied after a successful delete.
    ''' </summary>
    Protected WithEvents Lblep As System.Web.UI.WebControls.Label
    Protected WithEvents Btndel As System.Web.UI.WebControls.Button
    Protected WithEvents KeywordBox3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents SaveButton As System.Web.UI.WebControls.Button
    Protected WithEvents NumberBox3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbmink As System.Web.UI.WebControls.TextBox
    Protected WithEvents MaxScoreBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents RuleTypeList3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RuleTypeList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents NumberBox1 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' One connection, opened and closed around each stored-procedure call. Its connection string
    ''' is set in Page_Load, so the click handlers depend on Load having run first, which ASP.NET
    ''' does before postback events.
    ''' </summary>
    Protected WithEvents SqlCnt As System.Data.SqlClient.SqlConnection
    Protected WithEvents KeywordBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RuleTypeList2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents span1 As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Reused for every call except the delete. Each use clears Parameters and sets CommandText
    ''' before adding new parameters, so parameters left from an earlier call never reach the next
    ''' procedure.
    ''' </summary>
    Protected WithEvents DataCommand As System.Data.SqlClient.SqlCommand
    Protected WithEvents NumberBox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents KeywordBox2 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Built in Page_Load from the resource set named strings in this assembly, under the UI
    ''' culture set just before it; the click handlers read their alert texts from it by key.
    ''' </summary>
    Protected _localResources As ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCnt = New System.Data.SqlClient.SqlConnection
        Me.DataCommand = New System.Data.SqlClient.SqlCommand
        Me.DataCommand.CommandType = CommandType.StoredProcedure
        Me.DataCommand.Connection = Me.SqlCnt
    End Sub

    ''' <summary>
    ''' Runs before Load, so SqlCnt and DataCommand exist and are wired together when Page_Load and
    ''' the click handlers use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器所必需的方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Buffering, an expiry in the past and the no-cache headers keep browsers and proxies from
        ' reusing an earlier copy of the page.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")

        ' Both cultures come from the user's language, so formatting and resource lookups for the
        ' rest of this request follow it.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage())
        _localResources = New ResourceManager("strings", GetType(stor2).Assembly)

        SqlCnt.ConnectionString = Application("cntstr")
        Dim tkgl As Boolean
        Try
            ' Permission holds only when the tkgl text of the first Users row starts with T. A
            ' NullReferenceException, raised when the user data is absent, sends the browser to
            ' logon.aspx instead, and Response.Redirect ends the request there.
            tkgl = Customer.Tables("Users").Rows(0).Item("tkgl").ToString.Chars(0) = "T"
        Catch ex As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        ' ====================是否有试卷管理权限 0801====================
        If tkgl = True Then
            ' The restore runs only on the first request; postbacks are left to the click
            ' handlers.
            If Not IsPostBack Then
                ' ====================设置是从哪个页面过来 0808====================
                Response.Cookies("tx").Value = "2"
                ' ====================设置是从哪个页面过来 0808====================
                Dim kcid, id As Long
                ' An absent kd or td converts to 0, and either value being 0 skips the restore.
                kcid = Request.QueryString("kd")
                id = Request.QueryString("td")
                If id <> 0 And kcid <> 0 Then
                    ' ====================将数据还原 0731====================
                    DataCommand.Parameters.Clear()
                    ' sl_t2_More is read by column position: 0 is the question text, 1 and 2 are
                    ' the short values used as mink and maxk, and 3 is the stored rule string.
                    DataCommand.CommandText = "dbo.[sl_t2_More]"
                    DataCommand.CommandType = CommandType.StoredProcedure
                    DataCommand.Parameters.Add("@id", SqlDbType.BigInt)
                    DataCommand.Parameters("@id").Direction = ParameterDirection.Input
                    DataCommand.Parameters("@id").Value = id
                    DataCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
                    DataCommand.Parameters("@kcid").Direction = ParameterDirection.Input
                    DataCommand.Parameters("@kcid").Value = kcid
                    SqlCnt.Open()
                    Dim dr As SqlDataReader
                    dr = DataCommand.ExecuteReader
                    If dr.Read Then
                        Dim Tm As String
                        Tm = dr.GetSqlString(0).Value
                        Dim sssr As String = ""
                        ' Column 3 may be NULL; reading its Value then throws, and the empty Catch
                        ' leaves the rule string empty.
                        Try
                            sssr = dr.GetSqlString(3).Value
                        Catch
                        End Try
                        Dim mink, maxk As Short
                        mink = dr.GetSqlInt16(1).Value
                        maxk = dr.GetSqlInt16(2).Value
                        Dim exe As New vb.examrule
                        ' storetypetest2 takes id, rule, mink, maxk and text in that order, and
                        ' its returned string is put into Lblep unchanged.
                        Lblep.Text = exe.storetypetest2(id, sssr.ToString, mink, maxk, Tm)
                    End If
                    dr.Close()
                    SqlCnt.Close()
                    ' ====================将数据还原 0731====================
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the posted form step by step and stops at the first failure, writing an inline script
    ''' alert with the localized message for that failure. Nothing is written to the database unless
    ''' every check passes.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        Dim start, dh, kh, num As Integer
        Dim maxk, mink As Short
        Dim lid As Long
        ' With no kd in the query string, kid is 0 and the handler returns with no message.
        Dim kid As Long = Request.QueryString("kd")
        If kid = 0 Then
            Exit Sub
        End If
        ' The signed-in user's id as text, compared below with the owner id of the course.
        Dim cou As String = Customer.Tables("Users").Rows(0).Item("id").ToString
        DataCommand.Parameters.Clear()
        DataCommand.CommandText = "dbo.sl_kcxx_adm"
        DataCommand.Parameters.Add("@id", SqlDbType.BigInt)
        DataCommand.Parameters("@id").Value = kid
        Dim cidstr As String = ""
        SqlCnt.Open()
        Dim dr As SqlDataReader
        dr = DataCommand.ExecuteReader
        If dr.Read Then
            Try
                ' The owner id is column 0 of sl_kcxx_adm. A missing row or a NULL leaves cidstr
                ' empty, and that counts as a mismatch at the next check.
                cidstr = dr.GetSqlString(0).Value
            Catch
            End Try
        End If
        dr.Close()
        SqlCnt.Close()
        If cidstr = "" Or cidstr <> cou Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" & _localResources.GetString("zqfw") & "')")
            Response.Write("</script>")
            Exit Sub
        Else
            ' IsNumeric is checked before CShort, so non-numeric score text gets an alert instead
            ' of a conversion exception.
            If Not IsNumeric(tbmink.Text) Or Not IsNumeric(MaxScoreBox.Text) Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" & _localResources.GetString("dkbhf") & "')")
                Response.Write("</script>")
                Exit Sub
            End If
            mink = CShort(tbmink.Text)
            maxk = CShort(MaxScoreBox.Text)
            ' A maximum below the minimum returns with no message.
            If maxk < mink Then
                Exit Sub
            End If
            Dim ts As String
            ' tbnr is read directly from the posted form and is not a server control on this
            ' class.
            Dim timu As String = Request.Form("tbnr")
            If timu = "" Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" & _localResources.GetString("stnr") & "')")
                Response.Write("</script>")
                Exit Sub
            Else
                ' Counts the bracket pairs. Each ( must be followed by a ), and the text between
                ' them must not be empty. Example: a(x)b(yy) gives dh 2, kh 4, ts x, then dh 6, kh
                ' 9, ts yy, then no further (, so num is 2.
                start = 1
                num = 0
                dh = InStr(1, timu, "(", CompareMethod.Binary)
                Do While dh <> 0
                    kh = InStr(dh + 1, timu, ")", CompareMethod.Binary)
                    If kh = 0 Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" & _localResources.GetString("kuohao") & "')")
                        Response.Write("</script>")
                        Exit Sub
                    Else
                        ts = Mid(timu, dh + 1, kh - dh - 1)
                        If ts = "" Then
                            Response.Write("<script language=javascript>")
                            Response.Write("alert('" & _localResources.GetString("srkey") & "')")
                            Response.Write("</script>")
                            Exit Sub
                        End If
                        ' The next search starts after the closing bracket. A ( that lies between
                        ' an open bracket and its close becomes part of that pair's content, and
                        ' pairs never overlap.
                        dh = InStr(kh + 1, timu, "(", CompareMethod.Binary)
                        num = num + 1
                    End If
                Loop
                ' num is the number of blanks; every rule number below must fall between 1 and
                ' num.
                If num = 0 Then
                    Response.Write("<script language=javascript>")
                    Response.Write("alert('" & _localResources.GetString("srkh") & "')")
                    Response.Write("</script>")
                    Exit Sub
                End If
                Dim ly As String
                Dim ly2 As String
                Dim ly3 As String
                Dim gz1, gz2, gz3 As Byte
                ' Val gives 0 for non-numeric text. Only types 1 to 3 build a rule segment; any
                ' other type leaves its segment Nothing, which adds nothing when the segments are
                ' joined.
                gz1 = CByte(Val(Me.RuleTypeList1.SelectedItem.Value))
                gz2 = CByte(Val(Me.RuleTypeList2.SelectedItem.Value))
                gz3 = CByte(Val(Me.RuleTypeList3.SelectedItem.Value))
                If gz1 > 0 And gz1 < 4 Then
                    ' Full-width commas are turned into ASCII commas, so either one separates the
                    ' list.
                    ts = Replace(NumberBox1.Text, "，", ",", 1, -1, CompareMethod.Binary)
                    If ts = "" Or ts = Nothing Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                        Response.Write("</script>")
                        Exit Sub
                    Else
                        ' Each comma-separated entry must be a bracket number from 1 to num.
                        ' Example with num 3 and text 1,3: both entries pass, sb becomes 1,3, and
                        ' the trailing comma is cut when the segment is built. An empty entry, as
                        ' in 1,,2, gives Val of empty text, which is 0, and is rejected; a
                        ' trailing comma just ends the loop.
                        Dim sb As New StringBuilder
                        Dim st, ln, pos, sh As Byte
                        st = 1
                        ' Length, positions and entries are Bytes, so CByte raises
                        ' OverflowException for a list longer than 255 characters or an entry
                        ' above 255.
                        ln = CByte(Len(ts))
                        Do While st <= ln
                            pos = CByte(InStr(st, ts, ",", CompareMethod.Binary))
                            If pos = 0 Then
                                pos = CByte(ln + 1)
                            End If
                            sh = CByte(Val(Mid(ts, st, pos - st)))
                            If sh = 0 Or sh > num Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            End If
                            sb.Append(CStr(sh) & ",")
                            st = CByte(pos + 1)
                        Loop
                        ' Type 1 also needs the keyword box and builds numbers&1@keyword#; types 2
                        ' and 3 build numbers&type#. Example: list 1,3 with type 2 gives 1,3&2#.
                        If gz1 = 1 Then
                            If KeywordBox1.Text = "" Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            Else
                                ' In the keyword, input is replaced by its full-width letters, and
                                ' the text is then URL-encoded. The encoding turns &, @ and # into
                                ' percent escapes, so they cannot be read as segment separators.
                                ly = Left(sb.ToString, sb.Length - 1) & "&" & CStr(gz1) & "@" & Server.UrlEncode(Replace(KeywordBox1.Text, "input", "ｉｎｐｕｔ", 1, -1, CompareMethod.Binary)) & "#"
                            End If
                        Else
                            ly = Left(sb.ToString, sb.Length - 1) & "&" & CStr(gz1) & "#"
                        End If
                    End If
                End If
                ' Second rule row, parsed by the same steps as the first into ly2.
                If gz2 > 0 And gz2 < 4 Then
                    ts = Replace(NumberBox2.Text, "，", ",", 1, -1, CompareMethod.Binary)
                    If ts = "" Or ts = Nothing Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                        Response.Write("</script>")
                        Exit Sub
                    Else
                        Dim sb2 As New StringBuilder
                        Dim st2, ln2, pos2, sh2 As Byte
                        st2 = 1
                        ln2 = CByte(Len(ts))
                        Do While st2 <= ln2
                            pos2 = CByte(InStr(st2, ts, ",", CompareMethod.Binary))
                            If pos2 = 0 Then
                                pos2 = CByte(ln2 + 1)
                            End If
                            sh2 = CByte(Val(Mid(ts, st2, pos2 - st2)))
                            If sh2 = 0 Or sh2 > num Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            End If
                            sb2.Append(CStr(sh2) & ",")
                            st2 = CByte(pos2 + 1)
                        Loop
                        If gz2 = 1 Then
                            If KeywordBox2.Text = "" Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            Else
                                ly2 = Left(sb2.ToString, sb2.Length - 1) & "&" & CStr(gz2) & "@" & Server.UrlEncode(Replace(KeywordBox2.Text, "input", "ｉｎｐｕｔ", 1, -1, CompareMethod.Binary)) & "#"
                            End If
                        Else
                            ly2 = Left(sb2.ToString, sb2.Length - 1) & "&" & CStr(gz2) & "#"
                        End If
                    End If
                End If
                ' Third rule row, parsed by the same steps into ly3.
                If gz3 > 0 And gz3 < 4 Then
                    ts = Replace(NumberBox3.Text, "，", ",", 1, -1, CompareMethod.Binary)
                    If ts = "" Or ts = Nothing Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                        Response.Write("</script>")
                        Exit Sub
                    Else
                        Dim sb3 As New StringBuilder
                        Dim st3, ln3, pos3, sh3 As Byte
                        st3 = 1
                        ln3 = CByte(Len(ts))
                        Do While st3 <= ln3
                            pos3 = CByte(InStr(st3, ts, ",", CompareMethod.Binary))
                            If pos3 = 0 Then
                                pos3 = CByte(ln3 + 1)
                            End If
                            sh3 = CByte(Val(Mid(ts, st3, pos3 - st3)))
                            If sh3 = 0 Or sh3 > num Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            End If
                            sb3.Append(CStr(sh3) & ",")
                            st3 = CByte(pos3 + 1)
                        Loop
                        If gz3 = 1 Then
                            If KeywordBox3.Text = "" Then
                                Response.Write("<script language=javascript>")
                                Response.Write("alert('" & _localResources.GetString("gzcw") & "')")
                                Response.Write("</script>")
                                Exit Sub
                            Else
                                ly3 = Left(sb3.ToString, sb3.Length - 1) & "&" & CStr(gz3) & "@" & Server.UrlEncode(Replace(KeywordBox3.Text, "input", "ｉｎｐｕｔ", 1, -1, CompareMethod.Binary)) & "#"
                            End If
                        Else
                            ly3 = Left(sb3.ToString, sb3.Length - 1) & "&" & CStr(gz3) & "#"
                        End If
                    End If
                End If
                Dim gztem As Byte
                Dim lytem As String

                ' These three compare-and-swap steps sort the segments by rule type, smallest
                ' first, and each ly moves with its gz. Example: types 3, 0, 1 become 0, 3, 1
                ' after the first swap, stay the same at the second, and become 0, 1, 3 at the
                ' third.
                If gz1 > gz2 Then
                    gztem = gz1
                    gz1 = gz2
                    gz2 = gztem
                    lytem = ly
                    ly = ly2
                    ly2 = lytem
                End If
                If gz1 > gz3 Then
                    gztem = gz1
                    gz1 = gz3
                    gz3 = gztem
                    lytem = ly
                    ly = ly3
                    ly3 = lytem
                End If
                If gz2 > gz3 Then
                    gztem = gz2
                    gz2 = gz3
                    gz3 = gztem
                    lytem = ly2
                    ly2 = ly3
                    ly3 = lytem
                End If

                ' Unset segments are Nothing and join as empty text, so the rule holds only the
                ' defined segments, in type order.
                Dim rule As String = ly & ly2 & ly3
                ' Tbmode chooses insert or edit. Any other value saves nothing and renders with
                ' lid still 0.
                Dim mode2 As String = Request.Form("Tbmode")
                If mode2 = "insert" Then
                    DataCommand.Parameters.Clear()
                    DataCommand.CommandText = "dbo.[in_t2]"
                    DataCommand.Parameters.Add("@kemu", SqlDbType.BigInt)
                    DataCommand.Parameters("@kemu").Value = kid

                    DataCommand.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    DataCommand.Parameters("@timu").Value = timu

                    DataCommand.Parameters.Add("@kuohao", SqlDbType.Int)
                    DataCommand.Parameters("@kuohao").Value = num

                    DataCommand.Parameters.Add("@rule", SqlDbType.NVarChar, 1000)
                    DataCommand.Parameters("@rule").Value = rule.ToString

                    DataCommand.Parameters.Add("@mink", SqlDbType.SmallInt)
                    DataCommand.Parameters("@mink").Value = mink

                    DataCommand.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    DataCommand.Parameters("@maxk").Value = maxk

                    ' in_t2 reports its outcome in @succeed and an id in @stid. Both are read
                    ' after the call, once the procedure has set them.
                    DataCommand.Parameters.Add("@succeed", SqlDbType.Bit)
                    DataCommand.Parameters("@succeed").Direction = ParameterDirection.Output
                    DataCommand.Parameters.Add("@stid", SqlDbType.BigInt)
                    DataCommand.Parameters("@stid").Direction = ParameterDirection.Output
                    SqlCnt.Open()
                    DataCommand.ExecuteNonQuery()
                    SqlCnt.Close()

                    Dim sucess As Boolean = DataCommand.Parameters("@succeed").Value
                    lid = DataCommand.Parameters("@stid").Value
                    ' On failure the alert is shown, and the record with id @stid under this
                    ' course is read back. When a row comes back, the posted text, rule and scores
                    ' are replaced, so the rendered question is the stored one.
                    If sucess = False Then
                        Response.Write("<script language=javascript>")
                        Response.Write("alert('" & _localResources.GetString("yjcz") & "')")
                        Response.Write("</script>")
                        ' ====================将数据还原 0801====================
                        DataCommand.Parameters.Clear()
                        DataCommand.CommandText = "dbo.[sl_t2_More]"
                        DataCommand.CommandType = CommandType.StoredProcedure
                        DataCommand.Parameters.Add("@id", SqlDbType.BigInt)
                        DataCommand.Parameters("@id").Direction = ParameterDirection.Input
                        DataCommand.Parameters("@id").Value = lid
                        DataCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
                        DataCommand.Parameters("@kcid").Direction = ParameterDirection.Input
                        DataCommand.Parameters("@kcid").Value = kid
                        SqlCnt.Open()
                        dr = DataCommand.ExecuteReader
                        If dr.Read Then
                            timu = dr.GetSqlString(0).Value
                            rule = ""
                            Try
                                rule = dr.GetSqlString(3).Value
                            Catch
                            End Try
                            mink = dr.GetSqlInt16(1).Value
                            maxk = dr.GetSqlInt16(2).Value
                        End If
                        dr.Close()
                        SqlCnt.Close()
                        ' ====================将数据还原 0801====================
                    End If
                Else
                    If mode2 = "edit" Then
                        ' serial comes from the posted form; a missing value converts to 0 and is
                        ' rejected.
                        lid = Request.Form("serial")
                        If lid = 0 Then
                            Response.Write("<script language=javascript>")
                            Response.Write("alert('" & _localResources.GetString("sjbwz") & "')")
                            Response.Write("</script>")
                            Exit Sub
                        End If
                        DataCommand.Parameters.Clear()
                        DataCommand.CommandText = "dbo.[sl_t2_More]"
                        DataCommand.CommandType = CommandType.StoredProcedure
                        DataCommand.Parameters.Add("@id", SqlDbType.BigInt)
                        DataCommand.Parameters("@id").Direction = ParameterDirection.Input
                        DataCommand.Parameters("@id").Value = lid
                        DataCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
                        DataCommand.Parameters("@kcid").Direction = ParameterDirection.Input
                        DataCommand.Parameters("@kcid").Value = kid
                        ' Before up_t2 overwrites the question, it must exist under this course,
                        ' which is true only when sl_t2_More returns a row for lid and kid.
                        SqlCnt.Open()
                        dr = DataCommand.ExecuteReader
                        Dim inCourse As Boolean = dr.Read
                        dr.Close()
                        SqlCnt.Close()
                        If Not inCourse Then
                            Response.Write("<script language=javascript>")
                            Response.Write("alert('" & _localResources.GetString("sjbwz") & "')")
                            Response.Write("</script>")
                            Exit Sub
                        End If
                        DataCommand.Parameters.Clear()
                        DataCommand.CommandText = "dbo.[up_t2]"
                        DataCommand.Parameters.Add("@id", SqlDbType.BigInt)
                        DataCommand.Parameters("@id").Value = lid
                        DataCommand.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                        DataCommand.Parameters("@timu").Value = timu
                        DataCommand.Parameters.Add("@rule", SqlDbType.VarChar, 1000)
                        DataCommand.Parameters("@rule").Value = rule.ToString
                        DataCommand.Parameters.Add("@kuohao", SqlDbType.Int)
                        DataCommand.Parameters("@kuohao").Value = num
                        DataCommand.Parameters.Add("@mink", SqlDbType.SmallInt)
                        DataCommand.Parameters("@mink").Value = mink
                        DataCommand.Parameters.Add("@maxk", SqlDbType.SmallInt)
                        DataCommand.Parameters("@maxk").Value = maxk
                        SqlCnt.Open()
                        DataCommand.ExecuteNonQuery()
                        SqlCnt.Close()
                    End If
                End If
                ' Renders with the values saved or read back; in edit mode these are the posted
                ' values.
                Dim exe As New vb.examrule
                Lblep.Text = exe.storetypetest2(lid, rule.ToString, mink, maxk, timu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the question whose id is posted in serial; a 0 or missing id returns with no
    ''' message.
    ''' </summary>
    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim id As Long = Request.Form("serial")
        If id = 0 Then
            Exit Sub
        End If
        ' Uses its own SqlCommand on the shared connection, so DataCommand and its parameters are
        ' left as they were.
        Dim sc As New SqlCommand
        Dim ourkcid0 As String = Customer.Tables("Users").Rows(0).Item("id").ToString
        sc.Connection = SqlCnt
        sc.CommandType = CommandType.StoredProcedure
        sc.Parameters.Clear()
        sc.CommandText = "dbo.dl_t2_DelTest"
        sc.Parameters.Add("@executer", SqlDbType.NVarChar, 20)
        sc.Parameters.Add("@delid", SqlDbType.BigInt)
        sc.Parameters.Add("@succeed", SqlDbType.Bit)
        sc.Parameters("@succeed").Direction = ParameterDirection.Output
        ' The signed-in user's id text goes in @executer, and dl_t2_DelTest reports in @succeed
        ' whether the delete took place.
        sc.Parameters("@executer").Value = ourkcid0
        sc.Parameters("@delid").Value = id
        SqlCnt.Open()
        sc.ExecuteNonQuery()
        SqlCnt.Close()
        Dim ok As Boolean = sc.Parameters("@succeed").Value
        Response.Write("<script language=javascript>")
        ' Success shows the czcg message and clears the rendered question. Failure reuses the zqfw
        ' message that the save handler also shows for a course mismatch.
        If ok Then
            Response.Write("alert('" & _localResources.GetString("czcg") & "');")
            Lblep.Text = ""
        Else
            Response.Write("alert('" & _localResources.GetString("zqfw") & "');")
        End If
        Response.Write("</script>")
    End Sub

End Class
