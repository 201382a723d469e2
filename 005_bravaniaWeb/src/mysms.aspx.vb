''' <summary>
''' Shows the logged-in customer's short messages in a data grid, listing either read or unread ones
''' depending on the rd query value, and can delete one first when dl is given. Page_Load sets the
''' thread cultures from the user's language and sends anonymous visitors to logon. On first load
''' only, it calls the smses data-access class: delSms first, then loadReadSms or loadNotReadSms.
''' When the unread list is shown, its rows get ifRead set to 1 and are written back through
''' setSmsRead before dgNotReadSms binds, so viewing that list marks its messages read. The ds field
''' is created in InitializeComponent and then replaced by the loaded DataSet.
''' </summary>
Public Class mysms
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ds = New System.Data.DataSet()
        CType(Me.ds, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ds
        '
        Me.ds.DataSetName = "NewDataSet"
        Me.ds.Locale = New System.Globalization.CultureInfo("zh-CN")
        CType(Me.ds, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Protected WithEvents dgNotReadSms As System.Web.UI.WebControls.DataGrid
    Protected WithEvents readed As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents notread As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ds As System.Data.DataSet

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的行！
        InitializeComponent()
    End Sub

#End Region

    Protected LocRM As System.Resources.ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = _
            System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = _
            New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(mysms).Assembly)

        '在此处放置初始化页的用户代码
        If Customer Is Nothing Then
            System.Web.Security.FormsAuthentication.SignOut()
            ' Redirect with False does not stop execution, so the Exit Sub below is what keeps the
            ' rest from running.
            Response.Redirect("logon.aspx", False)
            Exit Sub
        End If

        If IsPostBack Then
            Exit Sub
        End If
        Dim CusUsersID As String
        CusUsersID = Customer.Tables("Users").Rows(0).Item("id").ToString
        Dim dlid As Int64
        ' A missing dl becomes 0 on conversion, so no delete is attempted.
        dlid = Request.QueryString("dl")
        If dlid <> 0 Then
            Dim mysmses As New bravania.DataAccess.smses
            ' The delete runs before loading, so the removed message no longer appears in the
            ' list.
            mysmses.delSms(CusUsersID, dlid)
            mysmses = Nothing
        End If

        Dim ifReaded As String
        ifReaded = Request.QueryString("rd")
        Dim smsdal As New bravania.DataAccess.smses

        If ifReaded = "1" Then
            ds = smsdal.loadReadSms(CusUsersID)
            ' The red link marks which of the two lists is being shown.
            readed.Style("color") = "red"
        Else
            ds = smsdal.loadNotReadSms(CusUsersID)
            notread.Style("color") = "red"
            Dim iMax As Integer
            ' An empty Smses table gives -1, so the loop body never runs.
            iMax = ds.Tables("Smses").Rows.Count - 1
            For i As Integer = 0 To iMax
                ds.Tables("Smses").Rows(i).Item("ifRead") = 1
            Next
            ' The changed rows are written back here.
            smsdal.setSmsRead(ds)
        End If
        smsdal = Nothing
        ' Binding comes last, after ds holds the chosen list and any read flags are updated.
        dgNotReadSms.DataBind()

    End Sub

End Class
