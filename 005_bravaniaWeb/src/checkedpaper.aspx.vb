Imports System.Xml
Imports System.Text
Imports bravania.Common
Imports bravania.DataAccess
Imports bravania.SystemFramework
''' <summary>
''' Finds the user's group for the exam given in the query string and takes the no-th row of that
''' group's CheckedPaper table. It then redirects to mykey.aspx for that row's UserId, or replies
''' with an XML alert when no such row exists.
''' </summary>
Public Class checkedpaper
    Inherits PageBase

    Protected LocRM As System.Resources.ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocRM = New System.Resources.ResourceManager("strings", GetType(checkedpaper).Assembly)

        Dim strExamId As String = Request.QueryString("id")
        Dim pserver As New bravania.BusinessFacade.CheckPaperSystem
        Dim cp As Data.CheckedPaperData
        Dim strGroupNo As Integer
        Dim strChecked As String
        ' Val stops at the first character that isn't numeric, so "3abc" gives 3, and a missing or
        ' non-numeric value gives 0.
        Dim intNo As Integer = CInt(Val(Request.QueryString("no")))
        Dim userId As String = Customer.Tables("Users").Rows(0)("id").ToString()
        Dim gd As Common.Data.GroupData
        Dim g As New Groups
        gd = g.seekGroupByUIdExamId(strExamId, userId)

        ' A user with no group for this exam gets nothing written by this handler.
        If gd.Tables("group").Rows.Count = 0 Then
            Exit Sub
        End If
        strGroupNo = gd.Tables("group").Rows(0)("groupNo")
        g = Nothing
        cp = New Data.CheckedPaperData
        Dim p As New CheckedPapers

        cp = p.LoadCheckedPaper(strExamId, strGroupNo)
        p = Nothing

        ' An index past the end leaves strChecked as Nothing. For example, with 2 rows, no=2 takes
        ' the alert path.
        If intNo < cp.Tables("CheckedPaper").Rows.Count Then strChecked = cp.Tables("CheckedPaper").Rows(intNo)("UserId")
        If strChecked Is Nothing Then
            '没有可供评阅的试卷或处于其他老师已经选择但还没有完全回答的状态。
            Response.Cookies("checkedPaper").Value = Nothing
            ' The reply is a GB2312 XML fragment that carries a script alert, and Response.End
            ' stops the page after it.
            Response.ContentType = "text/xml"
            Response.Charset = "GB2312"
            Response.ContentEncoding = System.Text.Encoding.GetEncoding("GB2312")
            Dim stror As String
            stror = "<?xml version='1.0' encoding='GB2312' ?> <script>alert('" & LocRM.GetString("noPaper") & "')</script>"
            Response.Write(stror)
            Response.End()
            Exit Sub
        Else
            Dim kp As String
            kp = Request.QueryString("kp")

            ' The checkedPaper cookie carries the chosen UserId. checkpaper's Button1_ServerClick
            ' later reads this cookie to know whose paper the submitted scores belong to.
            Response.Cookies("checkedPaper").Value = strChecked
            Response.Redirect("mykey.aspx?ud=" & strChecked & "&kp=" & kp)
        End If

    End Sub

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

End Class
