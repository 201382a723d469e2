''' <summary>
''' Signs a user in from the form. On success it stores the user data in Customer and the admin unit
''' in AdmUnit, then issues the forms ticket and redirects. The Click handler reads _localResources,
''' so it relies on Page_Load having run first, which it does because Load fires before postback
''' events.
''' </summary>
Public Class logon
    Inherits PageBase
    Protected _localResources As System.Resources.ResourceManager

    Dim logonUserData As Common.Data.UserData

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents reset As System.Web.UI.WebControls.Button
    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected WithEvents ResetInput As System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents UserNameInput As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents PasswordInput As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents MismatchLabel As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary

    ''' <summary>
    ''' A specific culture is built for CurrentCulture because formatting cannot use a neutral
    ''' culture. CurrentUICulture picks which localized "strings" resources GetString returns.
    ''' Button captions are set only on the first request, and view state keeps them on postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = _
System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        _localResources = New System.Resources.ResourceManager("strings", _
            System.Reflection.Assembly.GetAssembly(GetType(logon)))
        If Not IsPostBack Then
            SubmitButton.Text = _localResources.GetString("set")
            ResetInput.Value = _localResources.GetString("reset")
        End If
    End Sub
    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        ' Application("checkcount") is shared by all sessions and rises only on a successful
        ' sign-in. It starts empty, and Nothing > 9 is False. Once ten sign-ins have happened
        ' anywhere, every later submission takes this branch instead of checking credentials.
        If Application("checkcount") > 9 Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Abandon()
            Response.Cookies.Clear()
            ' The localized message travels to error.aspx in a cookie. Passing True to Redirect
            ' ends the response, so nothing after it runs.
            Response.Cookies("error").Value = _localResources.GetString("unreg")
            Response.Redirect("../error.aspx", True)
        Else
            ' When validation fails, nothing is looked up, and the ValidationSummary shows the
            ' messages.
            If Not (Me.Page.IsValid) Then
                Exit Sub
            End If
            Dim uid As String = UserNameInput.Value
            Dim pwd As String
            pwd = PasswordInput.Value
            Dim usersSystem As New BusinessFacade.UsersSystem()
            Dim aUserData As Common.Data.UserData
            aUserData = usersSystem.GetUserByUid(uid, pwd)
            usersSystem = Nothing
            ' A Nothing result from GetUserByUid means the uid and password did not match, and
            ' only then is MismatchLabel shown.
            If Not (aUserData Is Nothing) Then
                Dim users As New DataAccess.Users
                Dim unit As Common.Data.AdmUnit = users.IfUnitAdmByUid(uid)
                users = Nothing
                AdmUnit = unit
                ' Customer holds a dataset whose "Users" table is read by kslist for the ksgl
                ' flag. It must be set before the redirect below.
                Customer = aUserData
                Application("checkcount") += 1
                ' Every ticket gets the same name "*" and is not persistent, so the user's
                ' identity is carried by Customer rather than by the ticket name.
                System.Web.Security.FormsAuthentication.RedirectFromLoginPage("*", False)
            Else
                MismatchLabel.Visible = True
            End If
        End If
    End Sub

End Class

''' <summary>
''' Lists the rows returned by the stored procedure dbo.[allksh] for the numeric id in the query
''' string.
''' </summary>
Public Class UserListPage
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

    Protected WithEvents DataGriduser As System.Web.UI.WebControls.DataGrid

    Protected WithEvents AllKshCommand As System.Data.SqlClient.SqlCommand

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.AllKshCommand = New System.Data.SqlClient.SqlCommand
        Me.AllKshCommand.CommandText = "dbo.[allksh]"
        Me.AllKshCommand.CommandType = System.Data.CommandType.StoredProcedure
        Me.AllKshCommand.Connection = Me.SqlConnection1
        Me.AllKshCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.AllKshCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@dwid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = _
System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", _
            System.Reflection.Assembly.GetAssembly(GetType(UserListPage)))
        Me.SqlConnection1.ConnectionString = Application("cntstr")
        ' A missing id gives CLng(Nothing) = 0, which ends the response below. A non-numeric id
        ' makes CLng throw.
        Dim dwid As Long = CLng(Request.QueryString("id"))
        If Not IsPostBack Then
            If dwid = 0 Then
                ' Response.End stops the request, so an id of 0 or no id renders nothing.
                Response.End()
                Exit Sub
            End If
            AllKshCommand.Parameters("@dwid").Value = dwid
            Me.SqlConnection1.Open()
            Dim mydata As System.Data.SqlClient.SqlDataReader
            mydata = Me.AllKshCommand.ExecuteReader

            ' The data reader is forward-only and streams from the open connection, so DataBind
            ' must finish before the connection is closed.
            Me.DataGriduser.DataSource = mydata
            Me.DataGriduser.DataBind()
            Me.SqlConnection1.Close()
            mydata.Close()
        End If
    End Sub

End Class


''' <summary>
''' Shows the unit hierarchy from dbo.treedw as a tree, only to users whose ksgl flag is set. Each
''' node links to a client-side display(examid, id) call.
''' </summary>
Public Class kslist
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.TreeDataSet = New System.Data.DataSet
        CType(Me.TreeDataSet, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TreeDataSet
        '
        Me.TreeDataSet.DataSetName = "NewDataSet"
        Me.TreeDataSet.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.TreeDataSet, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents TreeDataSet As System.Data.DataSet
    Protected WithEvents Treedw As Microsoft.Web.UI.WebControls.TreeView

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = _
System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", _
            System.Reflection.Assembly.GetAssembly(GetType(UnitManagePage)))
        Me.SqlConnection1.ConnectionString = Application("cntstr")
        Dim ksgl As Boolean
        Try
            ' When Customer is missing, the NullReferenceException sends the user to the logon
            ' page.
            ksgl = Customer.Tables("Users").Rows(0).Item("ksgl")

        Catch ex As NullReferenceException
            '连接失败转到登陆页面
            Response.Redirect("logon.aspx")
        End Try
        If ksgl = True Then
            If Not (IsPostBack) Then
                Dim examid As String = Request.QueryString("id")
                ' In VB a Nothing string equals "", so a missing id also exits here and leaves the
                ' tree empty.
                If examid = "" Then

                    Exit Sub
                End If
                Me.CreateDataSet()
                ' Top-level nodes are the rows whose bdwdm is 1.
                Me.intiTree(Treedw.Nodes, 1, examid)

            End If

        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Fill opens and closes the connection itself, loading every row into the table "tree" once.
    ''' intiTree then only filters that table in memory.
    ''' </summary>
    Private Sub CreateDataSet()
        Dim SelectCmd As New SqlClient.SqlCommand
        Dim DA As New SqlClient.SqlDataAdapter

        '用ADO.net取代ADO
        SelectCmd.CommandType = CommandType.StoredProcedure
        SelectCmd.CommandText = "dbo.treedw"
        SelectCmd.Connection = Me.SqlConnection1

        '将命令赋予数据集配置
        Da.SelectCommand = SelectCmd

        '填充DS

        Da.Fill(Me.TreeDataSet, "tree")

    End Sub

    ''' <summary>
    ''' Builds one level of the tree, then recurses for each child. For example, rows (id 2, bdwdm
    ''' 1) and (id 5, bdwdm 2) give node 2 at the top with node 5 under it. The data must not loop
    ''' back to an ancestor, since the recursion has no depth limit.
    ''' </summary>
    Private Sub intiTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentId As Integer, ByVal examid As String)

        Dim Foreach As DataRowView
        Dim dv As New DataView '视图只用于提取数据
        dv.Table = Me.TreeDataSet.Tables("tree")
        dv.RowFilter = "bdwdm=" & "'" & parentId.ToString() & "'"
        For Each Foreach In dv

            Dim Node As New Microsoft.Web.UI.WebControls.TreeNode
            Dim id As Long = Foreach("id")
            Node.ID = id.ToString()
            Node.Text = Foreach("dwmc")
            Dim bdwdm As Long = Foreach("bdwdm")
            With Node
                ' examid is escaped before it goes inside the single quotes. id is a number and
                ' needs no escaping.
                .NavigateUrl = "javascript:display('" & JsStringContent(examid) & "'," + id.ToString() + ")"
            End With
            Nds.Add(Node)
            ' Nds(Nds.Count - 1) is the node just added, so its children are filled in before the
            ' next sibling is processed.
            Me.intiTree(Nds(Nds.Count - 1).Nodes, id, examid)

        Next

    End Sub

    Private Function JsStringContent(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim ch As Char
        For Each ch In value
            If (ch >= "a"c AndAlso ch <= "z"c) OrElse (ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "0"c AndAlso ch <= "9"c) Then
                sb.Append(ch)
            Else
                sb.Append("\u").Append(Convert.ToInt32(ch).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function


End Class
