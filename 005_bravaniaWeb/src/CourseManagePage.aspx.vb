Partial Public Class CourseManagePage
	Inherits PageBase


#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
		Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
		Me.CourseData = New System.Data.DataSet
		CType(Me.CourseData, System.ComponentModel.ISupportInitialize).BeginInit()
		'
		'SqlCommand1
		'
		Me.SqlCommand1.CommandText = "dbo.[NewInsertkcxx]"
		Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
		Me.SqlCommand1.Connection = Me.SqlConnection1
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwmc", System.Data.SqlDbType.NVarChar, 255))
		Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@bdwdm", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
		'
		'CourseData
		'
		Me.CourseData.DataSetName = "NewDataSet"
		Me.CourseData.Locale = New System.Globalization.CultureInfo("zh-CN")
		CType(Me.CourseData, System.ComponentModel.ISupportInitialize).EndInit()

	End Sub

	'注意: 以下占位符声明是 Web 窗体设计器所必需的。
	'不要删除或移动它。
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求该方法调用
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Shows a tree of records loaded by the stored procedure dbo.treekc and lets users whose kcgl
	''' flag starts with "T" add a child, delete, rename or set the adm value of the selected node.
	''' Page_Load sets culture and resources, checks the flag, and builds the tree only on the first
	''' request. Each button handler reads the selected node's ID and the TBcr form field and runs a
	''' stored procedure through the shared SqlCommand1, then calls createTree to reload the data
	''' and redraw. InitializeComponent runs on every Init, so each request starts with SqlCommand1
	''' set up for dbo.[NewInsertkcxx]; the other handlers replace its text and parameters for their
	''' own request only.
	''' </summary>
	Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
	Protected WithEvents btndel As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents AddButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents CourseData As System.Data.DataSet
	Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
	Protected WithEvents AdminButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents RenameButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents CourseTree As Microsoft.Web.UI.WebControls.TreeView
	Protected Resources As System.Resources.ResourceManager

	''' <summary>
	''' Fills the "tree" table of CourseData with every row from dbo.treekc. A fresh DataSet is
	''' created each request and createTree runs at most once per request, so the table is filled
	''' only once.
	''' </summary>
	Private Sub CreateDataSet()
		Dim selectCMD As New SqlClient.SqlCommand
		Dim sda As New SqlClient.SqlDataAdapter
		selectCMD.CommandType = CommandType.StoredProcedure
		selectCMD.CommandText = "dbo.treekc"
		selectCMD.Connection = SqlConnection1
		sda.SelectCommand = selectCMD
		SqlConnection1.Open()
		sda.Fill(CourseData, "tree")
		SqlConnection1.Close()
	End Sub
	''' <summary>
	''' Adds one tree level under the node that owns Nds, then recurses into each new child. A
	''' node's children are the rows whose bdwdm equals that node's id. The glid argument is passed
	''' along unchanged.
	''' </summary>
	Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Integer, ByVal glid As Long)
		Dim drv As DataRowView ' the datarowview which contains the data for each level
		Dim dv As New DataView ' a dataview to filter the data in the dataset
		dv.Table = CourseData.Tables("tree")
		' The filter compares bdwdm with the id as a quoted literal, e.g. parentId 5 gives
		' "bdwdm='5'".
		dv.RowFilter = "bdwdm='" & parentId & "'"
		Dim cid As Long ' the id of the child node
		Dim nd As Microsoft.Web.UI.WebControls.TreeNode ' a node of the TreeView control
		Dim str As String
		' Nodes with no child rows get dplay(1) as their link and nodes with children get
		' dplay(0), so the client script can tell leaves apart from branches.
		If dv.Count = 0 Then
			Nds.Parent.NavigateUrl = "javascript:dplay(1)"
		Else
			Nds.Parent.NavigateUrl = "javascript:dplay(0)"
		End If
		For Each drv In dv ' for each record ( in each rowview ) in the filtered table. . .
			nd = New Microsoft.Web.UI.WebControls.TreeNode ' create a new node
			cid = drv("id") ' assign the id of the node to the id of the next record in the filtered source table
			nd.ID = cid ' assign the node ID of the nextchild to the id of the record. . .
			nd.Text = drv("dwmc") ' assign the text of the node to the Name field of the record
			' A non-empty adm value is appended to the label, e.g. dwmc "Math" with adm "u1" shows
			' as "Math adm:u1".
			str = drv("adm").ToString
			If str <> "" Then
				nd.Text = nd.Text + " adm:" + str
			End If
			Nds.Add(nd) ' add the new node
			' The node just added is the last item in Nds, and its Nodes collection becomes the
			' next level, with its id as the new parent.
			intiTree(Nds(Nds.Count - 1).Nodes(), cid, glid) ' and recurse through this function to give each class type a Subject
		Next
	End Sub
	''' <summary>
	''' Rebuilds the whole tree from the database under a root node with ID 1. Rows whose bdwdm is 1
	''' therefore form the top level.
	''' </summary>
	Private Sub createTree()
		CourseTree.Nodes.Clear()
		CreateDataSet()
		Dim nd As New Microsoft.Web.UI.WebControls.TreeNode
		nd.ID = 1
		nd.Text = Resources.GetString("kmxx")
		intiTree(nd.Nodes, 1, 1)
		CourseTree.Nodes.Add(nd)
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Culture comes from PageBase.UserLanguage, so resource strings such as "kmxx" and "tj"
		' load in the user's language.
		System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
		System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
		Resources = New System.Resources.ResourceManager("strings", GetType(CourseManagePage).Assembly)
		SqlConnection1.ConnectionString = Application("cntstr")
		Dim b As Boolean
		Try
			' Access needs the first character of the kcgl column of the first Users row to be
			' "T". When Customer has no data, the NullReferenceException sends the user to
			' logon.aspx, and Redirect ends the response there.
			b = (Customer.Tables("Users").Rows(0).Item("kcgl").ToString().Chars(0) = "T")
		Catch ex As NullReferenceException
			Response.Redirect("logon.aspx")
		End Try
		If b Then
			' On postbacks the tree is rebuilt only by the button handlers after they change data.
			If Not IsPostBack Then
				createTree()
			End If
			AddButton.Value = Resources.GetString("tj")
		Else
			Response.Redirect("../Default.aspx")
		End If
	End Sub

	''' <summary>
	''' Adds a record named by the TBcr field under the selected node, using the parameters set in
	''' InitializeComponent.
	''' </summary>
	Private Sub btcr_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.ServerClick
		Dim bdw As String = Request.Form("TBcr")
		Dim dwid As String = CourseTree.SelectedNodeIndex
		dwid = CourseTree.GetNodeFromIndex(dwid).ID
		' In VB a String equals Nothing when it is empty, so an empty text box or node ID also
		' exits without running the procedure.
		If bdw = Nothing Or dwid = Nothing Then Exit Sub
		SqlCommand1.Parameters("@dwmc").Value = bdw
		SqlCommand1.Parameters("@bdwdm").Value = dwid
		SqlConnection1.Open()
		Try
			SqlCommand1.ExecuteNonQuery()
		Catch ex As System.Data.DBConcurrencyException
			Dim errstr As String = ex.Message + vbCrLf
			errstr &= ex.Row(0)
			Dim cook As New System.Web.HttpCookie("error")
			cook.Value = errstr
			Response.Cookies.Add(cook)
			Response.Redirect("../error.aspx")
			SqlConnection1.Close()
		End Try
		SqlConnection1.Close()
		createTree()
	End Sub

	''' <summary>
	''' Deletes the selected node's record through dbo.delkc, passing the current user's id along
	''' with the record id.
	''' </summary>
	Private Sub btndel_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btndel.ServerClick
		Dim nodeIndex As String = CourseTree.SelectedNodeIndex
		Dim kcid As String = CourseTree.GetNodeFromIndex(nodeIndex).ID
		SqlCommand1.CommandText = "dbo.delkc"
		' Clearing drops the insert parameters set in InitializeComponent before the delete
		' parameters are added.
		SqlCommand1.Parameters.Clear()
		SqlCommand1.Parameters.Add("@user", SqlDbType.NVarChar, 20)
		SqlCommand1.Parameters("@user").Direction = ParameterDirection.Input
		SqlCommand1.Parameters.Add("@kcid", SqlDbType.BigInt)
		SqlCommand1.Parameters("@kcid").Direction = ParameterDirection.Input
		SqlCommand1.CommandType = CommandType.StoredProcedure
		SqlCommand1.Parameters("@user").Value = Customer.Tables("Users").Rows(0).Item("id").ToString()
		SqlCommand1.Parameters("@kcid").Value = kcid
		If SqlConnection1.State = ConnectionState.Closed Then SqlConnection1.Open()
		Try
			SqlCommand1.ExecuteNonQuery()
		Catch sqlex As SqlClient.SqlException
			SqlConnection1.Close()
			Dim cook As New System.Web.HttpCookie("error")
			cook.Value = Resources.GetString("bnsc")
			Response.Cookies.Add(cook)
			Response.Redirect("../error.aspx")
			Exit Sub
		End Try
		SqlConnection1.Close()
		createTree()
	End Sub

	''' <summary>
	''' Renames the selected node's record to the TBcr text through dbo.renkcxx.
	''' </summary>
	Private Sub btnu_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenameButton.ServerClick
		Dim nodeIndex As String = CourseTree.SelectedNodeIndex
		Dim kcid As String = CourseTree.GetNodeFromIndex(nodeIndex).ID
		Dim bdw As String = Request.Form("TBcr")
		If kcid = Nothing Or bdw = Nothing Then Exit Sub
		SqlCommand1.CommandText = "dbo.renkcxx"
		SqlCommand1.Parameters.Clear()
		SqlCommand1.Parameters.Add("@dwmc", SqlDbType.NVarChar, 255)
		SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
		SqlCommand1.Parameters("@dwmc").Value = bdw
		SqlCommand1.Parameters("@id").Value = kcid
		SqlConnection1.Open()
		SqlCommand1.ExecuteNonQuery()
		SqlConnection1.Close()
		createTree()
	End Sub

	''' <summary>
	''' Sets the selected node's adm value to the TBcr text through dbo.upkcadm.
	''' </summary>
	Private Sub btnadm_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdminButton.ServerClick
		Dim nodeIndex As String = CourseTree.SelectedNodeIndex
		Dim kcid As String = CourseTree.GetNodeFromIndex(nodeIndex).ID
		Dim bdw As String = Request.Form("TBcr")
		If kcid = Nothing Or bdw = Nothing Then Exit Sub
		SqlCommand1.CommandText = "dbo.upkcadm"
		SqlCommand1.Parameters.Clear()
		SqlCommand1.Parameters.Add("@adm", SqlDbType.NVarChar, 20)
		SqlCommand1.Parameters.Add("@id", SqlDbType.BigInt)
		SqlCommand1.Parameters("@adm").Value = bdw
		SqlCommand1.Parameters("@id").Value = kcid
		SqlConnection1.Open()
		Try
			SqlCommand1.ExecuteNonQuery()
		Catch ex As SqlClient.SqlException
			Response.Write(Resources.GetString("userNotFound"))
			Response.End()
			SqlConnection1.Close()
		End Try
		SqlConnection1.Close()
		createTree()
	End Sub
End Class
