Public Class ExamListPage
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection
        Me.SqlCmdcjks = New System.Data.SqlClient.SqlCommand
        '
        'SqlContenet
        '
        Me.SqlContenet.ConnectionString = CType(Application("cntstr"), String)
        '
        'SqlCmdcjks
        '
        Me.SqlCmdcjks.CommandText = "dbo.[examlist]"
        Me.SqlCmdcjks.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCmdcjks.Connection = Me.SqlContenet
        Me.SqlCmdcjks.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCmdcjks.Parameters.Add(New System.Data.SqlClient.SqlParameter("@userid", System.Data.SqlDbType.VarChar, 20))

    End Sub
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCmdcjks As System.Data.SqlClient.SqlCommand

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

        LocRM = New System.Resources.ResourceManager("strings", GetType(ExamListPage).Assembly)

        Dim gf As Boolean
        Try
            ' The flag holds only when the value's text starts with an uppercase T; a Boolean True
            ' gives "True", for example. A missing Customer throws NullReferenceException, which
            ' sends the user to logon.aspx.
            gf = Customer.Tables("Users").Rows(0)("cjks").ToString().Chars(0) = "T"
        Catch nr As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If gf = True Then
            If Not IsPostBack Then
                SqlCmdcjks.Parameters("@userid").Value = Customer.Tables("Users").Rows(0)("id").ToString()
                SqlContenet.Open()
                Dim dr As System.Data.SqlClient.SqlDataReader = Me.SqlCmdcjks.ExecuteReader
                Me.DataGrid1.DataSource = dr
                ' DataKeyField must be set before DataBind so that DataKeys gets filled. The grid
                ' keeps those keys in view state, so DataGrid1_ItemCommand can read them on
                ' postback without binding again.
                Me.DataGrid1.DataKeyField = "代号"
                DataGrid1.DataBind()
                dr.Close()
                dr = Nothing
                SqlContenet.Close()
                SqlContenet = Nothing
            End If
        End If


    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
        Select Case e.CommandName
            Case "Select"
                ' e.Item.ItemIndex is the row's position on the grid, and DataKeys uses the same
                ' position to give that row's key.
                Dim examid As String = Me.DataGrid1.DataKeys(e.Item.ItemIndex).ToString()
                Dim hc As New System.Web.HttpCookie("examid")
                hc.Value = examid
                Response.Cookies.Add(hc)
                Response.Redirect("jxks.aspx")
        End Select
    End Sub
End Class
