Partial Public Class stor0
    Inherits PageBase
    Protected _localResources As System.Resources.ResourceManager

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

    ''' <summary>
    ''' Init runs before Load, so SqlCnt and Command exist by the time Page_Load sets the connection
    ''' string. Command is a stored-procedure command bound to SqlCnt and is reused for every call
    ''' on this page, so each use clears its Parameters first.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request to set up caching, culture, resources and the connection. Only on a
    ''' first request by a user whose flag is set does it load the stored item named by the td and
    ''' kd query values and show it in Lblep.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Expiry one day in the past, zero minutes and no-cache headers make the browser refetch
        ' the page instead of showing a stale copy after an edit.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd("d", -1, Now())
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")

        ' The specific culture drives formatting, while the UI culture decides which localized
        ' strings GetString returns from the resource manager below.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        _localResources = New System.Resources.ResourceManager("strings", GetType(stor0).Assembly)
        ' Load runs before postback events, so the click handlers rely on this assignment and on
        ' _localResources being rebuilt above.
        SqlCnt.ConnectionString = Application("cntstr")
        Dim pz_tkgl As Boolean
        ' If the user data is missing, the lookup throws a null reference and the visitor is sent
        ' to logon.aspx. Redirect ends the response, so the code after it does not run.
        Try
            ' True only when the tkgl value starts with "T". For example, "True" gives True and
            ' "False" gives False.
            pz_tkgl = Customer.Tables("Users").Rows(0)("tkgl").ToString().Chars(0) = "T"
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try


        If pz_tkgl Then

            If Not IsPostBack Then


                Response.Cookies("tx").Value = "0"

                Dim serialkc As Long, serial As Long, timu As String, _
                    a As String, b As String, c As String, d As String, optionE As String, f As String, lb As String, _
                    maxk As Short, mink As Short
                ' A missing query value converts to 0, which the check below treats as nothing to
                ' load.
                serialkc = Request.QueryString("kd")
                serial = Request.QueryString("td")
                ' Both ids are required. For example, td=15 with no kd leaves serialkc at 0, and
                ' the page renders without a preview.
                If serial <> 0 And serialkc <> 0 Then

                    Command.Parameters.Clear()

                    Command.CommandText = "dbo.[sl_t0_More]"
                    Command.CommandType = CommandType.StoredProcedure


                    Command.Parameters.Add("@id", SqlDbType.BigInt)
                    Command.Parameters("@id").Direction = ParameterDirection.Input
                    Command.Parameters("@id").Value = serial

                    Command.Parameters.Add("@kcid", SqlDbType.BigInt)
                    Command.Parameters("@kcid").Direction = ParameterDirection.Input
                    Command.Parameters("@kcid").Value = serialkc

                    Dim Reader As SqlClient.SqlDataReader
                    SqlCnt.Open()
                    Reader = Command.ExecuteReader()

                    ' Expected columns are the text, options a to f, the key in column 7, and the
                    ' Int16 bounds in columns 8 and 9.
                    If Reader.Read Then

                        timu = Reader.GetSqlString(0).Value
                        a = Reader.GetSqlString(1).Value
                        b = Reader.GetSqlString(2).Value
                        ' Reading a NULL column throws, and the empty Catch swallows it, so that
                        ' option and every later one stay Nothing. For example, a NULL in column 5
                        ' keeps c and d but leaves optionE and f unset.
                        Try
                            c = Reader.GetSqlString(3).Value
                            d = Reader.GetSqlString(4).Value
                            optionE = Reader.GetSqlString(5).Value
                            f = Reader.GetSqlString(6).Value

                        Catch
                        End Try

                        ' These reads sit outside the Try, so columns 7 to 9 must not be NULL.
                        lb = Reader.GetSqlString(7).Value
                        mink = Reader.GetSqlInt16(8).Value
                        maxk = Reader.GetSqlInt16(9).Value
                        Dim dana As New vb.examrule


                        ' Whatever storetypetest0 returns becomes the label text. Bttj_Click ends
                        ' with the same call, so a first load and a save display the item the same
                        ' way.
                        Lblep.Text = dana.storetypetest0(serial, mink, maxk, timu, a, b, c, d, optionE, f, lb)

                    End If
                    Reader.Close()
                    SqlCnt.Close()
                Else
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks that the current user matches the owner value returned for kd, then validates the
    ''' posted fields in order. It then inserts or updates according to Tbmode and refreshes the
    ''' preview. Every validation failure writes an alert script and returns before any write.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim serialkc As Long = Request.QueryString("kd")
        If serialkc = 0 Then
            Exit Sub
        End If
        Dim owner As String = Customer.Tables("Users").Rows(0)("id").ToString()
        Command.Parameters.Clear()
        Command.CommandText = "dbo.sl_kcxx_adm"

        Command.Parameters.Add("@id", SqlDbType.BigInt)
        Command.Parameters("@id").Value = serialkc

        Dim ownerallow As String = ""
        SqlCnt.Open()
        Dim Reader1 As SqlClient.SqlDataReader = Command.ExecuteReader()
        ' If no row comes back or column 0 is NULL, ownerallow stays "" and the check below
        ' refuses the request.
        If Reader1.Read Then
            Try
                ownerallow = Reader1.GetSqlString(0).Value
            Catch
            End Try
        End If
        Reader1.Close()
        SqlCnt.Close()
        ' This is an exact string comparison with the user's id, for example "42" against "42".
        If ownerallow = "" Or ownerallow <> owner Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + _localResources.GetString("zqfw") + "')")
            Response.Write("</script>")
            Exit Sub
        End If

        If Not IsNumeric(tbmink.Text) Or Not IsNumeric(MaxKeyBox.Text) Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + _localResources.GetString("dkbhf") + "')")
            Response.Write("</script>")
            Exit Sub
        End If
        Dim maxk As Short = MaxKeyBox.Text
        Dim mink As Short = tbmink.Text
        ' An inverted range such as min 5 and max 2 returns without a message, while equal bounds
        ' such as 3 and 3 pass.
        If maxk < mink Then
            Exit Sub

        End If
        ' These values come from the raw posted form. The text and options a and b are required,
        ' options c to f may be empty, and a key is required.
        Dim tbnr As String = Request.Form("tbnr")
        If tbnr = "" Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + _localResources.GetString("stnr") + "')")
            Response.Write("</script>")
            Exit Sub
        End If
        Dim tbnra As String = Request.Form("tbnra")
        Dim tbnrb As String = Request.Form("tbnrb")
        If tbnra = "" Or tbnrb = "" Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + _localResources.GetString("abxx") + "')")
            Response.Write("</script>")
            Exit Sub
        End If
        Dim tbnrc As String = Request.Form("tbnrc")
        Dim tbnrd As String = Request.Form("tbnrd")
        Dim tbnre As String = Request.Form("tbnre")
        Dim tbnrf As String = Request.Form("tbnrf")


        Dim key As String = Request.Form("key")
        If key = "" Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + _localResources.GetString("srkey") + "')")
            Response.Write("</script>")
            Exit Sub
        End If


        ' idst stays 0 unless a branch sets it. A Tbmode other than insert or edit skips both
        ' branches, and the preview is then built with id 0.
        Dim idst As Long
        Dim mode As String = Request.Form("Tbmode")
        ' The insert reports back through two output parameters: @succeed and an item id in @stid.
        If mode = "insert" Then
            Command.Parameters.Clear()
            Command.CommandText = "dbo.[in_t0]"

            Command.Parameters.Add("@kemu", SqlDbType.BigInt)
            Command.Parameters("@kemu").Value = serialkc

            Command.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            Command.Parameters("@timu").Value = tbnr


            Command.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            Command.Parameters("@a").Value = tbnra

            Command.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            Command.Parameters("@b").Value = tbnrb

            Command.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            Command.Parameters("@c").Value = tbnrc

            Command.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            Command.Parameters("@d").Value = tbnrd

            Command.Parameters.Add("@e", SqlDbType.NVarChar, 450)
            Command.Parameters("@e").Value = tbnre

            Command.Parameters.Add("@f", SqlDbType.NVarChar, 450)
            Command.Parameters("@f").Value = tbnrf

            Command.Parameters.Add("@key", SqlDbType.Char, 1)
            Command.Parameters("@key").Value = key

            Command.Parameters.Add("@mink", SqlDbType.SmallInt)
            Command.Parameters("@mink").Value = mink
            Command.Parameters.Add("@maxk", SqlDbType.SmallInt)
            Command.Parameters("@maxk").Value = maxk

            Command.Parameters.Add("@succeed", SqlDbType.Bit)
            Command.Parameters("@succeed").Direction = ParameterDirection.Output

            Command.Parameters.Add("@stid", SqlDbType.BigInt)
            Command.Parameters("@stid").Direction = ParameterDirection.Output

            SqlCnt.Open()
            ' Output values are filled once the call completes, so they can still be read after
            ' the connection closes.
            Command.ExecuteNonQuery()
            SqlCnt.Close()
            Dim Succeed As Boolean = Command.Parameters("@succeed").Value
            idst = Command.Parameters("@stid").Value

            ' On failure, the stored row for the returned id is read back and replaces the posted
            ' values. The preview then shows what is stored rather than what was submitted.
            If Not Succeed Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + _localResources.GetString("yjcz") + "')")
                Response.Write("</script>")
                Command.Parameters.Clear()

                Command.CommandText = "dbo.[sl_t0_More]"
                Command.CommandType = CommandType.StoredProcedure


                Command.Parameters.Add("@id", SqlDbType.BigInt)
                Command.Parameters("@id").Direction = ParameterDirection.Input
                Command.Parameters("@id").Value = idst

                Command.Parameters.Add("@kcid", SqlDbType.BigInt)
                Command.Parameters("@kcid").Direction = ParameterDirection.Input
                Command.Parameters("@kcid").Value = serialkc

                Dim Reader As SqlClient.SqlDataReader
                SqlCnt.Open()
                Reader = Command.ExecuteReader()

                If Reader.Read Then
                    tbnr = Reader.GetSqlString(0).Value
                    tbnra = Reader.GetSqlString(1).Value
                    tbnrb = Reader.GetSqlString(2).Value
                    ' These are cleared before the Try, so a NULL column leaves that option and
                    ' the later ones as "" instead of the posted text.
                    tbnrc = ""
                    tbnrd = ""
                    tbnre = ""
                    tbnrf = ""
                    Try
                        tbnrc = Reader.GetSqlString(3).Value
                        tbnrd = Reader.GetSqlString(4).Value
                        tbnre = Reader.GetSqlString(5).Value
                        tbnrf = Reader.GetSqlString(6).Value

                    Catch

                    End Try
                    key = Reader.GetSqlString(7).Value
                    mink = Reader.GetSqlInt16(8).Value
                    maxk = Reader.GetSqlInt16(9).Value
                End If
                Reader.Close()
                SqlCnt.Close()

            End If

        ElseIf mode = "edit" Then
            ' A missing or zero serial field means there is no item to update.
            idst = Request.Form("serial")
            If idst = 0 Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + _localResources.GetString("sjbwz") + "')")
                Response.Write("</script>")
                Exit Sub
            End If

            ' This is only an existence check on whether a row comes back for this id and kd pair,
            ' and no column is read. An id with no row for the given kd is refused before any
            ' update.
            Command.Parameters.Clear()
            Command.CommandText = "dbo.[sl_t0_More]"
            Command.CommandType = CommandType.StoredProcedure

            Command.Parameters.Add("@id", SqlDbType.BigInt)
            Command.Parameters("@id").Direction = ParameterDirection.Input
            Command.Parameters("@id").Value = idst

            Command.Parameters.Add("@kcid", SqlDbType.BigInt)
            Command.Parameters("@kcid").Direction = ParameterDirection.Input
            Command.Parameters("@kcid").Value = serialkc

            SqlCnt.Open()
            Dim ReaderSt As SqlClient.SqlDataReader = Command.ExecuteReader()
            Dim stFound As Boolean = ReaderSt.Read
            ReaderSt.Close()
            SqlCnt.Close()
            If Not stFound Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + _localResources.GetString("sjbwz") + "')")
                Response.Write("</script>")
                Exit Sub
            End If

            ' The update sends the same fields as the insert, keyed by the item id instead of kd.
            ' It has no output parameters, so its outcome is not checked.
            Command.Parameters.Clear()
            Command.CommandText = "dbo.[up_t0]"

            Command.Parameters.Add("@id", SqlDbType.BigInt)
            Command.Parameters("@id").Value = idst

            Command.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
            Command.Parameters("@timu").Value = tbnr


            Command.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            Command.Parameters("@a").Value = tbnra

            Command.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            Command.Parameters("@b").Value = tbnrb

            Command.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            Command.Parameters("@c").Value = tbnrc

            Command.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            Command.Parameters("@d").Value = tbnrd

            Command.Parameters.Add("@e", SqlDbType.NVarChar, 450)
            Command.Parameters("@e").Value = tbnre

            Command.Parameters.Add("@f", SqlDbType.NVarChar, 450)
            Command.Parameters("@f").Value = tbnrf

            Command.Parameters.Add("@key", SqlDbType.Char, 1)
            Command.Parameters("@key").Value = key

            Command.Parameters.Add("@mink", SqlDbType.SmallInt)
            Command.Parameters("@mink").Value = mink
            Command.Parameters.Add("@maxk", SqlDbType.SmallInt)
            Command.Parameters("@maxk").Value = maxk

            SqlCnt.Open()
            Command.ExecuteNonQuery()
            SqlCnt.Close()

        End If
        ' Both branches end here, so the preview shows the saved values or, after a failed insert,
        ' the stored ones.
        Dim dana As New vb.examrule
        Lblep.Text = dana.storetypetest0(idst, mink, maxk, tbnr, tbnra, tbnrb, tbnrc, tbnrd, tbnre, tbnrf, key)

    End Sub


    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim serial As Long = Request.Form("serial")
        If serial = 0 Then
            Exit Sub
        End If
        Dim sqlcmdel As New System.Data.SqlClient.SqlCommand
        Dim executer As String = Customer.Tables("Users").Rows(0)("id").ToString()
        sqlcmdel.Connection = SqlCnt
        sqlcmdel.CommandType = CommandType.StoredProcedure
        sqlcmdel.Parameters.Clear()
        sqlcmdel.CommandText = "dbo.dl_t0_DelTest"

        sqlcmdel.Parameters.Add("@executer", SqlDbType.NVarChar, 20)
        sqlcmdel.Parameters.Add("@delid", SqlDbType.BigInt)
        sqlcmdel.Parameters.Add("@succeed", SqlDbType.Bit)
        sqlcmdel.Parameters("@succeed").Direction = ParameterDirection.Output
        sqlcmdel.Parameters("@executer").Value = executer
        sqlcmdel.Parameters("@delid").Value = serial

        SqlCnt.Open()
        sqlcmdel.ExecuteNonQuery()
        SqlCnt.Close()
        Dim Succeed As Boolean = sqlcmdel.Parameters("@succeed").Value
        ' The script block is opened before the branch and closed after it, so either outcome
        ' writes a complete alert.
        Response.Write("<script language=javascript>")
        If Succeed Then

            Response.Write("alert('" + _localResources.GetString("czcg") + "');")

            ' Clears the preview once the item is gone. On failure the label keeps its previous
            ' content.
            Lblep.Text = ""
        Else

            ' This uses the same message key as the owner check in Bttj_Click.
            Response.Write("alert('" + _localResources.GetString("zqfw") + "');")

        End If
        Response.Write("</script>")
    End Sub

End Class
