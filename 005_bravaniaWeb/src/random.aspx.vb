' Takes the per-question-type settings posted from a form and returns the XML paper that
' examrule.randomPaper builds from them. Page_Load prepares the culture, the string resources and
' the connection string, and signs out any visitor with no Customer. Button1_ServerClick then
' collects and checks the form fields and writes the XML as the whole response.
Imports bravania.Common
Imports System.Xml
Imports System.Text
Imports bravania.SystemFramework.PresentationFramework
Imports System.Data.SqlClient
Imports System.Threading

Public Class random

Inherits PageBase
#Region " Web 窗体设计器生成的代码 "

    Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalStrings = New System.Resources.ResourceManager("strings", GetType(random).Assembly)
        SqlCnt.ConnectionString = Application("cntstr")

        If Customer Is Nothing Then
            System.Web.Security.FormsAuthentication.SignOut()
            Response.Redirect("logon.aspx", True)
        End If


    End Sub

    Protected WithEvents Button1 As System.Web.UI.HtmlControls.HtmlInputButton
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCnt = New System.Data.SqlClient.SqlConnection

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    Protected LocalStrings As System.Resources.ResourceManager

    Protected WithEvents SqlCnt As System.Data.SqlClient.SqlConnection

    Private Sub Button1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.ServerClick
        ' The paper to generate for comes from the id query-string value.
        Dim pager_id As Long = CLng(Request.QueryString("id"))

        Dim them_mode As String = Request.Form("mode")
        If them_mode = Nothing Then
            Response.Cookies("error").Value = LocalStrings.GetString("sjbwz")
            Response.Redirect("../error.aspx")
            Exit Sub
        End If
        ' mode is a comma list of type numbers, such as "1,3". In that case the_total is 1 and
        ' every array gets two slots: slot 0 reads the fields ending in 1, and slot 1 reads the
        ' fields ending in 3.
        Dim the_mode() As String = Split(them_mode, ",")
        If the_mode Is Nothing Then
            Response.Cookies("error").Value = LocalStrings.GetString("sjbwz")
            Response.Redirect("../error.aspx")
            Exit Sub
        End If

        Dim the_total As Byte = CByte(the_mode.Length - 1)
        Dim ddlnd(the_total) As String
        Dim mink(the_total) As Byte, maxk(the_total) As Byte
        Dim total(the_total) As Byte, source(the_total) As Single
        Dim the_p1 As Integer = 0
        Dim th As Byte
        For i As Byte = the_p1 To the_total
            th = CByte(the_mode(i))
            ddlnd(i) = Request.Form("Ddlnd" & CStr(th))
            ' Values go through Val and then CByte, so anything outside 0–255 throws. Each pair
            ' must satisfy mink <= maxk, or the loop stops with a dataerror message and nothing is
            ' generated.
            mink(i) = CByte(Val(Request.Form("mink" & CStr(th))))
            maxk(i) = CByte(Val(Request.Form("maxk" & CStr(th))))

            If maxk(i) < mink(i) Then
                Response.Write(LocalStrings.GetString("dataerror"))
                Exit Sub
            End If

            total(i) = CByte(Request.Form("total" & CStr(th)))
            source(i) = CSng(Request.Form("source" & CStr(th)))
        Next i

        Dim ex As New vb.examrule()
        ' The five arrays are parallel to the_mode, matched position by position.
        Dim strxml As String = ex.randomPaper(SqlCnt, pager_id, the_mode, ddlnd, mink, maxk, total, source).OuterXml

        Response.ContentType = "text/xml"
        Response.Charset = "GB2312"
        Response.Write(strxml)
        ' Response.End stops the page so that only the XML reaches the client.
        Response.End()
    End Sub

End Class
