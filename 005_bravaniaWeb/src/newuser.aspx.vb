Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class newuser
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[insertuser]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@user", System.Data.SqlDbType.NVarChar, 20))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@name", System.Data.SqlDbType.NVarChar, 12))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@pwd", System.Data.SqlDbType.VarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@ksgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zjgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@tkgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@kcgl", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@cjks", System.Data.SqlDbType.Bit, 1))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sj", System.Data.SqlDbType.VarChar, 20))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@email", System.Data.SqlDbType.NVarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@finish", System.Data.SqlDbType.Bit, 1, System.Data.ParameterDirection.Output, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@business", System.Data.SqlDbType.NVarChar, 10))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@optionUser", System.Data.SqlDbType.NVarChar, 20))

    End Sub
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents btcr As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Tbpwd As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的行！
        InitializeComponent()
    End Sub

#End Region

    Protected LocRM As System.Resources.ResourceManager


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = _
            System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = _
            New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(newuser).Assembly)

        '在此处放置初始化页的用户代码
        SqlConnection1.ConnectionString = Application("cntstr")
        Dim myrwcount As Boolean
        Try
            ' True only when AdmUnit holds at least one AdmTable row. A missing AdmUnit throws
            ' NullReferenceException and sends the visitor to logon.
            myrwcount = AdmUnit.Tables("AdmTable").Rows.Count > 0
        Catch onr As NullReferenceException
            ' This overload ends the response, so the check below is never reached after it.
            Response.Redirect("logon.aspx")
        End Try

        If Not myrwcount Then
            ' Visitors without admin-unit rows are sent back to the site's default page.
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Validates the posted form, hashes the password, fills every insertuser parameter and runs
    ''' the procedure once. Each message written here is followed by Response.End, which stops the
    ''' page at that point.
    ''' </summary>
    Private Sub btcr_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btcr.ServerClick
        Dim user As String = Request.Form("TBuser")
        If user = "" Then
            Response.Write(LocRM.GetString("sryhm"))
            Response.End()
        End If
        Dim pwd As String = Request.Form("Tbpwd")
        If pwd = "" Then
            Response.Write(LocRM.GetString("srmm"))
            Response.End()
        End If
        Dim dwid As Int64
        ' A missing id converts to 0 and the click returns silently without inserting anything.
        dwid = Request.QueryString("id")
        If dwid = 0 Then
            Exit Sub
        End If

        Dim blcjks As Boolean
        Dim blksgl As Boolean
        Dim blzjgl As Boolean

        Dim sec As New bravania.Web.vb.Security
        ' Only the MD5 form produced by EncryptPassword is passed to @pwd.
        pwd = bravania.Web.vb.Security.EncryptPassword(pwd, "md5")

        ' A checked HTML checkbox posts "on" and an unchecked one posts nothing, so an unchecked
        ' box gives False.
        blcjks = Request.Form("CheckBoxcjks") = "on"
        blksgl = Request.Form("CheckBoxks") = "on"
        blzjgl = Request.Form("CheckBoxzj") = "on"
        Dim sj As String = Request.Form("Textboxsj")
        Dim email As String = Request.Form("Textboxemail")
        SqlCommand1.Parameters("@sj").Value = sj
        SqlCommand1.Parameters("@email").Value = email

        Dim nm As String = Request.Form("Textboxnm")
        SqlCommand1.Parameters("@name").Value = nm
        ' @optionUser records the id of the logged-in customer who creates the account.
        SqlCommand1.Parameters("@optionUser").Value = _
            Customer.Tables("Users").Rows(0).Item("id").ToString
        SqlCommand1.Parameters("@user").Value = user
        SqlCommand1.Parameters("@pwd").Value = pwd
        SqlCommand1.Parameters("@cjks").Value = blcjks
        ' kcgl, dwgl and tkgl are always False, so accounts created here never get those three
        ' flags.
        SqlCommand1.Parameters("@kcgl").Value = False
        SqlCommand1.Parameters("@dwgl").Value = False
        SqlCommand1.Parameters("@ksgl").Value = blksgl
        SqlCommand1.Parameters("@tkgl").Value = False
        SqlCommand1.Parameters("@zjgl").Value = blzjgl
        SqlCommand1.Parameters("@business").Value = Request.Form("Textboxzw")
        SqlCommand1.Parameters("@dwid").Value = dwid
        SqlConnection1.Open()
        SqlCommand1.ExecuteNonQuery()
        SqlConnection1.Close()

        ' @finish holds 0 when the procedure reports no insert, and the page then writes the yhcz
        ' resource message. The output value is still readable after the connection is closed.
        If SqlCommand1.Parameters("@finish").Value = 0 Then
            Response.Write(LocRM.GetString("yhcz"))
            Response.End()
        End If
    End Sub

End Class
