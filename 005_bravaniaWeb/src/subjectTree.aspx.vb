''' <summary>
''' Shows a tree of rows from the stored procedure dbo.treekc under one root node, whose ID is 1 and
''' whose text is the localized "kmxx" string. Page_Load sets the cultures and builds LocRM over the
''' assembly that holds CourseManagePage. It then sets the connection string and, only on the first
''' request, calls createTree. createTree clears the view and fills ds table "tree" through
''' CreateDataSet, which opens the connection just around Fill. It then builds the root and hands
''' its child collection to intiTree. intiTree picks rows whose bdwdm matches the parent id as a
''' quoted string, for example "bdwdm='1'". It adds a node with id as ID and dwmc as text, and
''' recurses with that row's id. The full subtree is attached before the root is added to the view.
''' A cycle in bdwdm would recurse without end.
''' </summary>
Public Class subjectTree
    Inherits PageBase
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents ds As System.Data.DataSet
    Protected WithEvents SubjectTreeView As Microsoft.Web.UI.WebControls.TreeView
    Protected LocRM As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.ds = New System.Data.DataSet()
        CType(Me.ds, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ds
        '
        Me.ds.DataSetName = "NewDataSet"
        Me.ds.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.ds, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New Resources.ResourceManager("strings", GetType(CourseManagePage).Assembly)
        SqlConnection1.ConnectionString = Application("cntstr")
        If Not IsPostBack Then
            createTree()
        End If
    End Sub
    Private Sub CreateDataSet()
        Dim SqlCommand1 As New System.Data.SqlClient.SqlCommand
        Dim SqlDataAdapter1 As New System.Data.SqlClient.SqlDataAdapter
        SqlCommand1.CommandType = CommandType.StoredProcedure
        SqlCommand1.CommandText = "dbo.treekc"
        SqlCommand1.Connection = SqlConnection1


        SqlDataAdapter1.SelectCommand = SqlCommand1
        SqlConnection1.Open()
        SqlDataAdapter1.Fill(Me.ds, "tree")
        SqlConnection1.Close()
    End Sub

    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Integer, ByVal glid As Long)
        Dim childDv As New DataView
        Dim node As Microsoft.Web.UI.WebControls.TreeNode
        childDv.Table = ds.Tables("tree")
        childDv.RowFilter = "bdwdm='" & parentId & "'"
        Dim nodeid As Long
        For Each childRowView As DataRowView In childDv
            node = New Microsoft.Web.UI.WebControls.TreeNode
            nodeid = childRowView("id")
            node.ID = nodeid
            node.Text = childRowView("dwmc")

            Nds.Add(node)
            intiTree(Nds.Item(Nds.Count - 1).Nodes, nodeid, glid)
        Next
    End Sub

    Private Sub createTree()
        SubjectTreeView.Nodes.Clear()

        CreateDataSet()
        '设置默认节点
        Dim RootNode As New Microsoft.Web.UI.WebControls.TreeNode
        RootNode.ID = 1
        RootNode.Text = LocRM.GetString("kmxx")
        intiTree(RootNode.Nodes, 1, 1L)
        SubjectTreeView.Nodes.Add(RootNode)

    End Sub

End Class
