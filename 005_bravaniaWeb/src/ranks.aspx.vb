' Lets a user whose ksgl flag is set create an exam from random-paper XML posted in the ranxml
' field. On first load, Page_Load fills in a default start time and builds the unit path label by
' walking upward through the dwlj stored procedure. btnsave_ServerClick checks the exam code,
' start time and duration, and registers the exam through writefile.Newexam. It then saves the XML
' as code.ran in a folder named paper_path plus "." plus the code. If that file step fails,
' examrule.delexam is called for the same code before the error is reported.
Imports bravania.Common
Imports System.Xml
Imports System.Text
Imports System.IO
Imports bravania.SystemFramework.PresentationFramework

Imports System.Data.SqlClient

Public Class ranks
Inherits PageBase

    Protected WithEvents TextBoxkssj As System.Web.UI.WebControls.TextBox
    Protected WithEvents Requiredfieldvalidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Lblyx As System.Web.UI.WebControls.Label
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = "dbo.[dwlj]"
        Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand2.Connection = Me.SqlContenet
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@bdwdm", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    Protected LocalStrings As System.Resources.ResourceManager
    Protected WithEvents btnsave As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents StartTimeBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
    Protected WithEvents CheckBoxxs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents PathLabel As System.Web.UI.WebControls.Label
    Protected WithEvents SqlCommand2 As SqlClient.SqlCommand

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalStrings = New System.Resources.ResourceManager("strings", GetType(ranks).Assembly)
        SqlContenet.ConnectionString = Application("cntstr")

        Dim canManage As Boolean
        Try
            ' ksgl is read as a Boolean. A missing Customer throws here and redirects to logon.
            canManage = Customer.Tables("Users").Rows(0).Item("ksgl")
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If canManage Then

            If Not IsPostBack Then
                ' The default start is one day ahead, because a start time earlier than now is
                ' refused on save.
                StartTimeBox.Text = DateAdd(DateInterval.Day, 1, Now)
                SqlCommand2.Parameters("@bdwdm").Value = Customer.Tables("Users").Rows(0).Item("dwid").ToString
                SqlContenet.Open()

                ' Each row gives a unit name in column 0 and the next unit id in column 1. The
                ' reader is closed before the command runs again on the same connection, and the
                ' loop ends at the first empty result. For example, rows "Dept" then "School" turn
                ' "\" into "\Dept\" and then "\School\Dept\".
                Dim temp As SqlClient.SqlDataReader = SqlCommand2.ExecuteReader
                PathLabel.Text = "\"
                While temp.Read
                    PathLabel.Text = "\" & (temp.GetString(0) & PathLabel.Text)
                    SqlCommand2.Parameters("@bdwdm").Value = temp.GetInt64(1)
                    temp.Close()

                    temp = SqlCommand2.ExecuteReader
                End While
                SqlContenet.Close()
                temp.Close()
                temp = Nothing
            End If

        Else
            Response.Redirect("../Default.aspx")
        End If

    End Sub

    Private Sub btnsave_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsave.ServerClick
        Dim dblKsdh As String = Request.Form("examid")
        Dim strthemes As String = Request.Form("ranxml")
        ' Without ranxml there is nothing to save, so the response ends with the sjbwz text.
        If strthemes = "" Then
            Response.Write(LocalStrings.GetString("sjbwz"))
            Response.End()
        Else
            Dim dblErr As New System.Web.HttpCookie("error")

            Dim dblUser As Boolean = CheckBoxxs.Checked
            Dim dblBdw As Long = CLng(Customer.Tables("Users").Rows(0).Item("dwid").ToString)

            ' The code becomes a folder name and a file name, so empty codes and codes containing
            ' /, \ or . are refused.
            If dblKsdh = "" Or (InStr(dblKsdh, "/") <> 0) Or (InStr(dblKsdh, "\") <> 0) Or (InStr(dblKsdh, ".") <> 0) Then
                dblErr.Value = LocalStrings.GetString("ksdh")
                Response.Cookies.Add(dblErr)
                Response.Redirect("../error.aspx", True)
            Else

                Dim kssj As Date
                Try
                    ' CDate parses with the thread culture set in Page_Load. Text it cannot parse
                    ' leads to the srrq error.
                    kssj = CDate(Me.StartTimeBox.Text)

                Catch ex As System.InvalidCastException
                    dblErr.Value = LocalStrings.GetString("srrq")
                    Response.Cookies.Add(dblErr)
                    Response.Redirect("../error.aspx", True)
                    Exit Sub
                End Try
                If kssj < Now Then
                    dblErr.Value = LocalStrings.GetString("kksj")
                    Response.Cookies.Add(dblErr)
                    Response.Redirect("../error.aspx", True)
                Else


                    ' The duration is read with Val, so "90min" gives 90. Non-numeric text gives
                    ' 0, which is refused. Values above the Short range throw.
                    Dim dblKskssj As Short = CShort(Val(TextBoxkssj.Text))
                    If dblKskssj = 0 Then
                        dblErr.Value = LocalStrings.GetString("kssj")
                        Response.Cookies.Add(dblErr)
                        Response.Redirect("../error.aspx", True)
                        Exit Sub
                    End If

                    Dim strKh1 As String, strKh2 As String, strSjly As String

                    strKh1 = Request.Form("kh1")
                    strKh2 = Request.Form("kh2")
                    strSjly = Request.Form("dsh")
                    ' dsh is kept only when it is "1" or "2"; anything else becomes empty.
                    If Not (strSjly = "1" Or strSjly = "2") Then strSjly = ""

                    Dim paper_user As String = Customer.Tables("Users").Rows(0).Item("id").ToString

                    Dim paper_wt As New vb.writefile
                    Dim paper_id As Integer
                    Dim paper_local As Boolean = False
                    If Request.Form("local") = "on" Then paper_local = True
                    ' A False result means the exam was not created and leads to the kscz error.
                    ' On success, paper_id is shown in Lblyx.
                    If Not paper_wt.Newexam(paper_local, paper_id, dblKsdh, paper_user, CLng(Customer.Tables("Users").Rows(0).Item("dwid").ToString), kssj, dblKskssj, dblUser, SqlContenet, strKh1, strKh2, strSjly) Then
                        Response.Cookies("error").Value = LocalStrings.GetString("kscz")
                        Response.Redirect("../error.aspx")

                    Else
                        Lblyx.Text = CStr(paper_id)
                        Try
                            ' A paper_path of P and a code of E01 give folder P.E01, which holds
                            ' E01.ran.
                            Dim Paper_path As String = Application("paper_path").ToString & "." & dblKsdh

                            Dim newDir As New DirectoryInfo(Paper_path)
                            If Not newDir.Exists Then newDir.Create()

                            Dim rannum As New XmlDocument
                            ' With no resolver, LoadXml does not fetch external DTDs or entities.
                            rannum.XmlResolver = Nothing
                            rannum.LoadXml(strthemes)

                            Dim xtw As XmlTextWriter
                            ' The file is written in GB2312 encoding.
                            xtw = New XmlTextWriter(Paper_path & "\" & dblKsdh & ".ran", System.Text.Encoding.GetEncoding("gb2312"))

                            rannum.WriteContentTo(xtw)
                            xtw.Flush()
                            xtw.Close()

                        Catch
                            ' Any exception from creating the folder, parsing the XML or writing
                            ' the file lands here. delexam is called for the same user and code,
                            ' and then the request goes to the ioerror page.
                            Dim ex As New vb.examrule
                            ex.delexam(Application("paper_path").ToString(), SqlContenet, paper_user, dblKsdh, Server.MapPath("."))
                            Response.Cookies("error").Value = LocalStrings.GetString("ioerror")
                            Response.Redirect("../error.aspx")
                            Response.Write("<script language='javascript'>alert('Fail')</script>")
                            Exit Sub
                        End Try

                        ' Success is shown to the user as a script alert with the czcg text.
                        Response.Write("<script language='javascript'>alert('" & LocalStrings.GetString("czcg") & "')</script>")

                    End If

                End If
            End If
        End If
    End Sub


End Class
