Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Public Class QuestionAddPage
    Inherits PageBase
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
        Me.ds = New System.Data.DataSet
        CType(Me.ds, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = "dbo.[insertsj]"
        Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand2.Connection = Me.SqlConnection1
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@kcid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, 19, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@title", System.Data.SqlDbType.NVarChar, 428))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@author", System.Data.SqlDbType.NVarChar, 12))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@mink", System.Data.SqlDbType.SmallInt))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@maxk", System.Data.SqlDbType.SmallInt))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sjid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Output, False, 19, 0, "", System.Data.DataRowVersion.Current, Nothing))
        '
        'ds
        '
        Me.ds.DataSetName = "NewDataSet"
        Me.ds.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.ds, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '由 CODEGEN 需要此调用。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents ds As System.Data.DataSet
    Protected WithEvents sjbt As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents kcTree As Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents mink As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents maxk As System.Web.UI.HtmlControls.HtmlInputText
    Protected LocRM As System.Resources.ResourceManager

    ''' <summary>
    ''' Uses the same zjgl "T" permission check as the theme page. Only on the first request does it
    ''' set the button captions and build the course tree from the kctree procedure, starting with
    ''' the children of parent 1.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SqlConnection1.ConnectionString = CStr(Application("cntstr"))
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New  _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New Resources.ResourceManager("strings", GetType(QuestionAddPage).Assembly)
        Dim top10 As Boolean
        Try
            top10 = (Customer.Tables("Users").Rows.Item(0).Item("zjgl").ToString().Chars(0) = "T")
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try

        If top10 Then
            If Not IsPostBack Then
                tj.Text = LocRM.GetString("set")
                cz.Value = LocRM.GetString("reset")

                '在此处放置用户代码以初始化页面
                Dim xid As String '可能传的nodeid值
                xid = Request.QueryString("id")
                If xid = "" Then xid = "1"

                CreateDataSet()
                intiTree(kcTree.Nodes, 1)
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub
    Protected WithEvents cz As System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents tj As System.Web.UI.WebControls.Button

    Private Sub tj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tj.Click
        Dim i As Long
        Dim st1 As String
        Dim mi, ma As Int16
        st1 = sjbt.Value
        If st1 = "" Then
            Dim objCookie As New HttpCookie("error")
            objCookie.Value = LocRM.GetString("srbt")
            Response.Cookies.Add(objCookie)
            Response.Redirect("../error.aspx", True)
        End If

        ' tbkc is a posted form field that the tree's selectkc links fill. Val reads only the
        ' leading number, so "12abc" gives 12 and text with no number gives 0, which the check
        ' below rejects.
        i = CLng(Val(Request.Form("tbkc")))
        If i < 1 Then
            Dim objCookie As New HttpCookie("error")
            objCookie.Value = LocRM.GetString("xzkc")
            Response.Cookies.Add(objCookie)
            Response.Redirect("../error.aspx", True)
        End If

        mi = CShort(Val(mink.Value))
        ma = CShort(Val(maxk.Value))
        ' Both values must be at least 1 and min must not exceed max. For example, min 3 with max
        ' 2 is rejected, while 2 and 2 is accepted.
        If mi < 1 Or ma < 1 Or mi > ma Then
            Dim objCookie As New HttpCookie("error")
            objCookie.Value = LocRM.GetString("dkbhf")
            Response.Cookies.Add(objCookie)
            Response.Redirect("../error.aspx", True)
        Else
            SqlCommand2.Parameters("@mink").Value = mi
            SqlCommand2.Parameters("@maxk").Value = ma
            SqlCommand2.Parameters("@kcid").Value = i
            SqlCommand2.Parameters("@title").Value = st1
            SqlCommand2.Parameters("@author").Value = Customer.Tables("Users").Rows.Item(0).Item("id").ToString()

            SqlConnection1.Open()
            SqlCommand2.ExecuteNonQuery()
            SqlConnection1.Close()

            Dim sjid As Long
            Try
                ' If the procedure leaves @sjid as DBNull, CLng throws InvalidCastException and
                ' the user sees the sjcz error instead of getting a paperid cookie.
                sjid = CLng(SqlCommand2.Parameters("@sjid").Value)
            Catch ex As System.InvalidCastException
                Response.Cookies("error").Value = LocRM.GetString("sjcz")
                Response.Redirect("../error.aspx", True)
                Exit Sub
            End Try

            ' PaperThemeAddPage reads this cookie as the paper to which it adds themes.
            Response.Cookies("paperid").Value = CStr(sjid)
            Response.Redirect("editpaper.htm")
        End If
    End Sub

    '---------------用数据集合创建树-----------------
    Private Sub CreateDataSet()
        ' Loads the whole course hierarchy into the "tree" table of ds in one call, and intiTree
        ' then reads it from memory.
        Dim cmd As New SqlCommand()
        cmd.CommandText = "dbo.[kctree]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = SqlConnection1
        cmd.Parameters.Add(New SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, 10, 0, "", DataRowVersion.Current, Nothing))
        Dim SqlAdp As New SqlDataAdapter()
        SqlAdp.SelectCommand = cmd

        SqlAdp.SelectCommand.Connection = SqlConnection1
        SqlAdp.Fill(ds, "tree")

    End Sub
    ''' <summary>
    ''' Builds the tree depth-first. The RowFilter selects rows whose PARENTID equals parentId,
    ''' compared as a quoted string. Each row becomes a node with ID NODEID and text NODENAME, and
    ''' the method then recurses into the node just added.
    ''' </summary>
    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Long)
        Dim mydv As New DataView()
        mydv.Table = ds.Tables("tree")
        mydv.RowFilter = "PARENTID='" & CStr(parentId) & "'"
        Dim rv As DataRowView
        For Each rv In mydv
            Dim nd As New Microsoft.Web.UI.WebControls.TreeNode()
            Dim idid As Long
            idid = CLng(rv("NODEID"))
            nd.ID = CStr(idid)
            nd.Text = CStr(rv("NODENAME"))

            Dim lxv As New DataView()
            Dim lx As Byte
            lxv.Table = ds.Tables("tree")
            lxv.RowFilter = "PARENTID='" & CStr(idid) & "'"
            lx = CByte(lxv.Count)
            ' Only nodes with no children get a selectkc link, so only leaf courses can be chosen.
            ' JavaScriptStringEncode escapes quotes in the name so the single-quoted literal stays
            ' intact.
            If lxv.Count = 0 Then
                nd.NavigateUrl = "javascript:selectkc('" & HttpUtility.JavaScriptStringEncode(nd.Text) & "','" & idid & "')"
            End If

            Nds.Add(nd)
            intiTree(Nds.Item(Nds.Count - 1).Nodes, idid)
        Next
    End Sub

End Class
