' Lets the "system" user view and rename the unit name, and shows a serial value beside it.
' Page_Init builds the stored-procedure command. Page_Load then sets the command's connection
' string and checks the logon. The button handler runs the command and reloads the name, so it
' relies on Page_Load having run first on that postback.
Imports bravania.Web.vb
Imports bravania.SystemFramework
Imports bravania.Common

Public Class UnitNamePage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    'Web 窗体设计器都需要此调用。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = "dbo.[updatadwmc]"
        Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand2.Connection = Me.SqlConnection1
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@newname", System.Data.SqlDbType.NVarChar, 250))

    End Sub
    Protected WithEvents Buttongg As System.Web.UI.WebControls.Button
    Protected WithEvents UnitNameTextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Lblserial As System.Web.UI.WebControls.Label
    Protected WithEvents UnitNameLabel As System.Web.UI.WebControls.Label
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(UnitNamePage).Assembly)
        SqlConnection1.ConnectionString = Application("cntstr")
        ' A missing Customer means no one is logged on, and Redirect with True ends the response
        ' here.
        If Customer Is Nothing Then
            Response.Redirect("logon.aspx", True)
        Else
            ' Only a user whose first Users row has id "system" may use this page, and everyone
            ' else is sent to ../Default.aspx.
            If Customer.Tables("Users").Rows(0)("id").ToString = "system" Then
                '在此处放置初始化页的用户代码
                If Me.IsPostBack = False Then
                    Dim unit As New bravania.DataAccess.Units
                    Me.UnitNameLabel.Text = unit.LoadUnitName
                    unit = Nothing
                    Dim sql As New bravania.Web.vb.Security

                    Me.Lblserial.Text = sql.softserial
                End If
            Else
                Response.Redirect("../Default.aspx")
            End If
        End If
    End Sub


    Private Sub Buttongg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Buttongg.Click
        Dim gg As String
        gg = Trim(Me.UnitNameTextBox.Text)
        ' Input is trimmed first, so a name made only of spaces is ignored and nothing is sent to
        ' the database.
        If gg = "" Then
            Exit Sub
        Else
            ' The trimmed text goes to dbo.[updatadwmc] as @newname, and the declared
            ' @RETURN_VALUE is not read afterwards.
            SqlCommand2.Parameters("@newname").Value = gg
            SqlConnection1.Open()
            SqlCommand2.ExecuteNonQuery()
            SqlConnection1.Close()
            Dim unit As New bravania.DataAccess.Units
            ' The name is read back after the update, so the label shows what was stored, not what
            ' was typed.
            UnitNameLabel.Text = unit.LoadUnitName
            unit = Nothing
        End If
    End Sub
    Private Sub btnreg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim gg As String
        If gg = "" Then
            Exit Sub
        Else
            Dim ds
            ds = New System.Data.DataSet
            ds.ReadXml(Server.MapPath("web.config"))
            ds.Tables(1).Rows(1)(1) = gg
            ds.AcceptChanges()
            ds.WriteXml(Server.MapPath("web.config"))
            ds.Clear()
            ds.Dispose()
            Response.Cookies("error").Value = LocRM.GetString("reg")
            Response.Redirect("../error.aspx")
        End If
    End Sub
End Class
