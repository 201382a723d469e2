Imports Microsoft.Web.UI.WebControls
Imports bravania.Web.vb

''' <summary>
''' Shows the course/unit tree to users whose "tkgl" column starts with "T". Everyone else is sent
''' to the default page, and a missing Customer leads to logon.
''' </summary>
Public Class UnitTreePage
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        TreeData = New System.Data.DataSet

        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).BeginInit()

        '
        'TreeData
        '
        Me.TreeData.DataSetName = "NewDataSet"
        Me.TreeData.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '搁置用户代码以初始化页。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents TreeData As System.Data.DataSet
    Protected WithEvents NodeTree As Microsoft.Web.UI.WebControls.TreeView

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", GetType(CourseManagePage).Assembly)
        Dim bl As Boolean
        SqlConnection1.ConnectionString = Application.Item("cntstr")
        '题库管理
        Try
            bl = Customer.Tables("Users").Rows(0).Item("tkgl").ToString.Chars(0) = "T"
        Catch objerr As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If bl = True Then
            ' The tree is queried and built only on the first request. Postbacks do not rebuild
            ' it.
            If Not IsPostBack Then
                createTree()
            End If

        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub
    '建立树
    Private Sub createTree()
        ' The root node has id 1 and the "kmxx" resource text. Its children are rows whose bdwdm
        ' equals 1, and the current user's id is passed down so that matching nodes can be marked.
        NodeTree.Nodes.Clear()
        CreateDataSet()

        Dim node As New Microsoft.Web.UI.WebControls.TreeNode
        node.ID = 1
        node.Text = LocalResources.GetString("kmxx")

        Dim s As String = Customer.Tables("Users").Rows(0).Item("id").ToString
        intiTree(s, node.Nodes, 1, 1)
        NodeTree.Nodes.Add(node)
    End Sub
    '创建数据集
    Private Sub CreateDataSet()
        ' Fills the "tree" table from the stored procedure dbo.treekc. The connection is opened
        ' before Fill and closed after it.
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter

        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.CommandText = "dbo.treekc"
        sqlcmd.Connection = SqlConnection1
        da.SelectCommand = sqlcmd

        SqlConnection1.Open()
        da.Fill(TreeData, "tree")
        SqlConnection1.Close()
    End Sub

    ''' <summary>
    ''' Recursive. For each row whose bdwdm equals parentId, a child node is added, and the routine
    ''' is called again with that row's id. A row with id 5 under parent 1 therefore gets its own
    ''' children from rows whose bdwdm is "5". The glid argument is passed along unchanged.
    ''' </summary>
    Private Sub intiTree(ByVal user As String, ByRef Nds As TreeNodeCollection, ByVal parentId As Integer, ByVal glid As Long)
        Dim dv As New DataView
        dv.Table = TreeData.Tables("tree")
        dv.RowFilter = "bdwdm='" & parentId & "'"
        ' The parent node turns green and calls dplay(1) only when it has no child rows and its
        ' NodeData equals the user id. Every other parent is red and calls dplay(0). "And"
        ' evaluates both sides.
        If dv.Count = 0 And Nds.Parent.nodedata = user Then
            Nds.Parent.NavigateUrl = "javascript:dplay(1)"
            Nds.Parent.DefaultStyle.CssText = "color:green"
        Else
            Nds.Parent.NavigateUrl = "javascript:dplay(0)"
            Nds.Parent.DefaultStyle.CssText = "color:red"
        End If


        For Each drv As DataRowView In dv
            Dim id As Long = CLng(drv.Item("id"))

            Dim Node As New Microsoft.Web.UI.WebControls.TreeNode
            Node.ID = id
            Node.Text = CStr(drv.Item("dwmc"))
            ' NodeData stores the "adm" column, which the next recursive call compares with the
            ' user id.
            Node.NodeData = drv.Item("adm").ToString
            Nds.Add(Node)
            intiTree(user, Nds(Nds.Count - 1).Nodes, id, glid)
        Next
    End Sub

End Class
