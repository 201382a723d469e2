Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Public Class userlist
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ds = New System.Data.DataSet
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        CType(Me.ds, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ds
        '
        Me.ds.DataSetName = "NewDataSet"
        Me.ds.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.ds, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '由 CODEGEN 需要此调用。
        InitializeComponent()
    End Sub
    Protected LocRM As System.Resources.ResourceManager
#End Region

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

    Protected WithEvents ds As System.Data.DataSet
    Protected WithEvents Treedw As Microsoft.Web.UI.WebControls.TreeView

    ''' <summary>
    ''' Loads the unit hierarchy and rebuilds the tree on every request, including postbacks,
    ''' starting from the units whose bdwdm is 1.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New  _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New Resources.ResourceManager("strings", GetType(userlist).Assembly)
        SqlConnection1.ConnectionString = CStr(Application("cntstr"))
        '在此处放置用户代码以初始化页面
        CreateDataSet()
        intiTree(Treedw.Nodes, 1)
    End Sub
    Private Sub CreateDataSet()
        Dim cmd As New SqlCommand()
        Dim rs As New SqlDataAdapter()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "dbo.treedw"
        cmd.Connection = SqlConnection1
        rs.SelectCommand = cmd
        rs.Fill(ds, "tree")
    End Sub
    ''' <summary>
    ''' Recursive like the course tree, but it filters on the bdwdm parent column and uses id and
    ''' dwmc for the node ID and text. No node gets a link.
    ''' </summary>
    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Integer)
        Dim mydv As New DataView()
        mydv.Table = ds.Tables("tree")
        mydv.RowFilter = "bdwdm='" & CStr(parentId) & "'"
        Dim rv As DataRowView
        Dim idid, bdwdm As Long
        For Each rv In mydv
            Dim nd As New Microsoft.Web.UI.WebControls.TreeNode()

            idid = CLng(rv("id"))
            nd.ID = CStr(idid)
            nd.Text = CStr(rv("dwmc"))
            bdwdm = CLng(rv("bdwdm"))

            Nds.Add(nd)
            intiTree(Nds.Item(Nds.Count - 1).Nodes, idid)
        Next
    End Sub


End Class
