' Unit management for a unit administrator (menu entry secure/dwgl.aspx): the unit tree from the top
' unit, where a unit is added under the chosen one, renamed, given an administrator or deleted when it
' holds no unit and no user, beside the users of the chosen unit (UserManagePage.aspx on the right).
Public Class UnitManagePage
	Inherits PageBase

	Protected WithEvents SqlConnection1 As New System.Data.SqlClient.SqlConnection
	Protected WithEvents UnitTree As Microsoft.Web.UI.WebControls.TreeView
	Protected WithEvents AddButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents RenameButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents AdminButton As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btndel As System.Web.UI.HtmlControls.HtmlInputButton
	Protected Resources As System.Resources.ResourceManager

	Private Sub createTree()
		Dim sda As New SqlClient.SqlDataAdapter("dbo.treedw", SqlConnection1)
		sda.SelectCommand.CommandType = CommandType.StoredProcedure
		Dim units As New DataSet
		sda.Fill(units, "tree")
		UnitTree.Nodes.Clear()
		intiTree(UnitTree.Nodes, units.Tables("tree"), 0)
	End Sub

	Private Sub intiTree(ByVal Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal tree As DataTable, ByVal parentId As Long)
		Dim dv As New DataView(tree)
		dv.RowFilter = "bdwdm='" & parentId & "'"
		Dim drv As DataRowView
		For Each drv In dv
			Dim nd As New Microsoft.Web.UI.WebControls.TreeNode
			nd.ID = drv("id")
			nd.Text = drv("dwmc")
			If drv("adm").ToString <> "" Then nd.Text = nd.Text + " adm:" + drv("adm").ToString
			nd.NavigateUrl = "javascript:choose(" & nd.ID & ")"
			Nds.Add(nd)
			intiTree(nd.Nodes, tree, drv("id"))
		Next
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
		System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
		Resources = New System.Resources.ResourceManager("strings", GetType(UnitManagePage).Assembly)
		SqlConnection1.ConnectionString = Application("cntstr")
		Dim b As Boolean
		Try
			b = AdmUnit.Tables("AdmTable").Rows.Count > 0
		Catch ex As NullReferenceException
			Response.Redirect("logon.aspx")
		End Try
		If Not b Then Response.Redirect("../Default.aspx")
		If Not IsPostBack Then createTree()
		AddButton.Value = Resources.GetString("tj")
	End Sub

	' Runs the procedure with the chosen unit and the text of the box (when textParameter is given);
	' when the database refuses, the error page shows the refusal message.
	Private Sub RunOnChosenUnit(ByVal procedure As String, ByVal idParameter As String, ByVal textParameter As String, ByVal refusal As String)
		Dim bdw As String = Request.Form("TBcr")
		Dim dwid As String = UnitTree.GetNodeFromIndex(UnitTree.SelectedNodeIndex).ID
		If dwid = Nothing Or (textParameter <> "" And bdw = Nothing) Then Exit Sub
		Dim cmd As New SqlClient.SqlCommand(procedure, SqlConnection1)
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(idParameter, SqlDbType.BigInt).Value = dwid
		If textParameter <> "" Then cmd.Parameters.Add(textParameter, SqlDbType.NVarChar, 255).Value = bdw
		SqlConnection1.Open()
		Try
			cmd.ExecuteNonQuery()
		Catch ex As SqlClient.SqlException
			SqlConnection1.Close()
			Response.Cookies("error").Value = Resources.GetString(refusal)
			Response.Redirect("../error.aspx")
		End Try
		SqlConnection1.Close()
		createTree()
	End Sub

	Private Sub btcr_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.ServerClick
		RunOnChosenUnit("dbo.NewInsertdw", "@bdwdm", "@dwmc", "")
	End Sub

	Private Sub btnu_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenameButton.ServerClick
		RunOnChosenUnit("dbo.rendw", "@id", "@dwmc", "")
	End Sub

	' The signed-in user's own units follow at once, as the sign-in reads them.
	Private Sub btnadm_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdminButton.ServerClick
		RunOnChosenUnit("dbo.updwadm", "@id", "@adm", "userNotFound")
		AdmUnit = New bravania.DataAccess.Users().IfUnitAdmByUid(Customer.Tables("Users").Rows(0)("id").ToString())
	End Sub

	Private Sub btndel_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btndel.ServerClick
		RunOnChosenUnit("dbo.deldw", "@id", "", "bnsc")
	End Sub
End Class
