' Lists the rows returned by the lcks stored procedure in a paged grid, and sends the user to
' ckcj.aspx with the key of a selected row. One command is bound to one connection, whose string
' is read from application state on every request. The grid is bound straight from a data reader
' on first load and again on each page change. The connection is opened just before each bind and
' closed right after it.
Imports System.Resources
Imports bravania.DataAccess
Imports bravania.Web.vb

Public Class ExamListPage2
    Inherits PageBase

    ''' <summary>
    ''' Built on every load but not read by any code in this class.
    ''' </summary>
    Protected Localizer As System.Resources.ResourceManager

    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand


#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand()
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[lcks]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlContenet
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The thread culture and UI culture come from PageBase.UserLanguage(). They must be set before
    ''' the resource manager or any formatting is used in this request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        Localizer = New System.Resources.ResourceManager("strings", GetType(ExamListPage2).Assembly)
        ' This is assigned before the IsPostBack check, so the paging and command handlers also
        ' find a connection string when they run on postback.
        SqlContenet.ConnectionString = Application("cntstr")
        ' Postbacks skip this bind; the grid then keeps its rendered rows until a page-change
        ' event rebinds it.
        If Not IsPostBack Then
            SqlContenet.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = SqlCommand1.ExecuteReader()
            DataGrid2.DataSource = dr
            DataGrid2.DataBind()
            SqlContenet.Close()
        End If
    End Sub

    ''' <summary>
    ''' The command runs again in full for each page change, and the grid shows only the rows of the
    ''' page it is given. The guard checks the current index, not e.NewPageIndex. The new index is
    ''' applied before DataBind so the bind renders the requested page.
    ''' </summary>
    Private Sub DataGrid2_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid2.PageIndexChanged
        If DataGrid2.CurrentPageIndex >= 0 And DataGrid2.CurrentPageIndex < DataGrid2.PageCount Then
            SqlContenet.Open()
            Dim dr As System.Data.SqlClient.SqlDataReader = SqlCommand1.ExecuteReader
            DataGrid2.DataSource = dr
            DataGrid2.CurrentPageIndex = e.NewPageIndex
            DataGrid2.DataBind()
            SqlContenet.Close()
        End If
    End Sub

    Private Sub DataGrid2_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid2.ItemCommand
        Dim cmdname As String
        cmdname = e.CommandName
        If cmdname = "Select" Then
            ' The id comes from the grid's DataKeys at the clicked row's index, not from the
            ' visible cells. It is URL-encoded so any character in the key survives the query
            ' string.
            Dim id As String = DataGrid2.DataKeys(e.Item.ItemIndex).ToString()
            Dim url As New System.Text.StringBuilder(UrlBase)
            With url
                .Append("/ckcj.aspx?id=")
                .Append(Server.UrlEncode(id))
            End With
            ' Passing True ends the response here, so nothing after the redirect runs for this
            ' request.
            Response.Redirect(url.ToString, True)
        End If
    End Sub

End Class
