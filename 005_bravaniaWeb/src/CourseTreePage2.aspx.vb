''' <summary>
''' Builds a TreeView from the rows returned by the stored procedure dbo.[kctree]. Page_Load sets
''' the cultures and takes the connection string from application state. Only on the first request
''' it fills TreeData's "tree" table through CreateDataSet; the adapter opens and closes the
''' connection itself. It then calls intiTree with parent id 1. intiTree filters rows whose PARENTID
''' matches the parent as a quoted string (parent 1 gives "PARENTID='1'"). It adds one node per row,
''' with NODEID as its ID and NODENAME as its text, and recurses into that node's child collection.
''' A node with no child rows gets the link javascript:display('id'), and inner nodes get no link.
''' The rows must form a tree below id 1, because a cycle in PARENTID would make the recursion never
''' end.
''' </summary>
Public Class CourseTreePage2
    Inherits PageBase
    Protected WithEvents TreeData As System.Data.DataSet
    Protected WithEvents kcTree As Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected LocRM As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.TreeData = New System.Data.DataSet()
        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TreeData
        '
        Me.TreeData.DataSetName = "NewDataSet"
        Me.TreeData.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.TreeData, System.ComponentModel.ISupportInitialize).EndInit()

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
        LocRM = New Resources.ResourceManager("strings", GetType(CourseTreePage2).Assembly)
        SqlConnection1.ConnectionString = Application("cntstr")
        If Not Me.Page.IsPostBack Then
            CreateDataSet()
            intiTree(kcTree.Nodes, 1)
        End If
    End Sub

    Private Sub CreateDataSet()
        Dim SqlCommand1 As New System.Data.SqlClient.SqlCommand
        Dim SqlDataAdapter1 As New System.Data.SqlClient.SqlDataAdapter
        SqlCommand1.CommandText = "dbo.[kctree]"
        SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        SqlCommand1.Connection = SqlConnection1
        SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        SqlDataAdapter1.SelectCommand = SqlCommand1
        SqlDataAdapter1.SelectCommand.Connection = SqlConnection1
        SqlDataAdapter1.Fill(Me.TreeData, "tree")
    End Sub

    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Long)
        Dim childDv As New DataView
        childDv.Table = TreeData.Tables("tree")
        childDv.RowFilter = "PARENTID='" & parentId & "'"
        Dim nodeId As Long
        Dim node As Microsoft.Web.UI.WebControls.TreeNode
        For Each childRowView As DataRowView In childDv
            node = New Microsoft.Web.UI.WebControls.TreeNode
            nodeId = childRowView("NODEID")
            node.ID = CStr(nodeId)
            node.Text = childRowView("NODENAME")
            Dim childDv1 As New DataView
            With childDv1
                .Table = TreeData.Tables("tree")
                .RowFilter = "PARENTID='" & nodeId & "'"
                Dim TheNextIsChildNodesCount As Byte = .Count
                If .Count = 0 Then
                    node.NavigateUrl = "javascript:display('" & nodeId & "')"
                End If
            End With
            Nds.Add(node)
            intiTree(Nds.Item(Nds.Count - 1).Nodes, nodeId)
        Next
    End Sub

End Class
