Imports System.Web
Imports bravania.Common.Data
Imports bravania.Web.vb
Public Class ExamPaperListPage
    Inherits PageBase
    ''' <summary>
    ''' Typed dataset that SqlDataAdapter1 fills through its "Table" to "exam_paper" mapping
    ''' (columns biaoti, creat_time, id, fz) before each DataGrid1.DataBind call.
    ''' </summary>
    Protected WithEvents DsPaper1 As dsPaper
    ''' <summary>
    ''' One connection shared by both stored-procedure commands and handed to writefile and examrule
    ''' in Button1_Click; Page_Load sets its connection string from Application("cntstr") on every
    ''' request.
    ''' </summary>
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
    Protected WithEvents Lblyx As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents SqlDataAdapter1 As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents Requiredfieldvalidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lbkcml As System.Web.UI.WebControls.Label
    Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CheckBoxxs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TextBoxid As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxkssj As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxkksj As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Rebuilt on every request in Page_Load; Button1_Click takes all its error and success texts
    ''' from it, so it depends on Page_Load having run first.
    ''' </summary>
    Protected LocRM As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection
        Me.SqlDataAdapter1 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
        Me.DsPaper1 = New dsPaper
        CType(Me.DsPaper1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SqlDataAdapter1
        '
        Me.SqlDataAdapter1.SelectCommand = Me.SqlSelectCommand1
        Me.SqlDataAdapter1.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "exam_paper", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("biaoti", "biaoti"), New System.Data.Common.DataColumnMapping("creat_time", "creat_time"), New System.Data.Common.DataColumnMapping("id", "id"), New System.Data.Common.DataColumnMapping("fz", "fz")})})
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "dbo.[sjlist]"
        Me.SqlSelectCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlSelectCommand1.Connection = Me.SqlContenet
        Me.SqlSelectCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlSelectCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@zz", System.Data.SqlDbType.NVarChar, 20))
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = "dbo.[dwlj]"
        Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand2.Connection = Me.SqlContenet
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@bdwdm", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'DsPaper1
        '
        Me.DsPaper1.DataSetName = "dsPaper"
        Me.DsPaper1.Locale = New System.Globalization.CultureInfo("zh-CN")
        Me.DsPaper1.Namespace = "http://www.tempuri.org/dsPaper.xsd"
        CType(Me.DsPaper1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Sets the thread culture from the user's language first, so the default date written here and
    ''' the CDate parse in Button1_Click use the same format.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(ExamPaperListPage).Assembly)

        SqlContenet.ConnectionString = Application("cntstr")
        Dim ksgl As Boolean
        Try
            ' If Customer or its Users table is missing, the NullReferenceException sends the user
            ' to logon.aspx, and Response.Redirect ends the response there, so ksgl is never
            ' tested.
            ksgl = Customer.Tables("Users").Rows(0)("ksgl")
        Catch nexp As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If ksgl Then
            If IsPostBack = False Then
                ' Default start time is one day from now, and Button1_Click rejects a start time
                ' earlier than Now.
                TextBoxkksj.Text = DateAdd(DateInterval.Day, 1, Now)
                ' @zz is the current user's id, so the grid lists only what sjlist returns for
                ' that user.
                Me.SqlDataAdapter1.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString
                Me.SqlDataAdapter1.Fill(Me.DsPaper1)
                DataGrid1.DataBind()
                Me.SqlCommand2.Parameters("@bdwdm").Value = Customer.Tables("Users").Rows(0)("dwid").ToString
                Dim datagz As System.Data.SqlClient.SqlDataReader
                SqlContenet.Open()
                ' Walks up a chain of units: each dwlj call yields a name in column 0 and a parent
                ' id in column 1, and the name is prepended, so units with rows ("B", 3) then
                ' ("A", …) produce "\A\B\". The loop stops at the first call that returns no row.
                ' Each reader is closed before the command runs again, because the connection
                ' holds only one open reader at a time.
                datagz = Me.SqlCommand2.ExecuteReader()
                lbkcml.Text = "\"
                While datagz.Read()
                    lbkcml.Text = "\" & datagz.GetString(0) & lbkcml.Text
                    Me.SqlCommand2.Parameters("@bdwdm").Value = datagz.GetInt64(1)
                    datagz.Close()
                    datagz = Me.SqlCommand2.ExecuteReader()
                End While
                SqlContenet.Close()
                datagz.Close()
                datagz = Nothing
            End If
        Else
            Response.Redirect("../Default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' The dataset is not kept across postbacks, so each page change queries and fills it again
    ''' before binding with the new index.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If (DataGrid1.CurrentPageIndex >= 0 And DataGrid1.CurrentPageIndex < DataGrid1.PageCount) = True Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            '数据绑定
            Me.SqlDataAdapter1.SelectCommand.Parameters("@zz").Value = Customer.Tables("Users").Rows(0)("id").ToString
            Me.SqlDataAdapter1.Fill(Me.DsPaper1)
            DataGrid1.DataBind()
        End If
    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand
    End Sub

    ''' <summary>
    ''' Checks the selected paper and the form inputs, creates the exam with Newexam, then writes
    ''' the paper XML. Each failure stores a message in the "error" cookie and redirects to
    ''' ../error.aspx.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim cookk As New HttpCookie("error")
        Dim ksid As Long
        Try
            ' With no grid row selected, SelectedItem is Nothing and the NullReferenceException
            ' leads to the error page; Val turns non-numeric cell text into 0.
            ksid = Val(DataGrid1.SelectedItem.Cells(0).Text)
        Catch nexp As System.NullReferenceException
            cookk.Value = LocRM.GetString("xzsj")
            Response.Cookies.Add(cookk)
            Response.Redirect("../error.aspx", True)
        End Try

        Dim ssf As Boolean = CheckBoxxs.Checked
        Dim ksid2 As String = Trim(TextBoxid.Text)
        Dim kslc As Int16
        Dim uid As String
        Dim kssj As Date
        Dim bb As Int64 = Customer.Tables("Users").Rows(0)("dwid").ToString
        ' The exam code must be non-empty and must not contain "/", "\" or "."; it is passed to
        ' Newexam, exampaperxml and delexam.
        If ksid2 = "" Or InStr(ksid2, "/") <> 0 Or InStr(ksid2, "\") <> 0 Or InStr(ksid2, ".") <> 0 Then
            cookk.Value = LocRM.GetString("ksdh")
            Response.Cookies.Add(cookk)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        Try
            ' Parsed with the culture set in Page_Load; text that cannot be parsed throws
            ' InvalidCastException.
            kssj = CDate(TextBoxkksj.Text)
        Catch ex As InvalidCastException
            cookk.Value = LocRM.GetString("srrq")
            Response.Cookies.Add(cookk)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End Try
        If kssj < Now Then
            cookk.Value = LocRM.GetString("kksj")
            Response.Cookies.Add(cookk)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        ' Val reads leading digits, so "90min" gives 90, while empty or non-numeric text gives 0
        ' and is rejected.
        kslc = Val(TextBoxkssj.Text)
        If kslc = 0 Then
            cookk.Value = LocRM.GetString("kssj")
            Response.Cookies.Add(cookk)
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        Dim kh1 As String
        Dim kh2 As String
        Dim z As String
        kh1 = Request.Form("kh1")
        kh2 = Request.Form("kh2")
        z = Request.Form("dsh")
        ' Any "dsh" value other than "1" or "2", including a missing field, becomes an empty
        ' string.
        If z <> "1" And z <> "2" Then
            z = ""
        End If
        uid = Customer.Tables("Users").Rows(0)("id").ToString
        Dim FilePath As New writefile
        Dim rbb As Boolean = False
        Dim sline As String = Request.Form("local")
        ' A checked browser checkbox posts "on" and an unchecked one posts nothing, so rbb stays
        ' False unless "on" arrives.
        If sline = "on" Then rbb = True
        Dim ipaercount As Int32
        If Not writefile.Newexam(rbb, ipaercount, ksid2, uid, Customer.Tables("Users").Rows(0)("dwid").ToString, kssj, kslc, ssf, Me.SqlContenet, kh1, kh2, z) Then
            Response.Cookies("error").Value = LocRM.GetString("kscz")
            Response.Redirect("../error.aspx")
            Exit Sub
        End If

        ' If writing the XML fails, delexam is called with the same paper path, user and exam code
        ' to undo what Newexam created.
        If Not writefile.exampaperxml(CStr(Application("paper_path")), ksid, uid, ksid2, SqlContenet) Then
            Dim ers As New examrule
            ers.delexam(Application("paper_path").ToString, Me.SqlContenet, uid, ksid2, Server.MapPath("."))
            Response.Cookies("error").Value = LocRM.GetString("ioerror")
            Response.Redirect("../error.aspx")
            Exit Sub
        End If
        Lblyx.Text = ipaercount
        Response.Write("<script language='javascript'>alert('" & LocRM.GetString("czcg") & "')</script>")
    End Sub

End Class
