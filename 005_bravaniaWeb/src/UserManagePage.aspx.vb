Imports System.Resources
Imports System.Web.UI.WebControls

Public Class UserManagePage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents btndel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents DataGriduser As System.Web.UI.WebControls.DataGrid
    Protected WithEvents SqlDataAdapteruser As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents DsUser1 As dsUser
    Protected WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents btnpw As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlDataAdapteruser = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand
        Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand
        Me.DsUser1 = New dsUser
        CType(Me.DsUser1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[insertuser]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@user", System.Data.SqlDbType.NVarChar, 20))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@pwd", System.Data.SqlDbType.VarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@ksgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zjgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@tkgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@finish", System.Data.SqlDbType.Bit, 0, System.Data.ParameterDirection.Output, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@kcgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@cjks", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sj", System.Data.SqlDbType.VarChar, 20))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@email", System.Data.SqlDbType.NVarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@name", System.Data.SqlDbType.NVarChar, 12))
        '
        'SqlDataAdapteruser
        '
        Me.SqlDataAdapteruser.DeleteCommand = Me.SqlDeleteCommand1
        Me.SqlDataAdapteruser.SelectCommand = Me.SqlSelectCommand2
        Me.SqlDataAdapteruser.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "dbo.alluser", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("id", "id"), New System.Data.Common.DataColumnMapping("password", "password"), New System.Data.Common.DataColumnMapping("tkgl", "tkgl"), New System.Data.Common.DataColumnMapping("yhgl", "yhgl"), New System.Data.Common.DataColumnMapping("dwgl", "dwgl"), New System.Data.Common.DataColumnMapping("zjgl", "zjgl"), New System.Data.Common.DataColumnMapping("ksgl", "ksgl"), New System.Data.Common.DataColumnMapping("dwmc", "dwmc")})})
        Me.SqlDataAdapteruser.UpdateCommand = Me.SqlUpdateCommand1
        '
        'SqlDeleteCommand1
        '
        Me.SqlDeleteCommand1.CommandText = "dbo.[deleteuser]"
        Me.SqlDeleteCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlDeleteCommand1.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@user", System.Data.SqlDbType.NVarChar, 20))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@adm", System.Data.SqlDbType.NVarChar, 20))
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "dbo.[alluser]"
        Me.SqlSelectCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlSelectCommand2.Connection = Me.SqlConnection1
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlSelectCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwid", System.Data.SqlDbType.BigInt, 8))
        '
        'SqlUpdateCommand1
        '
        Me.SqlUpdateCommand1.CommandText = "dbo.[updateuser]"
        Me.SqlUpdateCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlUpdateCommand1.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@user", System.Data.SqlDbType.NVarChar, 20))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@pwd", System.Data.SqlDbType.VarChar, 50))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@adm", System.Data.SqlDbType.NVarChar, 20))
        '
        'DsUser1
        '
        Me.DsUser1.DataSetName = "dsUser"
        Me.DsUser1.Locale = New System.Globalization.CultureInfo("zh-CN")
        Me.DsUser1.Namespace = "http://www.tempuri.org/dsUser.xsd"
        CType(Me.DsUser1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Created in Page_Load once the thread's UI culture is set, so string lookups in
    ''' btnpw_ServerClick follow the user's language.
    ''' </summary>
    Protected LocRM As ResourceManager

    ''' <summary>
    ''' Init runs before Load, so every command and the shared SqlConnection1 exist before Page_Load
    ''' assigns the connection string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The culture lines must come first because LocRM and any formatting later in the request read
    ''' the thread culture.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        '这一段代码一定要放在所有代码的最上部
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(UserManagePage).Assembly)
        ' Every command in the page, including the one built in DataGriduser_UpdateCommand, uses
        ' this single connection.
        SqlConnection1.ConnectionString = Application("cntstr")
        Dim bool As Boolean
        ' If AdmUnit or its "AdmTable" is absent, the NullReferenceException sends the user to
        ' logon.aspx; Response.Redirect ends the request, so the lines below do not run.
        Try
            bool = AdmUnit.Tables("AdmTable").Rows.Count > 0
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        ' An existing but empty AdmTable goes to ../Default.aspx instead of the logon page.
        If bool Then
            ' The grid is filled only on the first request; the postback handlers call
            ' creatUserList themselves after changing the grid or the data.
            If Not IsPostBack Then
                creatUserList()
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub
    ''' <summary>
    ''' Fills DsUser1 for the id in the query string, binds the grid, then decides whether the
    ''' delete and password buttons and the first two grid columns are usable.
    ''' </summary>
    Private Sub creatUserList()
        Dim Rows As Integer
        ' A missing id converts to 0, so the method returns without binding and the grid stays
        ' empty.
        Dim clngDwid As Long = CLng(Request.QueryString("id"))
        If clngDwid = 0 Then
            Exit Sub
        End If
        Dim AdmTable As DataTable = AdmUnit.Tables("AdmTable")
        SqlDataAdapteruser.SelectCommand.Parameters("@dwid").Value = clngDwid
        SqlConnection1.Open()
        ' Fill adds rows through the "Table" to "dbo.alluser" mapping; the connection is opened by
        ' hand and closed after DataBind.
        Me.SqlDataAdapteruser.Fill(Me.DsUser1)
        Me.DataGriduser.DataBind()
        SqlConnection1.Close()
        ' Each AdmTable row that differs disables and hides, and the first match enables and shows
        ' and then stops, so only whether a match exists decides the result. Example: ids 3 and 7
        ' with query id 7 leave the controls enabled. An empty table leaves them as they were.
        For Rows = 0 To AdmTable.Rows.Count - 1
            If AdmTable.Rows(Rows)("id") = clngDwid Then
                btndel.Disabled = False
                btnpw.Disabled = False
                DataGriduser.Columns(0).Visible = True
                DataGriduser.Columns(1).Visible = True
                Exit For
            Else
                btndel.Disabled = True
                btnpw.Disabled = True
                DataGriduser.Columns(0).Visible = False
                DataGriduser.Columns(1).Visible = False
            End If
        Next
    End Sub
    Private Sub DataGriduser_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGriduser.PageIndexChanged

        ' The test checks the current index, not e.NewPageIndex, before the new page is stored and
        ' the grid is rebound.
        If (DataGriduser.CurrentPageIndex >= 0 And DataGriduser.CurrentPageIndex < DataGriduser.PageCount) Then

            DataGriduser.CurrentPageIndex = e.NewPageIndex

            creatUserList()

        End If

    End Sub

    Private Sub btndel_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btndel.ServerClick
        Dim i As Short
        Dim seleuser As String
        ' Posted fields that share the name "select" arrive joined by commas, so "a,b" becomes two
        ' user values.
        seleuser = Request.Form("select")
        Dim arr As String() = Split(seleuser, ",")
        ' Split of an empty or missing value yields one empty element, not zero, so the
        ' vbNullString comparison is what stops an empty selection.
        If arr.Length = 0 Or seleuser = vbNullString Then Exit Sub
        ' @adm stays the same for every delete and comes from the first row of Customer's "Users"
        ' table.
        SqlDataAdapteruser.DeleteCommand.Parameters("@adm").Value = Customer.Tables("Users").Rows(0)("id").ToString
        SqlConnection1.Open()
        For i = 1 To arr.Length
            seleuser = arr(i - 1)
            SqlDataAdapteruser.DeleteCommand.Parameters("@user").Value = seleuser
            SqlDataAdapteruser.DeleteCommand.ExecuteNonQuery()
        Next
        SqlConnection1.Close()
        ' Rebinding after the loop makes the grid show the rows that remain.
        creatUserList()
    End Sub

    Private Sub btnpw_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnpw.ServerClick
        Dim ssecurity As bravania.Web.vb.Security
        Dim i As Short
        Dim seleuser As String
        Dim newpw As String
        seleuser = Request.Form("select")
        Dim arr As String() = Split(seleuser, ",")
        If arr.Length = 0 Or seleuser = vbNullString Then Exit Sub
        ssecurity = New bravania.Web.vb.Security
        newpw = Request.Form("pwd")
        ' With no new password, Response.End stops the request after the message, so no update
        ' runs.
        If newpw = vbNullString Then
            Response.Write(LocRM.GetString("sjbwz"))
            Response.End()
        End If
        ' Every selected user receives the same value returned by EncryptPassword.
        newpw = bravania.Web.vb.Security.EncryptPassword(newpw, "md5")
        SqlDataAdapteruser.UpdateCommand.Parameters("@pwd").Value = newpw
        SqlDataAdapteruser.UpdateCommand.Parameters("@adm").Value = Customer.Tables("Users").Rows(0)("id").ToString
        SqlConnection1.Open()
        ' The loop runs i from 1 to arr.Length, so arr(i - 1) covers every element of the
        ' zero-based array.
        For i = 1 To arr.Length
            seleuser = arr(i - 1)
            SqlDataAdapteruser.UpdateCommand.Parameters("@user").Value = seleuser
            SqlDataAdapteruser.UpdateCommand.ExecuteNonQuery()
        Next
        SqlConnection1.Close()
        ' The success alert is written straight into the response, and the grid is not rebound
        ' here.
        Response.Write("<script language=javascript>")
        Response.Write("alert('" & LocRM.GetString("czcg") & "')")
        Response.Write("</script>")
    End Sub

    Private Sub DataGriduser_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGriduser.EditCommand
        ' Rebinding with EditItemIndex set makes that row render its edit controls.
        DataGriduser.EditItemIndex = e.Item.ItemIndex
        creatUserList()
    End Sub

    Private Sub DataGriduser_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGriduser.UpdateCommand
        Dim clngDwid As Long = CLng(Request.QueryString("id"))
        If clngDwid = 0 Then
            Exit Sub
        End If
        ' The edit index is cleared before the save so that the closing creatUserList call shows
        ' the row in read mode.
        DataGriduser.EditItemIndex = -1
        Dim cmd As SqlClient.SqlCommand
        Dim DWM As String
        Dim Business As TextBox
        Dim bCJKS As CheckBox
        Dim bZJGL As Boolean

        Dim alluser As String
        Dim bKSGL As CheckBox
        Dim bCJKSvalue As Boolean
        Dim name As TextBox
        Dim strname As String
        Dim bGLKSvalue As Boolean
        Dim sj As TextBox
        Dim strsj As String
        Dim email As TextBox
        Dim stremail As String
        ' The row's DataKeys entry, not any edited cell, identifies the user passed as @user.
        alluser = DataGriduser.DataKeys.Item(e.Item.ItemIndex).ToString()

        ' Controls(1) relies on the template layout: cells 3 to 5 hold check boxes and cells 8,
        ' 10, 11 and 12 hold text boxes. Moving a column breaks these casts.
        bCJKS = CType(e.Item.Cells(3).Controls(1), CheckBox)
        bCJKSvalue = bCJKS.Checked

        Dim bZJGL_CheckBox As CheckBox = CType(e.Item.Cells(4).Controls(1), CheckBox)
        bZJGL = bZJGL_CheckBox.Checked

        bKSGL = CType(e.Item.Cells(5).Controls(1), CheckBox)
        bGLKSvalue = bKSGL.Checked

        name = CType(e.Item.Cells(8).Controls(1), TextBox)
        strname = name.Text

        sj = CType(e.Item.Cells(10).Controls(1), TextBox)
        strsj = sj.Text

        email = CType(e.Item.Cells(11).Controls(1), TextBox)
        stremail = email.Text


        Business = CType(e.Item.Cells(12).Controls(1), TextBox)
        DWM = Business.Text

        ' The command is built on each save rather than in InitializeComponent, but it shares
        ' SqlConnection1.
        cmd = New System.Data.SqlClient.SqlCommand()
        cmd.Connection = SqlConnection1
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.CommandText = "dbo.updateuserdata"
        cmd.Parameters.Add("@optionUser", SqlDbType.NVarChar, 20)
        cmd.Parameters.Add("@dwid", SqlDbType.BigInt)
        cmd.Parameters.Add("@user", SqlDbType.NVarChar, 20)
        cmd.Parameters.Add("@name", SqlDbType.NVarChar, 12)
        cmd.Parameters.Add("@ksgl", SqlDbType.Bit, 20)
        cmd.Parameters.Add("@zjgl", SqlDbType.Bit, 20)
        cmd.Parameters.Add("@business", SqlDbType.NVarChar, 0)
        cmd.Parameters.Add("@cjks", SqlDbType.Bit, 20)
        cmd.Parameters.Add("@sj", SqlDbType.VarChar, 20)
        cmd.Parameters.Add("@email", SqlDbType.NVarChar, 50)

        cmd.Parameters("@dwid").Value = clngDwid
        cmd.Parameters("@user").Value = alluser
        ' @optionUser comes from the same Customer row as @adm in the button handlers.
        cmd.Parameters("@optionUser").Value = Customer.Tables("Users").Rows(0)("id").ToString
        cmd.Parameters("@name").Value = strname
        cmd.Parameters("@ksgl").Value = bGLKSvalue
        cmd.Parameters("@zjgl").Value = bZJGL
        cmd.Parameters("@business").Value = DWM
        cmd.Parameters("@cjks").Value = bCJKSvalue
        cmd.Parameters("@sj").Value = strsj
        cmd.Parameters("@email").Value = stremail

        SqlConnection1.Open()
        cmd.ExecuteNonQuery()
        SqlConnection1.Close()
        creatUserList()

    End Sub

    ''' <summary>
    ''' Edits are dropped without saving, and the row is rebound in read mode.
    ''' </summary>
    Private Sub DataGriduser_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGriduser.CancelCommand

        DataGriduser.EditItemIndex = -1

        creatUserList()

    End Sub
End Class
