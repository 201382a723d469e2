' Shows a tree of nodes loaded by the kctree stored procedure, and links every leaf node into a
' frame named right. On the first load the whole result is read once into the TreeData dataset.
' The tree is then built recursively from that in-memory table by filtering on PARENTID, starting
' at parent id 1. Postbacks skip both steps.
Imports System.Resources
Imports bravania.DataAccess
Imports bravania.Web.vb

Public Class CourseTreePage
    Inherits PageBase

    Protected Localizer As System.Resources.ResourceManager

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents TreeData As System.Data.DataSet
    Protected WithEvents kcTree As Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm


#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.TreeData = New System.Data.DataSet()
        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TreeData.DataSetName = "NewDataSet"
        Me.TreeData.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The connection string is set before CreateDataSet, which depends on it; the culture lines
    ''' match the other pages.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The culture comes from the first language the browser sends.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        Localizer = New System.Resources.ResourceManager("strings", GetType(CourseTreePage).Assembly)
        SqlConnection1.ConnectionString = Application("cntstr")
        If Not Page.IsPostBack Then
            Me.CreateDataSet()
            ' Top-level nodes are the rows whose PARENTID is 1.
            intiTree(kcTree.Nodes, 1)
        End If
    End Sub

    ''' <summary>
    ''' Runs kctree once into the "tree" table of TreeData. The data adapter opens the closed
    ''' connection for the fill and closes it again, so no explicit Open or Close is needed.
    ''' </summary>
    Private Sub CreateDataSet()
        Dim cmTreeSelect As New System.Data.SqlClient.SqlCommand
        cmTreeSelect.CommandText = "dbo.[kctree]"
        cmTreeSelect.CommandType = CommandType.StoredProcedure
        cmTreeSelect.Connection = Me.SqlConnection1
        cmTreeSelect.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))

        Dim damod As New System.Data.SqlClient.SqlDataAdapter
        damod.SelectCommand = cmTreeSelect
        damod.SelectCommand.Connection = Me.SqlConnection1
        damod.Fill(TreeData, "tree")
    End Sub

    ''' <summary>
    ''' Adds one node per row whose PARENTID equals parentId, then recurses into each new node with
    ''' that node's id. Recursion stops at rows that no other row names as parent. The rows must
    ''' therefore form a tree: a row that is its own ancestor would recurse without end.
    ''' </summary>
    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Long)
        Dim rowtmp As DataRowView
        Dim NodeTree As Microsoft.Web.UI.WebControls.TreeNode
        Dim dvTmp As New DataView
        dvTmp.Table = TreeData.Tables("tree")
        ' The id is compared as a quoted string literal in the DataView filter. For parentId 1 the
        ' filter is PARENTID='1'.
        dvTmp.RowFilter = "PARENTID='" + parentId.ToString() + "'"

        For Each rowtmp In dvTmp
            NodeTree = New Microsoft.Web.UI.WebControls.TreeNode

            Dim id As Long = CLng(rowtmp("NODEID"))
            NodeTree.ID = id.ToString
            NodeTree.Text = rowtmp("NODENAME")

            Dim dvc As New DataView
            dvc.Table = TreeData.Tables("tree")
            ' A second view over the same table counts this node's children. It only decides
            ' whether the node is a leaf; the recursion below builds its own view.
            dvc.RowFilter = "PARENTID='" + id.ToString() + "'"
            Dim et As Byte = dvc.Count

            ' Only leaves get a link. For a childless row with NODEID 5 the node navigates to
            ' secure/mt.aspx?id=5, targeting the frame named right. Nodes with children stay
            ' unlinked and just expand.
            If dvc.Count = 0 Then
                NodeTree.NavigateUrl = "secure/mt.aspx?id=" + CStr(id)
                NodeTree.Target = "right"
            End If
            Nds.Add(NodeTree)
            ' Children are added under the node just appended, found as the last item of Nds.
            intiTree(Nds(Nds.Count - 1).Nodes, id)
        Next
    End Sub

End Class
