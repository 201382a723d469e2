' Handles a page that shows, saves and deletes one type-5 record tied to the query-string key
' "kd", and renders it into Lblep through vb.examrule.storetypetest5. Init builds one shared
' SqlConnection and stored-procedure SqlCommand, Load sets their connection string plus the
' culture and resource manager, and the click handlers run after that and rely on all three. Each
' handler clears the shared command's parameters, opens the connection for one call and closes it
' again. Page_Load renders only on the first GET, and the save and delete handlers re-render or
' clear the label themselves.
Imports System
Imports System.Web.UI.WebControls
Imports Microsoft.Web.UI.WebControls
Imports System.Data.SqlClient

Public Class stor5
    Inherits PageBase
    ''' <summary>
    ''' Created in Page_Load for the "strings" resources of this assembly; the handlers read every
    ''' alert text from it, which works because Load always runs before postback events.
    ''' </summary>
    Protected Strings As System.Resources.ResourceManager

#Region "Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCnt = New System.Data.SqlClient.SqlConnection
        Me.DbCommand = New System.Data.SqlClient.SqlCommand
        '
        'DbCommand
        '
        Me.DbCommand.CommandType = CommandType.StoredProcedure
        Me.DbCommand.Connection = Me.SqlCnt
    End Sub

    ''' <summary>
    ''' Init runs before Load, so SqlCnt exists when Page_Load assigns its connection string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Together these set an absolute expiry one day in the past, zero expiry and no-cache
        ' headers, so the browser refetches the page after every save or delete.
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        ' The specific culture drives formatting, and the UI culture picks the resource language
        ' used by Strings.GetString.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        Strings = New System.Resources.ResourceManager("strings", GetType(stor5).Assembly)

        '在此处放置用户代码以初始化页面
        '在此处放置用户代码以初始化页面
        Me.SqlCnt.ConnectionString = CType(Application("cntstr"), String)
        Dim rlt As Boolean
        Try
            ' rlt is true only when the first character of "tkgl" in the first Users row is "T"; a
            ' null reference here sends the user to logon.aspx, and Response.Redirect ends the
            ' response.
            rlt = CStr(Customer.Tables("Users").Rows(0)("tkgl").ToString().Chars(0)) = "T"
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If rlt Then
            ' Only the first GET renders from the query string; postbacks get their output from
            ' the click handlers.
            If Not IsPostBack Then
                Response.Cookies("tx").Value = "5"
                ' CType turns a missing value (Nothing) into 0, which skips the lookup; a
                ' non-numeric value throws instead.
                Dim kcd As Long = CType(Request.QueryString("kd"), Long)
                Dim id As Long = CType(Request.QueryString("td"), Long)
                ' Both keys must be nonzero: kd=12 with td=0 loads nothing and leaves Lblep as it
                ' is.
                If Not (id = 0) And Not (kcd = 0) Then
                    DbCommand.Parameters.Clear()
                    ' Returns seven columns: two option texts, two optional texts, the key, then
                    ' the minimum and maximum as Int16.
                    DbCommand.CommandText = "dbo.[sl_t5_More]"
                    DbCommand.CommandType = CommandType.StoredProcedure
                    DbCommand.Parameters.Add("@id", SqlDbType.BigInt)
                    DbCommand.Parameters("@id").Direction = ParameterDirection.Input
                    DbCommand.Parameters("@id").Value = id
                    DbCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
                    DbCommand.Parameters("@kcid").Direction = ParameterDirection.Input
                    DbCommand.Parameters("@kcid").Value = kcd
                    SqlCnt.Open()
                    Dim sdr As SqlDataReader = DbCommand.ExecuteReader()
                    If sdr.Read() Then
                        Dim optionA As String = sdr.GetSqlString(0).Value
                        Dim optionB As String = sdr.GetSqlString(1).Value
                        Dim optionC As String
                        Dim optionD As String
                        ' If column 2 is NULL, .Value throws and the exception is swallowed, so
                        ' optionC and optionD both stay Nothing even when column 3 has a value.
                        Try
                            optionC = sdr.GetSqlString(2).Value
                            optionD = sdr.GetSqlString(3).Value
                        Catch
                        End Try
                        Dim key As String = sdr.GetSqlString(4).Value
                        Dim mink As Int16 = sdr.GetSqlInt16(5).Value
                        Dim maxk As Int16 = sdr.GetSqlInt16(6).Value
                        Dim examrule As New vb.examrule
                        Lblep.Text = examrule.storetypetest5(CStr(id), mink, maxk, optionA, optionB, optionC, optionD, key)
                    End If
                    sdr.Close()
                    SqlCnt.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the record: it checks that the current user created the "kd" entry, validates the
    ''' form, inserts or updates depending on Tbmode, then re-renders Lblep.
    ''' </summary>
    Private Sub Bttj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        Dim kcd As Long = CType(Request.QueryString("kd"), Long)
        If kcd = 0 Then Exit Sub
        Dim userId As String = Customer.Tables("Users").Rows(0)("id").ToString()
        DbCommand.Parameters.Clear()
        DbCommand.CommandText = "dbo.sl_kcxx_adm"
        DbCommand.Parameters.Add("@id", SqlDbType.BigInt)
        DbCommand.Parameters("@id").Value = kcd
        Dim createId As String = "" '建立者
        SqlCnt.Open()
        Dim sdr As SqlDataReader = DbCommand.ExecuteReader()
        If sdr.Read() Then
            Try
                ' A NULL creator column throws here and leaves createId as "", so the check below
                ' rejects it.
                createId = sdr.GetSqlString(0).Value
            Catch
            End Try
        End If
        sdr.Close()
        SqlCnt.Close()
        ' Only the creator may save; createId "37" with userId "37" passes, while "" or any other
        ' id gets the resource alert.
        If createId = "" Or createId <> userId Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + Strings.GetString("zqfw") + "')")
            Response.Write("</script>")
            Return
        End If
        ' IsNumeric accepts values outside -32768..32767, and the Int16 conversions below throw on
        ' those.
        If Not IsNumeric(tbmink.Text) Or Not IsNumeric(MaxKeyBox.Text) Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + Strings.GetString("dkbhf") + "')")
            Response.Write("</script>")
            Return
        End If
        Dim minkey As Int16 = CType(tbmink.Text, Int16)
        Dim maxkey As Int16 = CType(MaxKeyBox.Text, Int16)
        ' An inverted range exits with no alert (min 3, max 2); equal bounds are allowed.
        If maxkey < minkey Then
            Exit Sub
        End If
        Dim chts1 As String = Request.Form("tbnra")
        Dim chts2 As String = Request.Form("tbnrb")
        ' Texts A and B are required; C and D may be empty or absent.
        If chts1 = "" Or chts2 = "" Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + Strings.GetString("abxx") + "')")
            Response.Write("</script>")
            Exit Sub
        End If
        Dim chts3 As String = Request.Form("tbnrc")
        Dim chts4 As String = Request.Form("tbnrd")
        ' @key is declared Char(1), so a longer posted key is cut to its first character when
        ' sent.
        Dim key As String = Request.Form("key")
        If key = "" Then
            Response.Write("<script language=javascript>")
            Response.Write("alert('" + Strings.GetString("srkey") + "')")
            Response.Write("</script>")
            Exit Sub
        End If
        ' Any Tbmode other than "insert" or "edit" skips both branches and renders the posted
        ' values with stid 0.
        Dim action As String = Request.Form("Tbmode")
        Dim succeed As Boolean
        Dim stid As Long
        ' in_t5 reports through output parameters, which can be read only after ExecuteNonQuery
        ' has finished.
        If action = "insert" Then
            DbCommand.Parameters.Clear()
            DbCommand.CommandText = "dbo.[in_t5]"
            DbCommand.Parameters.Add("@kemu", SqlDbType.BigInt)
            DbCommand.Parameters("@kemu").Value = kcd
            DbCommand.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@a").Value = chts1
            DbCommand.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@b").Value = chts2
            DbCommand.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@c").Value = chts3
            DbCommand.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@d").Value = chts4
            DbCommand.Parameters.Add("@key", SqlDbType.Char, 1)
            DbCommand.Parameters("@key").Value = key
            DbCommand.Parameters.Add("@mink", SqlDbType.SmallInt)
            DbCommand.Parameters("@mink").Value = minkey
            DbCommand.Parameters.Add("@maxk", SqlDbType.SmallInt)
            DbCommand.Parameters("@maxk").Value = maxkey
            DbCommand.Parameters.Add("@succeed", SqlDbType.Bit)
            DbCommand.Parameters("@succeed").Direction = ParameterDirection.Output
            DbCommand.Parameters.Add("@stid", SqlDbType.BigInt)
            DbCommand.Parameters("@stid").Direction = ParameterDirection.Output
            SqlCnt.Open()
            DbCommand.ExecuteNonQuery()
            SqlCnt.Close()
            succeed = CType(DbCommand.Parameters("@succeed").Value, Boolean)
            stid = CType(DbCommand.Parameters("@stid").Value, Long)
            ' On failure the alert is shown and the stored record with the returned stid is
            ' loaded, so the label shows what the database holds and not the posted values.
            If Not succeed Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + Strings.GetString("yjcz") + "')")
                Response.Write("</script>")
                DbCommand.Parameters.Clear()
                DbCommand.CommandText = "dbo.[sl_t5_More]"
                DbCommand.CommandType = CommandType.StoredProcedure
                DbCommand.Parameters.Add("@id", SqlDbType.BigInt)
                DbCommand.Parameters("@id").Direction = ParameterDirection.Input
                DbCommand.Parameters("@id").Value = stid
                DbCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
                DbCommand.Parameters("@kcid").Direction = ParameterDirection.Input
                DbCommand.Parameters("@kcid").Value = kcd
                SqlCnt.Open()
                sdr = DbCommand.ExecuteReader()
                If sdr.Read() Then
                    chts1 = sdr.GetSqlString(0).Value
                    chts2 = sdr.GetSqlString(1).Value
                    ' Blanking these first means a NULL column 2 leaves both texts empty, and a
                    ' NULL column 3 leaves only chts4 empty.
                    chts3 = ""
                    chts4 = ""
                    Try
                        chts3 = sdr.GetSqlString(2).Value
                        chts4 = sdr.GetSqlString(3).Value
                    Catch
                    End Try
                    key = sdr.GetSqlString(4).Value
                    minkey = sdr.GetSqlInt16(5).Value
                    maxkey = sdr.GetSqlInt16(6).Value
                End If
                sdr.Close()
                SqlCnt.Close()
            End If
        ElseIf action = "edit" Then
            ' The edit target comes from the posted "serial"; a missing or zero value is rejected
            ' with the same alert used when no row is found.
            stid = CType(Request.Form("serial"), Long)
            If stid = 0 Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + Strings.GetString("sjbwz") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            ' sl_t5_More serves only as an existence check here: if no row pairs this stid with
            ' kcd, the update is refused.
            DbCommand.Parameters.Clear()
            DbCommand.CommandText = "dbo.[sl_t5_More]"
            DbCommand.CommandType = CommandType.StoredProcedure
            DbCommand.Parameters.Add("@id", SqlDbType.BigInt)
            DbCommand.Parameters("@id").Direction = ParameterDirection.Input
            DbCommand.Parameters("@id").Value = stid
            DbCommand.Parameters.Add("@kcid", SqlDbType.BigInt)
            DbCommand.Parameters("@kcid").Direction = ParameterDirection.Input
            DbCommand.Parameters("@kcid").Value = kcd
            SqlCnt.Open()
            sdr = DbCommand.ExecuteReader()
            Dim inCourse As Boolean = sdr.Read()
            sdr.Close()
            SqlCnt.Close()
            If Not inCourse Then
                Response.Write("<script language=javascript>")
                Response.Write("alert('" + Strings.GetString("sjbwz") + "')")
                Response.Write("</script>")
                Exit Sub
            End If
            DbCommand.Parameters.Clear()
            ' up_t5 returns nothing, so the update is not checked and the posted values are
            ' rendered as they are.
            DbCommand.CommandText = "dbo.[up_t5]"
            DbCommand.Parameters.Add("@id", SqlDbType.BigInt)
            DbCommand.Parameters("@id").Value = stid
            DbCommand.Parameters.Add("@a", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@a").Value = chts1
            DbCommand.Parameters.Add("@b", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@b").Value = chts2
            DbCommand.Parameters.Add("@c", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@c").Value = chts3
            DbCommand.Parameters.Add("@d", SqlDbType.NVarChar, 450)
            DbCommand.Parameters("@d").Value = chts4
            DbCommand.Parameters.Add("@key", SqlDbType.Char, 1)
            DbCommand.Parameters("@key").Value = key
            DbCommand.Parameters.Add("@mink", SqlDbType.SmallInt)
            DbCommand.Parameters("@mink").Value = minkey
            DbCommand.Parameters.Add("@maxk", SqlDbType.SmallInt)
            DbCommand.Parameters("@maxk").Value = maxkey
            SqlCnt.Open()
            DbCommand.ExecuteNonQuery()
            SqlCnt.Close()
        End If
        ' After an insert failure this renders the reloaded database values; otherwise it renders
        ' the posted ones.
        Dim examrule As New vb.examrule
        Lblep.Text = examrule.storetypetest5(CStr(stid), minkey, maxkey, chts1, chts2, chts3, chts4, key)
    End Sub

    Private Sub Btndel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btndel.Click
        Dim stid As Long = CType(Request.Form("serial"), Long)
        If stid = 0 Then Exit Sub
        ' A separate command on the shared connection, so DbCommand's parameters are left
        ' untouched.
        Dim DelTest As New SqlCommand
        Dim userId As String = Customer.Tables("Users").Rows(0)("id").ToString()
        DelTest.Connection = Me.SqlCnt
        DelTest.CommandType = CommandType.StoredProcedure
        DelTest.Parameters.Clear()
        DelTest.CommandText = "dbo.dl_t5_DelTest"
        DelTest.Parameters.Add("@executer", SqlDbType.NVarChar, 20)
        DelTest.Parameters.Add("@delid", SqlDbType.BigInt)
        DelTest.Parameters.Add("@succeed", SqlDbType.Bit)
        DelTest.Parameters("@succeed").Direction = ParameterDirection.Output
        DelTest.Parameters("@executer").Value = userId
        DelTest.Parameters("@delid").Value = stid
        Dim succeed As Boolean
        Me.SqlCnt.Open()
        DelTest.ExecuteNonQuery()
        Me.SqlCnt.Close()
        succeed = CType(DelTest.Parameters("@succeed").Value, Boolean)
        ' One script block wraps whichever alert follows, the success text or the refusal text.
        Response.Write("<script language=javascript>")
        If succeed Then
            Response.Write("alert('" + Strings.GetString("czcg") + "');")
            Lblep.Text = ""
        Else
            Response.Write("alert('" + Strings.GetString("zqfw") + "');")
        End If
        Response.Write("</script>")
    End Sub
End Class
