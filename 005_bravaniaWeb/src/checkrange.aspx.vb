Imports bravania.DataAccess
Imports bravania.Common
Imports bravania.SystemFramework


''' <summary>
''' Writes the check ranges for the user's group in an exam as a GB2312 XML response. The steps are:
''' look up the group for the exam id and user, load the ranges with
''' LoadCheckRangByGroupNoAndExamId, then serialize them with DataSet.GetXml.
''' </summary>
Public Class checkrange
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ApplicationAssert.Check(Not Customer Is Nothing, "No User at Account Edit", ApplicationAssert.LineNumber)
        If Customer Is Nothing Then
            System.Web.Security.FormsAuthentication.SignOut()

            ' Passing False means Redirect does not end the response. Nothing else in this handler
            ' runs, because the rest sits in the Else branch.
            Response.Redirect("logon.aspx", False)
        Else
            Dim strExamId As String
            strExamId = Request.QueryString("id")
            ' In Visual Basic, Nothing = "" is True, so a missing id exits here as well.
            If strExamId = "" Then Exit Sub
            Dim userId As String
            userId = Customer.Tables("Users").Rows(0)("id").ToString()
            Dim gd As New Common.Data.GroupData
            Dim groupNo As Integer
            Dim g As New Groups
            gd = g.seekGroupByUIdExamId(strExamId, userId)
            g = Nothing

            ' A user with no group for this exam gets no XML from this handler.
            If gd.Tables("group").Rows.Count = 0 Then Exit Sub

            groupNo = gd.Tables("group").Rows(0)("groupNo")

            Dim paperChecker As New DataAccess.CheckPapers
            Dim cd As DataSet

            cd = paperChecker.LoadCheckRangByGroupNoAndExamId(groupNo, strExamId)
            Dim t_xml As String
            t_xml = cd.GetXml()

            Response.ContentType = "text/xml"
            Response.Charset = "GB2312"
            ' GetXml returns the data without an XML declaration, so one naming GB2312 is added to
            ' match the Charset set above.
            Response.Write("<?xml version=""1.0"" encoding=""GB2312""?>" + t_xml)
            Response.End()

        End If

    End Sub

End Class
